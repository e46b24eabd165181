Imports dalmera.ENTIDADE
Imports Newtonsoft.Json.Linq

Namespace RegraNegocio

    ''' <summary>
    ''' Cliente das APIs do Sicoob (cobrança bancária e pix). Cada chamada apresenta o
    ''' certificado do cliente e leva o token e o client_id.
    ''' </summary>
    Public Class regraNegocioSicoob

        ''' <summary>Token OAuth2 (client credentials) com o escopo do tipo dado: "pix" ou boleto híbrido.</summary>
        Public Function GerarToken(strUrlToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                   strCertificadoTrustedServerPath As String, strTypeScope As String) As String
            Dim strScope As String = If(strTypeScope = "pix", "cob.read cob.write pix.read", "boletos_consulta boletos_alteracao")
            Return Enviar("POST", strUrlToken, Nothing,
                          Formulario("grant_type", "client_credentials", "client_id", strClientID, "scope", strScope),
                          Nothing, Certificado(strCertificadoPath, strCertificadoPassword, strCertificadoTrustedServerPath))("access_token").ToString()
        End Function

        ''' <summary>Pede a movimentação do tipo CODIGOSITUACAO entre DATAINICIO e DATAFIM; CODIGOSOLICITACAO 0 quando o banco não abriu pedido.</summary>
        Public Function SolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                                                                          strUrl As String, intNumeroContrato As Integer, objRetornoSicoob As entidadeRetornoSicoob) As entidadeSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformadoSicoob
            Dim objResposta As JToken = Enviar("POST", strUrl, "Bearer " & strToken,
                Json(New With {.numeroCliente = intNumeroContrato, .tipoMovimento = objRetornoSicoob.CODIGOSITUACAO,
                               .dataInicial = objRetornoSicoob.DATAINICIO.ToString("yyyy-MM-dd"), .dataFinal = objRetornoSicoob.DATAFIM.ToString("yyyy-MM-dd")}),
                strClientID, Certificado(strCertificadoPath, strCertificadoPassword))
            Return New entidadeSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformadoSicoob With {
                .CODIGOSOLICITACAO = If(objResposta.SelectToken("resultado.codigoSolicitacao")?.Value(Of Integer)(), 0)}
        End Function

        ''' <summary>MENSAGEM em branco e IDARQUIVOS preenchido quando o pedido já tem arquivos; senão a mensagem do banco.</summary>
        Public Function ConsultarSituacaoSolicitacaoMovimentacao(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                                                 strUrl As String, intNumeroContrato As Integer, intCodigoSolicitacao As Integer) As entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob
            Dim objResultado As JToken = Enviar("GET", $"{strUrl}?numeroCliente={intNumeroContrato}&codigoSolicitacao={intCodigoSolicitacao}", "Bearer " & strToken, Nothing,
                                                strClientID, Certificado(strCertificadoPath, strCertificadoPassword))("resultado")
            Dim objIdArquivos As JToken = objResultado?("idArquivos")
            If objIdArquivos Is Nothing Then
                Return New entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob With {
                    .MENSAGEM = If(objResultado?("mensagem")?.ToString(), "Solicitação sem arquivos"), .IDARQUIVOS = New List(Of Integer)}
            End If
            Return New entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob With {.MENSAGEM = "", .IDARQUIVOS = objIdArquivos.ToObject(Of List(Of Integer))()}
        End Function

        ''' <summary>O arquivo (zip em base64) e o seu nome.</summary>
        Public Function DownloadArquivoMovimentacao(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                                    strUrl As String, intNumeroContrato As Integer, intCodigoSolicitacao As Integer, intIdArquivo As Integer) As entidadeDownloadArquivoMovimentacaoSicoob
            Dim objResultado As JToken = Enviar("GET", $"{strUrl}?numeroCliente={intNumeroContrato}&codigoSolicitacao={intCodigoSolicitacao}&idArquivo={intIdArquivo}",
                                                "Bearer " & strToken, Nothing, strClientID, Certificado(strCertificadoPath, strCertificadoPassword))("resultado")
            Return New entidadeDownloadArquivoMovimentacaoSicoob With {.ARQUIVO = objResultado("arquivo").ToString(), .NOMEARQUIVO = objResultado("nomeArquivo").ToString()}
        End Function

        ''' <summary>
        ''' As cobranças pix criadas do início do primeiro dia ao fim do último, na situação
        ''' dada, gravadas como JSON_PIX_ na pasta; devolve o nome, ou "" sem cobranças.
        ''' </summary>
        Public Function ConsultarPixPorData(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                            strUrl As String, dataInicio As Date, dataFim As Date, strStatus As String, strPasta As String) As String
            Dim objResposta As JToken = Enviar("GET", $"{strUrl}?inicio={DataHora(dataInicio.Date)}&fim={DataHora(dataFim.Date.AddDays(1).AddSeconds(-1))}&status={strStatus}",
                                               "Bearer " & strToken, Nothing, strClientID, Certificado(strCertificadoPath, strCertificadoPassword))
            Return SalvarJson(strPasta, "JSON_PIX_", objResposta, "cobs")
        End Function

        ''' <summary>Baixa do boleto híbrido pelo nosso número; devolve a resposta do banco.</summary>
        Public Function BaixarBoleto(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                     strUrl As String, intNumeroContrato As Integer, strNossoNumero As String) As String
            Return Enviar("POST", $"{strUrl}/{strNossoNumero}/baixar", "Bearer " & strToken,
                          Json(New With {.numeroCliente = intNumeroContrato, .codigoModalidade = 1}),
                          strClientID, Certificado(strCertificadoPath, strCertificadoPassword)).ToString(Newtonsoft.Json.Formatting.None)
        End Function

        ''' <summary>Remove a cobrança pix do txid; devolve a resposta do banco.</summary>
        Public Function BaixarPix(strToken As String, strClientID As String, strCertificadoPath As String, strCertificadoPassword As String,
                                  strUrl As String, strTxid As String) As String
            Return Enviar("PATCH", $"{strUrl}/{strTxid}", "Bearer " & strToken, Json(New With {.status = "REMOVIDA_PELO_USUARIO_RECEBEDOR"}),
                          strClientID, Certificado(strCertificadoPath, strCertificadoPassword)).ToString(Newtonsoft.Json.Formatting.None)
        End Function

    End Class

End Namespace
