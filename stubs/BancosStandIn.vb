' STAND-IN: this program stands in for the banks' APIs (Sicoob cobrança and pix, Banco do Brasil
' cobrança, Caixa Econômica cobrança), which can't be reached here. It serves, on 127.0.0.1 and
' the port it is given, the paths that dalmera.BLL.RegraNegocio and classGlobalBaixaBanco call,
' and computes every reply from the JSON data file named at its start (shape in README.md).
' Tokens are issued per start and every other call needs a valid one. Write-offs change the
' records in memory, so later queries show them; the data file itself is not rewritten.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module BancosStandIn

    Private ReadOnly arrTipos() As String = {"", "ENTRADA", "PRORROGACAO", "AVENCER", "VENCIDO", "LIQUIDACAO", "BAIXA"}
    Private ReadOnly objTokens As New HashSet(Of String)
    Private ReadOnly objSolicitacoes As New Dictionary(Of Integer, JObject)

    ''' <summary>Os registros dos bancos, como a última chamada os deixou.</summary>
    Public Property Dados As JObject

    Sub Main(args() As String)
        Iniciar(Integer.Parse(args(0)), args(1))
        Console.WriteLine($"Bancos (stand-in) em http://127.0.0.1:{args(0)}/ com {args(1)}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Iniciar(intPorta As Integer, strArquivoDados As String) As HttpListener
        Dados = LerJson(File.ReadAllText(strArquivoDados))
        objTokens.Clear()
        objSolicitacoes.Clear()
        Dim objOuvinte As New HttpListener
        objOuvinte.Prefixes.Add($"http://127.0.0.1:{intPorta}/")
        objOuvinte.Start()
        Dim objThread As New Threading.Thread(Sub() Atender(objOuvinte)) With {.IsBackground = True}
        objThread.Start()
        Return objOuvinte
    End Function

    Private Sub Atender(objOuvinte As HttpListener)
        While objOuvinte.IsListening
            Dim objContexto As HttpListenerContext
            Try
                objContexto = objOuvinte.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try
            Dim intStatus As Integer = 200
            Dim objResposta As JToken
            Try
                SyncLock objTokens
                    objResposta = Responder(objContexto.Request, intStatus)
                End SyncLock
            Catch ex As Exception
                intStatus = 400
                objResposta = Mensagem(ex.Message)
            End Try
            Dim arrBytes() As Byte = Encoding.UTF8.GetBytes(If(objResposta Is Nothing, "", objResposta.ToString(Formatting.None)))
            objContexto.Response.StatusCode = If(objResposta Is Nothing, 204, intStatus)
            objContexto.Response.ContentType = "application/json"
            objContexto.Response.OutputStream.Write(arrBytes, 0, arrBytes.Length)
            objContexto.Response.Close()
        End While
    End Sub

    Private Function Responder(objPedido As HttpListenerRequest, ByRef intStatus As Integer) As JToken
        Dim arrPartes() As String = objPedido.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim strBanco As String = arrPartes(0)
        Dim strUltimo As String = arrPartes.Last()
        Dim strAnterior As String = If(arrPartes.Length > 1, arrPartes(arrPartes.Length - 2), "")
        Dim objQuery = objPedido.QueryString
        Dim strCorpo As String = New StreamReader(objPedido.InputStream).ReadToEnd()

        If strUltimo = "token" Then
            Dim objForm As Dictionary(Of String, String) = strCorpo.Split("&"c).Select(Function(p) p.Split("="c)).ToDictionary(
                Function(p) p(0), Function(p) Uri.UnescapeDataString(p.Last().Replace("+", " ")))
            Dim objBanco As JToken = Dados(strBanco)
            Dim blnValido As Boolean
            Select Case strBanco
                Case "sicoob"
                    blnValido = objForm("client_id") = objBanco.Value(Of String)("clientId")
                Case "bb"
                    blnValido = objPedido.Headers("Authorization") = "Basic " & objBanco.Value(Of String)("basic")
                Case "caixa"
                    blnValido = objForm("client_id") = objBanco.Value(Of String)("clientId") AndAlso objForm("client_secret") = objBanco.Value(Of String)("clientSecret")
            End Select
            If Not blnValido Then Return Falha(intStatus, 401, "credenciais inválidas")
            Dim strToken As String = Guid.NewGuid().ToString("N")
            objTokens.Add(strToken)
            ' The reply announces expires_in 300, but a token stays in objTokens until the next
            ' Iniciar, so here it never lapses. An OAuth 2.0 server treats expires_in as the
            ' token's lifetime in seconds and refuses the token once it has passed.
            Return New JObject From {{"access_token", strToken}, {"token_type", "Bearer"}, {"expires_in", 300}}
        End If

        If Not objTokens.Contains(Replace(objPedido.Headers("Authorization"), "Bearer ", "")) Then Return Falha(intStatus, 401, "token inválido")

        Dim objRegistros As JArray = Nothing
        Select Case strBanco
            Case "sicoob"
                If strUltimo = "movimentacao" AndAlso objPedido.HttpMethod = "POST" Then Return SolicitarMovimentacao(LerJson(strCorpo))
                If strUltimo = "movimentacao" Then
                    Dim intCodigo As Integer = Integer.Parse(objQuery("codigoSolicitacao"))
                    If Not objSolicitacoes.ContainsKey(intCodigo) Then Return Falha(intStatus, 404, "solicitação inexistente")
                    Return New JObject From {{"resultado", New JObject From {{"codigoSolicitacao", intCodigo}, {"situacaoSolicitacao", "PROCESSADO"},
                                                                            {"idArquivos", New JArray(intCodigo * 10 + 1)}}}}
                End If
                If strUltimo = "movimentacao-download" Then Return DownloadMovimentacao(Integer.Parse(objQuery("codigoSolicitacao")), Integer.Parse(objQuery("idArquivo")), intStatus)
                If strUltimo = "baixar" Then
                    Dim objBoleto As JToken = Registro("sicoob", "boletos", "nossoNumero", strAnterior)
                    If objBoleto Is Nothing Then Return Falha(intStatus, 404, "boleto inexistente")
                    objBoleto("tipo") = 6
                    objBoleto("data") = Date.Today.ToString("yyyy-MM-dd")
                    Return Nothing
                End If
                If strUltimo = "cob" Then
                    Dim objInicio = DateTimeOffset.Parse(objQuery("inicio"), CultureInfo.InvariantCulture)
                    Dim objFim = DateTimeOffset.Parse(objQuery("fim"), CultureInfo.InvariantCulture)
                    objRegistros = New JArray(Dados("sicoob")("pix").Where(
                        Function(c) c.Value(Of String)("status") = objQuery("status") AndAlso
                                    DateTimeOffset.Parse(c("calendario").Value(Of String)("criacao"), CultureInfo.InvariantCulture) >= objInicio AndAlso
                                    DateTimeOffset.Parse(c("calendario").Value(Of String)("criacao"), CultureInfo.InvariantCulture) <= objFim))
                    Return New JObject From {{"parametros", New JObject From {{"inicio", objQuery("inicio")}, {"fim", objQuery("fim")}}}, {"cobs", objRegistros}}
                End If
                If strAnterior = "cob" AndAlso objPedido.HttpMethod = "PATCH" Then
                    Dim objCob As JToken = Registro("sicoob", "pix", "txid", strUltimo)
                    If objCob Is Nothing Then Return Falha(intStatus, 404, "cobrança inexistente")
                    objCob("status") = LerJson(strCorpo)("status")
                    Return objCob
                End If
            Case "bb"
                If strUltimo = "boletos" Then
                    ' A: em ser; B: baixados ou liquidados (estados 6 e 7).
                    objRegistros = New JArray(Dados("bb")("boletos").Where(
                        Function(b) {6, 7}.Contains(b.Value(Of Integer)("codigoEstadoTituloCobranca")) = (objQuery("indicadorSituacao") = "B")))
                    Return New JObject From {{"indicadorContinuidade", "N"}, {"quantidadeRegistros", objRegistros.Count}, {"boletos", objRegistros}}
                End If
                Dim objBoleto As JToken = Registro("bb", "boletos", "numeroBoletoBB", If(strUltimo = "baixar", strAnterior, strUltimo))
                If objBoleto Is Nothing Then Return Falha(intStatus, 404, "boleto inexistente")
                If strUltimo <> "baixar" Then Return objBoleto
                objBoleto("codigoEstadoTituloCobranca") = 7
                Return New JObject From {{"numeroContratoCobranca", LerJson(strCorpo)("numeroConvenio")}, {"dataBaixa", Date.Today.ToString("dd.MM.yyyy")}}
            Case "caixa"
                If strUltimo = "boletos" Then
                    objRegistros = New JArray(Dados("caixa")("boletos").Where(Function(b) b.Value(Of String)("situacao") = objQuery("situacao")))
                    Return New JObject From {{"codigoBeneficiario", objQuery("codigoBeneficiario")}, {"boletos", objRegistros}}
                End If
                If strUltimo = "baixa" Then
                    Dim objBoleto As JToken = Registro("caixa", "boletos", "nossoNumero", strAnterior)
                    If objBoleto Is Nothing Then Return Falha(intStatus, 404, "boleto inexistente")
                    objBoleto("situacao") = "BAIXADO"
                    Return New JObject From {{"nossoNumero", strAnterior}, {"situacao", "BAIXADO"}}
                End If
        End Select
        Return Falha(intStatus, 404, "caminho desconhecido")
    End Function

    ''' <summary>Abre uma solicitação quando há registros do tipo pedido com data na janela.</summary>
    Private Function SolicitarMovimentacao(objCorpo As JObject) As JToken
        Dim intTipo As Integer = objCorpo.Value(Of Integer)("tipoMovimento")
        Dim objRegistros As New JArray(Dados("sicoob")("boletos").Where(
            Function(b) b.Value(Of Integer)("tipo") = intTipo AndAlso
                        String.CompareOrdinal(b.Value(Of String)("data"), objCorpo.Value(Of String)("dataInicial")) >= 0 AndAlso
                        String.CompareOrdinal(b.Value(Of String)("data"), objCorpo.Value(Of String)("dataFinal")) <= 0).Select(Function(b) b.DeepClone()))
        If objRegistros.Count = 0 Then Return New JObject From {{"resultado", New JObject From {{"mensagem", "Nenhum registro para o período"}}}}
        Dim intCodigo As Integer = objSolicitacoes.Count + 1
        objSolicitacoes(intCodigo) = New JObject From {{"tipo", intTipo}, {"registros", objRegistros}}
        Return New JObject From {{"resultado", New JObject From {{"mensagem", "Solicitação recebida"}, {"codigoSolicitacao", intCodigo}}}}
    End Function

    ''' <summary>Um zip em base64 com uma entrada JSON, nomeada pelo tipo, com os registros da solicitação.</summary>
    Private Function DownloadMovimentacao(intCodigo As Integer, intIdArquivo As Integer, ByRef intStatus As Integer) As JToken
        If Not objSolicitacoes.ContainsKey(intCodigo) OrElse intIdArquivo <> intCodigo * 10 + 1 Then Return Falha(intStatus, 404, "arquivo inexistente")
        Dim objSolicitacao As JObject = objSolicitacoes(intCodigo)
        Dim strNome As String = $"{arrTipos(objSolicitacao.Value(Of Integer)("tipo"))}_{Date.Now:yyyyMMddHHmmssfff}_{intIdArquivo}"
        Using objMemoria As New MemoryStream
            Using objZip As New ZipArchive(objMemoria, ZipArchiveMode.Create, True), objEscritor As New StreamWriter(objZip.CreateEntry(strNome & ".json").Open())
                objEscritor.Write(objSolicitacao("registros").ToString(Formatting.None))
            End Using
            Return New JObject From {{"resultado", New JObject From {{"arquivo", Convert.ToBase64String(objMemoria.ToArray())}, {"nomeArquivo", strNome & ".zip"}}}}
        End Using
    End Function

    Private Function Registro(strBanco As String, strLista As String, strCampo As String, strValor As String) As JToken
        Return Dados(strBanco)(strLista).FirstOrDefault(Function(r) r.Value(Of String)(strCampo) = strValor)
    End Function

    Private Function Falha(ByRef intStatus As Integer, intCodigo As Integer, strMensagem As String) As JToken
        intStatus = intCodigo
        Return Mensagem(strMensagem)
    End Function

    Private Function Mensagem(strMensagem As String) As JToken
        Return New JObject From {{"mensagens", New JArray(New JObject From {{"mensagem", strMensagem}})}}
    End Function

    Private Function LerJson(strTexto As String) As JObject
        Return JsonConvert.DeserializeObject(Of JObject)(strTexto, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
    End Function

End Module
