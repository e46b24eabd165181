Imports dalmera.ENTIDADE
Imports dalmera.BLL.RegraNegocio

''' <summary>
''' Pede ao banco a baixa do boleto ou da cobrança pix de uma fatura que foi liquidada pelo
''' pagamento de outra. Cada baixa lê as configurações do banco, gera um token e devolve a
''' resposta do banco.
''' </summary>
Public Class classGlobalBaixaBanco

    Public Function BaixaSicoob(ByVal objBoletoHibrido As entidadeBoletoHibrido, ByVal objNf As entidadeNf) As String

        Dim objRegraNegocioSicoob As New regraNegocioSicoob
        ' The scope passed to TokenSicoob is the only difference in how the two Sicoob overloads
        ' get their token: "boletoHibrido" here and "pix" in the other.
        Dim strToken As String = TokenSicoob(objRegraNegocioSicoob, "boletoHibrido")

        ' These arguments are evaluated after the token is obtained. A
        ' NUMEROCONTRATO.GERARBOLETO.SICOOB value that Convert.ToInt32 cannot parse therefore
        ' raises FormatException only after the token request. The bank's reply string is returned
        ' to the caller unchanged.
        Return objRegraNegocioSicoob.BaixarBoleto(
            strToken,
            GetConfig("CLIENTID.SICOOB", Nothing, Nothing, ""),
            GetConfig("PATH.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("PASSWORD.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("URL.BAIXABOLETO.SICOOB", Nothing, Nothing, ""),
            Convert.ToInt32(GetConfig("NUMEROCONTRATO.GERARBOLETO.SICOOB", Nothing, Nothing, "")),
            objBoletoHibrido.NOSSONUMERO)

    End Function

    ''' <summary>
    ''' The overload is picked by the first argument's type. A pix charge is written off by its TXID
    ''' against URL.BAIXAPIX.SICOOB, using the same client id and certificate as the boleto.
    ''' </summary>
    Public Function BaixaSicoob(ByVal objPix As entidadePix, ByVal objNf As entidadeNf) As String

        Dim objRegraNegocioSicoob As New regraNegocioSicoob
        Dim strToken As String = TokenSicoob(objRegraNegocioSicoob, "pix")

        Return objRegraNegocioSicoob.BaixarPix(
            strToken,
            GetConfig("CLIENTID.SICOOB", Nothing, Nothing, ""),
            GetConfig("PATH.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("PASSWORD.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("URL.BAIXAPIX.SICOOB", Nothing, Nothing, ""),
            objPix.TXID)

    End Function

    Public Function BaixaBancoDoBrasil(ByVal objBoletoHibrido As entidadeBoletoHibrido, ByVal objNf As entidadeNf) As String

        Dim objRegraNegocioBancoDoBrasil As New regraNegocioBancoDoBrasil
        ' The Banco do Brasil token comes from the Basic credential alone, with no certificate.
        ' The write-off call then adds the GWDEVAPPKEY key and the convênio number converted to
        ' Int32, which throws if the setting is not an integer.
        Dim strToken As String = objRegraNegocioBancoDoBrasil.GerarToken(
            GetConfig("URL.TOKEN.BANCODOBRASIL", Nothing, Nothing, ""),
            GetConfig("BASIC.BANCODOBRASIL", Nothing, Nothing, ""))

        Return objRegraNegocioBancoDoBrasil.BaixarBoleto(
            GetConfig("URL.COBRANCA.BANCODOBRASIL", Nothing, Nothing, ""),
            strToken,
            GetConfig("GWDEVAPPKEY.BANCODOBRASIL", Nothing, Nothing, ""),
            Convert.ToInt32(GetConfig("NUMEROCONVENIO.BANCODOBRASIL", Nothing, Nothing, "")),
            objBoletoHibrido.NOSSONUMERO)

    End Function

    Public Function BaixaCaixaEconomica(ByVal objBoletoHibrido As entidadeBoletoHibrido, ByVal objNf As entidadeNf) As String

        Dim objRegraNegocioCaixaEconomica As New regraNegocioCaixaEconomica
        ' Caixa authenticates with client id and secret. It identifies the account by
        ' CODIGOBENEFICIARIO, which, unlike the Sicoob contract and Banco do Brasil convênio
        ' numbers, is passed on as a string.
        Dim strToken As String = objRegraNegocioCaixaEconomica.GerarToken(
            GetConfig("URL.TOKEN.CAIXAECONOMICA", Nothing, Nothing, ""),
            GetConfig("CLIENTID.CAIXAECONOMICA", Nothing, Nothing, ""),
            GetConfig("CLIENTSECRET.CAIXAECONOMICA", Nothing, Nothing, ""))

        Return objRegraNegocioCaixaEconomica.BaixarBoleto(
            GetConfig("URL.COBRANCA.CAIXAECONOMICA", Nothing, Nothing, ""),
            strToken,
            GetConfig("CODIGOBENEFICIARIO.CAIXAECONOMICA", Nothing, Nothing, ""),
            objBoletoHibrido.NOSSONUMERO)

    End Function

    Private Function TokenSicoob(ByVal objRegraNegocioSicoob As regraNegocioSicoob, ByVal strTypeScope As String) As String

        ' Both Sicoob overloads share this method. Besides the client certificate and its
        ' password, it passes the trusted server certificate path, which the write-off calls
        ' themselves never receive.
        Return objRegraNegocioSicoob.GerarToken(
            GetConfig("URL.TOKEN.SICOOB", Nothing, Nothing, ""),
            GetConfig("CLIENTID.SICOOB", Nothing, Nothing, ""),
            GetConfig("PATH.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("PASSWORD.CERTIFICADO.SICOOB", Nothing, Nothing, ""),
            GetConfig("PATH.CERTIFICADO.TRUSTEDSERVER.SICOOB", Nothing, Nothing, ""),
            strTypeScope)

    End Function

End Class
