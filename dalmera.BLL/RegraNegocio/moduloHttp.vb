Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace RegraNegocio

    ''' <summary>Chamadas HTTP às APIs dos bancos, com respostas em JSON.</summary>
    Friend Module moduloHttp

        ''' <summary>
        ''' Envia o pedido e devolve a resposta do banco; uma resposta vazia vem como objeto
        ''' vazio e um código de erro HTTP lança exceção com o texto do banco.
        ''' </summary>
        Function Enviar(strMetodo As String, strUrl As String, strAutorizacao As String, objCorpo As HttpContent,
                        Optional strClientID As String = Nothing, Optional objHandler As HttpClientHandler = Nothing) As JToken
            Using objCliente As New HttpClient(If(objHandler, New HttpClientHandler)), objPedido As New HttpRequestMessage(New HttpMethod(strMetodo), strUrl)
                If Not String.IsNullOrEmpty(strAutorizacao) Then objPedido.Headers.TryAddWithoutValidation("Authorization", strAutorizacao)
                If Not String.IsNullOrEmpty(strClientID) Then objPedido.Headers.TryAddWithoutValidation("client_id", strClientID)
                objPedido.Content = objCorpo
                Dim objResposta As HttpResponseMessage = objCliente.SendAsync(objPedido).Result
                Dim strResposta As String = objResposta.Content.ReadAsStringAsync().Result
                If Not objResposta.IsSuccessStatusCode Then
                    Throw New HttpRequestException($"{CInt(objResposta.StatusCode)} {strMetodo} {strUrl}: {strResposta}")
                End If
                Return If(String.IsNullOrWhiteSpace(strResposta), New JObject, JToken.Parse(strResposta))
            End Using
        End Function

        ''' <summary>
        ''' Apresenta o certificado do cliente (PFX) e, quando dado, aceita também o servidor
        ''' cujo certificado é o do arquivo confiável.
        ''' </summary>
        Function Certificado(strCertificadoPath As String, strCertificadoPassword As String, Optional strCertificadoTrustedServerPath As String = "") As HttpClientHandler
            Dim objHandler As New HttpClientHandler
            If Not String.IsNullOrWhiteSpace(strCertificadoPath) Then
                objHandler.ClientCertificates.Add(New X509Certificate2(strCertificadoPath, strCertificadoPassword))
            End If
            If Not String.IsNullOrWhiteSpace(strCertificadoTrustedServerPath) Then
                Dim objConfiavel As New X509Certificate2(strCertificadoTrustedServerPath)
                objHandler.ServerCertificateCustomValidationCallback =
                    Function(m, c, cadeia, erros) erros = SslPolicyErrors.None OrElse c.Thumbprint = objConfiavel.Thumbprint
            End If
            Return objHandler
        End Function

        Function Json(objValor As Object) As HttpContent
            Return New StringContent(JsonConvert.SerializeObject(objValor), Encoding.UTF8, "application/json")
        End Function

        Function Formulario(ParamArray arrPares() As String) As HttpContent
            Dim objCampos As New Dictionary(Of String, String)
            For i As Integer = 0 To arrPares.Length - 1 Step 2
                objCampos(arrPares(i)) = arrPares(i + 1)
            Next
            Return New FormUrlEncodedContent(objCampos)
        End Function

        Function DataHora(data As Date) As String
            Return Uri.EscapeDataString(New DateTimeOffset(data).ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Grava a resposta numa linha só, porque a importação para na primeira linha vazia, e
        ''' devolve o nome do arquivo criado na pasta (que termina no separador); sem itens na
        ''' lista dada da resposta, não grava e devolve "".
        ''' </summary>
        Function SalvarJson(strPasta As String, strPrefixo As String, objConteudo As JToken, strLista As String) As String
            If objConteudo(strLista) Is Nothing OrElse Not objConteudo(strLista).HasValues Then Return ""
            Dim strNome As String = $"{strPrefixo}{Date.Now:yyyyMMddHHmmssfff}_{Guid.NewGuid():N}.json"
            File.WriteAllText(strPasta + strNome, objConteudo.ToString(Formatting.None))
            Return strNome
        End Function

    End Module

End Namespace
