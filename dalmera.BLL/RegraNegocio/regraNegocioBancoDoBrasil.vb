Imports dalmera.ENTIDADE
Imports Newtonsoft.Json.Linq

Namespace RegraNegocio

    ''' <summary>Cliente da API de cobrança do Banco do Brasil; cada chamada leva o gw-dev-app-key.</summary>
    Public Class regraNegocioBancoDoBrasil

        ''' <summary>Token OAuth2 (client credentials) pedido com a credencial Basic (base64 de client_id:client_secret).</summary>
        Public Function GerarToken(strUrlToken As String, strBasic As String) As String
            Return Enviar("POST", strUrlToken, "Basic " & strBasic,
                          Formulario("grant_type", "client_credentials", "scope", "cobrancas.boletos-info cobrancas.boletos-requisicao"))("access_token").ToString()
        End Function

        ''' <summary>Os boletos da situação dada (A em aberto, B baixados), gravados como JSON_BOLETO_ na pasta; devolve o nome, ou "" sem boletos.</summary>
        Public Function ListarBoletos(strUrlCobranca As String, strToken As String, strGwDevAppKey As String, strIndicadorSituacao As String,
                                      intAgenciaBeneficiario As Integer, intContaBeneficiario As Integer, strPasta As String) As String
            Dim objResposta As JToken = Enviar("GET", $"{strUrlCobranca}/boletos?gw-dev-app-key={strGwDevAppKey}&indicadorSituacao={strIndicadorSituacao}" &
                                               $"&agenciaBeneficiario={intAgenciaBeneficiario}&contaBeneficiario={intContaBeneficiario}", "Bearer " & strToken, Nothing)
            Return SalvarJson(strPasta, "JSON_BOLETO_", objResposta, "boletos")
        End Function

        ''' <summary>Um título: MENSAGEM "OK" quando o banco respondeu, com a data de recebimento como ele a manda (dd.mm.aaaa); senão o erro.</summary>
        Public Function ListarBoletoPorTituloDeCobranca(strUrlCobranca As String, strToken As String, strNumeroBoleto As String, strGwDevAppKey As String,
                                                        intNumeroConvenio As Integer) As entidadeListarBoletoPorTituloDeCobrancaBancoDoBrasil
            Dim objRetorno As New entidadeListarBoletoPorTituloDeCobrancaBancoDoBrasil
            Try
                Dim objResposta As JToken = Enviar("GET", $"{strUrlCobranca}/boletos/{strNumeroBoleto}?gw-dev-app-key={strGwDevAppKey}&numeroConvenio={intNumeroConvenio}",
                                                   "Bearer " & strToken, Nothing)
                objRetorno.DATARECEBIMENTOTITULO = objResposta("dataRecebimentoTitulo")?.ToString()
                objRetorno.MENSAGEM = "OK"
            Catch ex As Exception
                objRetorno.MENSAGEM = ex.Message
            End Try
            Return objRetorno
        End Function

        ''' <summary>Baixa do boleto; devolve a resposta do banco.</summary>
        Public Function BaixarBoleto(strUrlCobranca As String, strToken As String, strGwDevAppKey As String, intNumeroConvenio As Integer, strNumeroBoleto As String) As String
            Return Enviar("POST", $"{strUrlCobranca}/boletos/{strNumeroBoleto}/baixar?gw-dev-app-key={strGwDevAppKey}", "Bearer " & strToken,
                          Json(New With {.numeroConvenio = intNumeroConvenio})).ToString(Newtonsoft.Json.Formatting.None)
        End Function

    End Class

End Namespace
