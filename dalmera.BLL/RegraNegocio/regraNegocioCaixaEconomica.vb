Imports Newtonsoft.Json.Linq

Namespace RegraNegocio

    ''' <summary>Cliente da API de cobrança da Caixa Econômica.</summary>
    Public Class regraNegocioCaixaEconomica

        ''' <summary>Token OAuth2 (client credentials).</summary>
        Public Function GerarToken(strUrlToken As String, strClientID As String, strClientSecret As String) As String
            Return Enviar("POST", strUrlToken, Nothing,
                          Formulario("grant_type", "client_credentials", "client_id", strClientID, "client_secret", strClientSecret))("access_token").ToString()
        End Function

        ''' <summary>Os boletos pagos do beneficiário, gravados como JSON_BOLETO_ na pasta; devolve o nome, ou "" sem boletos.</summary>
        Public Function ListarBoletos(strUrlCobranca As String, strToken As String, strCodigoBeneficiario As String, strPasta As String) As String
            Dim objResposta As JToken = Enviar("GET", $"{strUrlCobranca}/boletos?codigoBeneficiario={strCodigoBeneficiario}&situacao=PAGO", "Bearer " & strToken, Nothing)
            Return SalvarJson(strPasta, "JSON_BOLETO_", objResposta, "boletos")
        End Function

        ''' <summary>Baixa do boleto do beneficiário pelo nosso número; devolve a resposta do banco.</summary>
        Public Function BaixarBoleto(strUrlCobranca As String, strToken As String, strCodigoBeneficiario As String, strNossoNumero As String) As String
            Return Enviar("POST", $"{strUrlCobranca}/boletos/{strNossoNumero}/baixa", "Bearer " & strToken,
                          Json(New With {.codigoBeneficiario = strCodigoBeneficiario})).ToString(Newtonsoft.Json.Formatting.None)
        End Function

    End Class

End Namespace
