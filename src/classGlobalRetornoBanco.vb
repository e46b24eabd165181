' Pulls payment returns from bank APIs (Sicoob boleto híbrido or pix, Banco do Brasil, Caixa) and
' returns a ";"-terminated list of file names, which the Importacao methods then look up in a
' configured download folder. Each importer reads or unzips those files, deserializes their JSON
' with Newtonsoft and hands the records to an lSave method. The lSave method finds the invoices by
' nosso número or NF number and calls ArquivoRetornoLiquidacoes to settle them. The lSave methods
' zero the class counters, settlement raises them, and the totals go to the service record through
' Update_1 and Update_2. Failures mark the service with Update_Erro and show the error.
Imports System.IO
Imports System.IO.Compression
Imports dalmera.ENTIDADE
Imports dalmera.BLL.RegraNegocio
Imports dalmera.BLL.Repositorio
Imports Newtonsoft.Json

''' <summary>
''' Apart from the two counters, methods build their own entity and repository objects on each call,
''' so nothing else carries over between calls or between banks. Methods declared without a return
''' type return Nothing, and their results are not used anywhere in this class.
''' </summary>
Public Class classGlobalRetornoBanco

    ''' <summary>
    ''' Counts the invoice matches handed to ArquivoRetornoLiquidacoes in the current import. The
    ''' Sicoob pix, Banco do Brasil and Caixa save methods zero it, add one per matched invoice and
    ''' store it as QTDTOTAL. The Sicoob boleto liquidation path leaves it alone and uses the record
    ''' count instead.
    ''' </summary>
    Private intCountGeral As Integer = 0
    ''' <summary>
    ''' Counts the settlements actually recorded. ArquivoRetornoLiquidacoes adds one only after it
    ''' writes an automatic-collection entry, so invoices it skips (due date off, no barcode image,
    ''' already handled) are not counted. Each save method zeroes it first and stores it as
    ''' QTDEXECUTADO; calling ArquivoRetornoLiquidacoes on its own adds to whatever value the last
    ''' import left.
    ''' </summary>
    Private intCountExecutado As Integer = 0

    ''' <summary>
    ''' The dispatch is on TYPE.SCOPE.SICOOB with an exact, case-sensitive match. Any other
    ''' value returns an empty string. On an exception the function returns Nothing once the
    ''' error has been shown.
    ''' </summary>
    Public Function RetornoSicoob(ByRef objRetornoSicoob As entidadeRetornoSicoob, ByRef intTimeSleep As Integer, ByRef intIdServico As Integer) As String

        Dim strRetorno As String = String.Empty
        Dim tpScopeSicoob As String = String.Empty

        Try
            ' The scope is read again on every call, and the same value is passed on as
            ' strTypeScope to the token requests, so the token scope and the flow chosen here
            ' agree.
            tpScopeSicoob = GetConfig("TYPE.SCOPE.SICOOB", Nothing, Nothing, "")

            ' Only the exact texts "boletoHibrido" and "pix" select a flow.
            ' ImportacaoArquivoRetornoSicoob checks the same setting, so the names returned here
            ' go to the importer of the same flow as long as the setting does not change between
            ' the two calls.
            If tpScopeSicoob = "boletoHibrido" Then
                strRetorno = RetornoSicoobBoletoHibrido(objRetornoSicoob, intTimeSleep, intIdServico, tpScopeSicoob)
            ElseIf tpScopeSicoob = "pix" Then
                strRetorno = RetornoSicoobPix(objRetornoSicoob, intTimeSleep, intIdServico, tpScopeSicoob)
            End If

            Return strRetorno
        Catch ex As Exception
            ' On a desktop the dialog blocks this thread until someone dismisses it.
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: RetornoSicoob")
        End Try

    End Function

    ''' <summary>
    ''' Runs one request cycle per movement situation code. Each cycle fetches a token and asks for
    ''' a movement of the contract carrying that code; when a request code comes back, it queries
    ''' the request's situation and downloads each listed file. Every downloaded file is
    ''' Base64-decoded into the Sicoob download folder, and its name is appended with a trailing
    ''' ";". A failure anywhere ends the whole run in the Catch, which marks the service with
    ''' Update_Erro and returns Nothing, even if some files were already written.
    ''' </summary>
    Public Function RetornoSicoobBoletoHibrido(ByRef objRetornoSicoob As entidadeRetornoSicoob, ByRef intTimeSleep As Integer, ByRef intIdServico As Integer, ByRef strTypeScope As String) As String

        Dim strResultadoFinal As String = String.Empty
        Dim strUrlToken As String = String.Empty
        Dim strClientID As String = String.Empty
        Dim strCertificadoPath As String = String.Empty
        Dim strCertificadoPassword As String = String.Empty
        Dim strCertificadoTrustedServerPath As String = String.Empty
        Dim strUrlSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado As String = String.Empty
        Dim strUrlConsultarSituacaoSolicitacaoMovimentacao As String = String.Empty
        Dim strUrlDownloadArquivoMovimentacao As String = String.Empty
        Dim intNumeroContrato As Integer = 0
        Dim strToken As String = String.Empty
        Dim strCodigoSituacao As String = String.Empty
        Dim objRegraNegocioGlobal As regraNegocioGlobal = Nothing
        Dim objRegraNegocioSicoob As regraNegocioSicoob = Nothing
        Dim objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado As entidadeSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformadoSicoob
        Dim objConsultarSituacaoSolicitacaoMovimentacao As entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob
        Dim objDownloadArquivoMovimentacao As entidadeDownloadArquivoMovimentacaoSicoob
        Dim objServicos As entidadeServicos = Nothing
        Dim objRepositorioServicos As repositorioServicos = Nothing

        Try
            objRegraNegocioGlobal = New regraNegocioGlobal
            objRegraNegocioSicoob = New regraNegocioSicoob
            objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado = New entidadeSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformadoSicoob
            objConsultarSituacaoSolicitacaoMovimentacao = New entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob
            objDownloadArquivoMovimentacao = New entidadeDownloadArquivoMovimentacaoSicoob
            objServicos = New entidadeServicos
            objRepositorioServicos = New repositorioServicos

            strUrlToken = GetConfig("URL.TOKEN.SICOOB", Nothing, Nothing, "")
            strClientID = GetConfig("CLIENTID.SICOOB", Nothing, Nothing, "")
            strCertificadoPath = GetConfig("PATH.CERTIFICADO.SICOOB", Nothing, Nothing, "")
            strCertificadoPassword = GetConfig("PASSWORD.CERTIFICADO.SICOOB", Nothing, Nothing, "")
            strCertificadoTrustedServerPath = GetConfig("PATH.CERTIFICADO.TRUSTEDSERVER.SICOOB", Nothing, Nothing, "")
            strUrlSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado = GetConfig("URL.SOLICITARMOVIMENTACAOCARTEIRACOBRANCAREGISTRADABENEFICIARIOINFORMADO.SICOOB", Nothing, Nothing, "")
            strUrlConsultarSituacaoSolicitacaoMovimentacao = GetConfig("URL.CONSULTARSITUACAOSOLICITACAOMOVIMENTACAO.SICOOB", Nothing, Nothing, "")
            strUrlDownloadArquivoMovimentacao = GetConfig("URL.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "")
            ' The contract number must be numeric text; otherwise Convert.ToInt32 throws here,
            ' before any API call, and the method ends in the Catch.
            intNumeroContrato = Convert.ToInt32(GetConfig("NUMEROCONTRATO.GERARBOLETO.SICOOB", Nothing, Nothing, ""))

            ' The codes are walked in this order, one full cycle each; adding or removing a code
            ' only means editing this ";"-separated text.
            Dim strCodSituacao As String = "1;2;3;4;5;6"
            Dim arrCodSituacao() As String = strCodSituacao.Split(";")

            For Each item In arrCodSituacao

                'CODIGO DE SITUACAO
                'GERADO = 1
                'TRANSMITIDO COM RECIBO = 2
                'MOVIMENTADO = 3
                'PARCIAL = 4
                'ENCERRADO COM ERRO = 5
                'ENCERRADO SEM ERRO = 6

                'Gerar Token
                TempoEsperaEntreApi(intTimeSleep)
                ' A fresh token is requested before every API call instead of reusing one, and
                ' each call is preceded by a pause of intTimeSleep milliseconds. With intTimeSleep
                ' = 1000 and no request created for any code, the loop still sleeps 2 s per code,
                ' 12 s over the six codes.
                strToken = objRegraNegocioSicoob.GerarToken(
                    strUrlToken,
                    strClientID,
                    strCertificadoPath,
                    strCertificadoPassword,
                    strCertificadoTrustedServerPath,
                    strTypeScope)

                ' This writes to the caller's object, which is then passed to the request; once
                ' the loop finishes, the caller sees CODIGOSITUACAO = 6, the last code processed.
                objRetornoSicoob.CODIGOSITUACAO = Convert.ToInt32(item)

                'Solicitar movimentação da carteira de cobrança registrada sob a modalidade beneficiário informado
                TempoEsperaEntreApi(intTimeSleep)
                ' The request reads the situation code just set on objRetornoSicoob together with
                ' its other fields. The CODIGOSOLICITACAO it returns is reused by the situation
                ' query and by every download of this cycle.
                objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado = objRegraNegocioSicoob.SolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado(
                    strToken,
                    strClientID,
                    strCertificadoPath,
                    strCertificadoPassword,
                    strUrlSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado,
                    intNumeroContrato,
                    objRetornoSicoob)

                ' A CODIGOSOLICITACAO of zero is taken as "no request created" for this code, and
                ' the cycle moves on to the next code without further calls.
                If objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado.CODIGOSOLICITACAO <> 0 Then

                    'Gerar Token
                    TempoEsperaEntreApi(intTimeSleep)
                    strToken = objRegraNegocioSicoob.GerarToken(
                        strUrlToken,
                        strClientID,
                        strCertificadoPath,
                        strCertificadoPassword,
                        strCertificadoTrustedServerPath,
                        strTypeScope)

                    'Consultar situação da Solicitação de Movimentação
                    'Status
                    'A = Acatado
                    'P = Processado
                    'C = Cancelado
                    TempoEsperaEntreApi(intTimeSleep)
                    ' The situation is asked for the request code just returned, with the same
                    ' contract number and certificate as the request itself.
                    objConsultarSituacaoSolicitacaoMovimentacao = objRegraNegocioSicoob.ConsultarSituacaoSolicitacaoMovimentacao(
                    strToken,
                    strClientID,
                    strCertificadoPath,
                    strCertificadoPassword,
                    strUrlSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado,
                    intNumeroContrato,
                    objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado.CODIGOSOLICITACAO)

                    ' A non-blank MENSAGEM from the situation query means nothing is downloaded
                    ' for this request. Only an empty message together with at least one file id
                    ' leads to downloads.
                    If String.IsNullOrWhiteSpace(objConsultarSituacaoSolicitacaoMovimentacao.MENSAGEM) Then
                        If objConsultarSituacaoSolicitacaoMovimentacao.IDARQUIVOS.Count <> 0 Then

                            ' Each file id gets its own token and its own download call, all under
                            ' the same request code.
                            For Each itemIdArquivo In objConsultarSituacaoSolicitacaoMovimentacao.IDARQUIVOS

                                'Gerar Token
                                TempoEsperaEntreApi(intTimeSleep)
                                strToken = objRegraNegocioSicoob.GerarToken(
                                    strUrlToken,
                                    strClientID,
                                    strCertificadoPath,
                                    strCertificadoPassword,
                                    strCertificadoTrustedServerPath,
                                    strTypeScope)

                                'Download Arquivo Movimentação
                                TempoEsperaEntreApi(intTimeSleep)
                                objDownloadArquivoMovimentacao = objRegraNegocioSicoob.DownloadArquivoMovimentacao(
                                strToken,
                                strClientID,
                                strCertificadoPath,
                                strCertificadoPassword,
                                strUrlDownloadArquivoMovimentacao,
                                intNumeroContrato,
                                objSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformado.CODIGOSOLICITACAO,
                                itemIdArquivo)

                                ' ARQUIVO carries the file body as Base64. Text that is not valid
                                ' Base64 throws FormatException and ends the run in the Catch, so
                                ' files already written stay on disk but their names are never
                                ' returned.
                                Dim encodedArray As Byte() = Convert.FromBase64String(objDownloadArquivoMovimentacao.ARQUIVO)
                                ' The path is a plain concatenation, so the folder setting must
                                ' end with a path separator, and WriteAllBytes replaces any
                                ' existing file of the same name.
                                ' ImportacaoArquivoRetornoSicoobBoletoHibrido later opens these
                                ' files through the same folder setting.
                                File.WriteAllBytes(GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + objDownloadArquivoMovimentacao.NOMEARQUIVO, encodedArray)

                                ' Each name is followed by ";", so two files a.zip and b.zip give
                                ' "a.zip;b.zip;", the form the importer expects when it drops the
                                ' last character and splits. No file at all leaves an empty
                                ' string.
                                strResultadoFinal = strResultadoFinal + objDownloadArquivoMovimentacao.NOMEARQUIVO + ";"

                            Next

                        End If
                    End If
                End If
            Next

            Return strResultadoFinal

        Catch ex As Exception
            ' objServicos only carries the service id for Update_Erro; MostrarErro shows the error
            ' text, and the function then returns Nothing.
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: RetornoSicoobBoletoHibrido")
        End Try

    End Function

    ''' <summary>
    ''' Asks for the pix charges in objRetornoSicoob's DATAINICIO to DATAFIM window with status
    ''' CONCLUIDA, pausing intTimeSleep milliseconds before the token and again before the query.
    ''' ConsultarPixPorData receives the Sicoob download folder and returns a name that
    ''' ImportacaoArquivoRetornoSicoobPix later looks up in that folder. Non-blank names are joined
    ''' with a trailing ";". On failure the service is marked with Update_Erro and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RetornoSicoobPix(ByRef objRetornoSicoob As entidadeRetornoSicoob, ByRef intTimeSleep As Integer, ByRef intIdServico As Integer, ByRef strTypeScope As String) As String

        Dim strResultadoFinal As String = String.Empty
        Dim strUrlToken As String = String.Empty
        Dim strClientID As String = String.Empty
        Dim strCertificadoPath As String = String.Empty
        Dim strCertificadoPassword As String = String.Empty
        Dim strCertificadoTrustedServerPath As String = String.Empty
        Dim strUrlConsultarListaPixPorData As String = String.Empty
        Dim strToken As String = String.Empty
        Dim strRetornoPix As String = String.Empty
        Dim objRegraNegocioSicoob As regraNegocioSicoob = Nothing
        Dim objServicos As entidadeServicos = Nothing
        Dim objRepositorioServicos As repositorioServicos = Nothing

        Try

            objRegraNegocioSicoob = New regraNegocioSicoob
            objServicos = New entidadeServicos
            objRepositorioServicos = New repositorioServicos

            strUrlToken = GetConfig("URL.TOKEN.SICOOB", Nothing, Nothing, "")
            strClientID = GetConfig("CLIENTID.SICOOB", Nothing, Nothing, "")
            strCertificadoPath = GetConfig("PATH.CERTIFICADO.SICOOB", Nothing, Nothing, "")
            strCertificadoPassword = GetConfig("PASSWORD.CERTIFICADO.SICOOB", Nothing, Nothing, "")
            strCertificadoTrustedServerPath = GetConfig("PATH.CERTIFICADO.TRUSTEDSERVER.SICOOB", Nothing, Nothing, "")
            strUrlConsultarListaPixPorData = GetConfig("URL.CONSULTAPIXPORDATA.SICOOB", Nothing, Nothing, "")

            ' Split yields a single element here, so the loop runs once; each further status name
            ' added with ";" would add one token-and-query pass.
            Dim strCodSituacao As String = "CONCLUIDA"
            Dim arrCodSituacao() As String = strCodSituacao.Split(";")

            For Each itemCodSituacao In arrCodSituacao

                'CODIGO DE SITUACAO
                'ATIVA
                'CONCLUIDA
                'REMOVIDA_PELO_USUARIO_RECEBEDOR
                'REMOVIDA_PELO_PSP

                'Gerar Token
                TempoEsperaEntreApi(intTimeSleep)
                strToken = objRegraNegocioSicoob.GerarToken(
                strUrlToken,
                strClientID,
                strCertificadoPath,
                strCertificadoPassword,
                strCertificadoTrustedServerPath,
                strTypeScope)

                'Consultar Lista Pix Por Data
                TempoEsperaEntreApi(intTimeSleep)
                ' The date window comes straight from the caller's objRetornoSicoob, which
                ' RetornoSicoob passes through unchanged.
                strRetornoPix = objRegraNegocioSicoob.ConsultarPixPorData(
                strToken,
                strClientID,
                strCertificadoPath,
                strCertificadoPassword,
                strUrlConsultarListaPixPorData,
                objRetornoSicoob.DATAINICIO,
                objRetornoSicoob.DATAFIM,
                itemCodSituacao,
                GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, ""))

                ' A blank result adds nothing to the list, so an empty return string means there
                ' is no file to import.
                If Not String.IsNullOrWhiteSpace(strRetornoPix) Then
                    strResultadoFinal = strResultadoFinal + strRetornoPix + ";"
                Else
                    Continue For
                End If

            Next

            Return strResultadoFinal

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: RetornoSicoobPix")
        End Try

    End Function

    ''' <summary>
    ''' Chooses the importer by the same TYPE.SCOPE.SICOOB setting RetornoSicoob used. The boleto
    ''' híbrido path opens zip files and the pix path reads JSON files, so the name list must come
    ''' from the matching Retorno flow. Any other setting does nothing and returns Nothing.
    ''' </summary>
    Public Function ImportacaoArquivoRetornoSicoob(ByRef strNomeArquivoRetorno As String, ByRef intIdServico As Integer)

        Dim tpScopeSicoob As String = String.Empty

        Try

            tpScopeSicoob = GetConfig("TYPE.SCOPE.SICOOB", Nothing, Nothing, "")

            If tpScopeSicoob = "boletoHibrido" Then
                ImportacaoArquivoRetornoSicoobBoletoHibrido(strNomeArquivoRetorno, intIdServico)
            ElseIf tpScopeSicoob = "pix" Then
                ImportacaoArquivoRetornoSicoobPix(strNomeArquivoRetorno, intIdServico)
            End If

        Catch ex As Exception
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: ImportacaoArquivoRetornoSicoob")
        End Try

    End Function

    ''' <summary>
    ''' Takes the ";"-terminated list from RetornoSicoobBoletoHibrido, opens each named zip from the
    ''' download folder, and imports each entry whose name marks a known record kind. Extracted
    ''' liquidation entries are moved to the move folder and all other extracted entries are
    ''' deleted. The zip itself is deleted once handled. The list must not be empty: Remove(Length -
    ''' 1) on "" throws, and the whole import ends in the Catch.
    ''' </summary>
    Public Function ImportacaoArquivoRetornoSicoobBoletoHibrido(ByRef strNomeArquivoRetorno As String, ByRef intIdServico As Integer)

        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos
        Dim strNomesArquivos As String
        Dim arrNomeArquivoRetorno As String()

        Try
            ' Drops the final ";" before splitting: "a.zip;b.zip;" becomes "a.zip;b.zip", which
            ' splits into a.zip and b.zip.
            strNomesArquivos = strNomeArquivoRetorno.Remove(strNomeArquivoRetorno.Length - 1)
            arrNomeArquivoRetorno = strNomesArquivos.Split(";")

            For Each nomeArquivo In arrNomeArquivoRetorno

                Dim strCaminhoDirBuscarArquivo As String = GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + nomeArquivo

                ' A name with no file behind it is skipped. The Delete after this block still
                ' runs, and File.Delete does not throw for a missing file.
                If File.Exists(strCaminhoDirBuscarArquivo) Then
                    ' The Using block closes the archive before the zip itself is deleted. Each
                    ' entry is extracted under its bare Name into the same download folder,
                    ' dropping any directory part it has inside the zip.
                    Using archive As ZipArchive = ZipFile.Open(strCaminhoDirBuscarArquivo, ZipArchiveMode.Read)
                        For Each entry As ZipArchiveEntry In archive.Entries
                            Dim strCaminhoDirDescomprimir As String = GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + entry.Name
                            Dim strCaminhoMoverArquivo As String = GetConfig("CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + entry.Name
                            ' ExtractToFile does not overwrite. If a file with the entry's name is
                            ' still in the folder, for example from a run that stopped midway, it
                            ' throws IOException, and the remaining entries and zips are not
                            ' processed.
                            entry.ExtractToFile(strCaminhoDirDescomprimir)

                            Dim strLinha As String = String.Empty

                            If File.Exists(strCaminhoDirDescomprimir) Then

                                Dim objReader As StreamReader
                                Dim strResultado As String
                                strResultado = ""
                                ' The file is read line by line and the lines are joined without
                                ' separators, which keeps JSON valid because line breaks between
                                ' tokens carry no meaning. VB compares a String with Nothing as
                                ' with "", so the loop also stops at the first empty line, and
                                ' text after a blank line is not read.
                                objReader = New StreamReader(strCaminhoDirDescomprimir)
                                strLinha = objReader.ReadLine()
                                Do While strLinha <> Nothing
                                    strResultado += strLinha
                                    strLinha = objReader.ReadLine()
                                Loop
                                objReader.Close()

                                ' A file that is empty or only whitespace is not deserialized, but
                                ' it is still moved or deleted below like any other entry.
                                If Not String.IsNullOrWhiteSpace(strResultado) Then

                                    Dim obj As Object
                                    ' The upper-cased name is tested with Like in the order
                                    ' written, and the first pattern that matches decides the
                                    ' record type. "*AVENC*" must stay ahead of "*VENC*", because
                                    ' every name containing AVENC also contains VENC; swapping
                                    ' them would load entidadeArquivoRetornoSicoobAVencer files as
                                    ' entidadeArquivoRetornoSicoobVencido.
                                    Dim strTipoArquivo As String = String.Empty

                                    'Carrega arquivo json entrada
                                    If (entry.Name.ToUpper() Like "*ENTR*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobEntrada))(strResultado)
                                        strTipoArquivo = "ENTR"
                                        'Carrega arquivo json prorrogações
                                    ElseIf (entry.Name.ToUpper() Like "*PROR*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobProrrogacoes))(strResultado)
                                        strTipoArquivo = "PROR"
                                        'Carrega arquivo json a vencer
                                    ElseIf (entry.Name.ToUpper() Like "*AVENC*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobAVencer))(strResultado)
                                        strTipoArquivo = "AVENC"
                                        'Carrega arquivo json vencido
                                    ElseIf (entry.Name.ToUpper() Like "*VENC*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobVencido))(strResultado)
                                        strTipoArquivo = "VENC"
                                        'Carrega arquivo json liquidações
                                    ElseIf (entry.Name.ToUpper() Like "*LIQUI*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobLiquidacoes))(strResultado)
                                        strTipoArquivo = "LIQUI"
                                        'Carrega arquivo json baixas
                                    ElseIf (entry.Name.ToUpper() Like "*BAIX*") Then
                                        obj = JsonConvert.DeserializeObject(Of List(Of entidadeArquivoRetornoSicoobBaixas))(strResultado)
                                        strTipoArquivo = "BAIX"
                                    End If

                                    ' Only a non-empty list is passed on; strTipoArquivo tells
                                    ' lSaveImportacaoArquivoRetornoSicoobBoletoHibrido which
                                    ' element type to cast the Object to.
                                    If obj.Count > 0 Then
                                        lSaveImportacaoArquivoRetornoSicoobBoletoHibrido(obj, strTipoArquivo, intIdServico)
                                    End If

                                End If

                            End If

                            ' Only liquidation entries are kept, moved to the move folder under
                            ' the same name. File.Move throws if a file of that name is already
                            ' there, which ends the import in the Catch. Every other extracted
                            ' entry is deleted.
                            If entry.Name.ToUpper() Like "*LIQUI*" Then
                                File.Move(strCaminhoDirDescomprimir, strCaminhoMoverArquivo)
                            Else
                                File.Delete(strCaminhoDirDescomprimir)
                            End If

                        Next
                    End Using
                End If

                ' The zip is removed after all its entries are handled, or at once when it was not
                ' found; an exception earlier in this pass leaves it in the folder.
                File.Delete(strCaminhoDirBuscarArquivo)

            Next

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: ImportacaoArquivoRetornoSicoobBoletoHibrido")
        End Try

    End Function

    ''' <summary>
    ''' Reads each JSON file named in the ";"-terminated list from RetornoSicoobPix out of the
    ''' Sicoob download folder. Only names matching "*JSON_PIX_*" are deserialized into
    ''' entidadeConsultarPixPorDataSicoob and, when cobs is not empty, saved through
    ''' lSaveImportacaoArquivoRetornoSicoobPix. An empty list string makes Remove(Length - 1) throw,
    ''' and the service is then marked with Update_Erro.
    ''' </summary>
    Public Function ImportacaoArquivoRetornoSicoobPix(ByRef strNomeArquivoRetorno As String, ByRef intIdServico As Integer)

        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos

        Try

            Dim strNomesArquivos As String = strNomeArquivoRetorno.Remove(strNomeArquivoRetorno.Length - 1)
            Dim arrNomeArquivoRetorno As String() = strNomesArquivos.Split(";")

            For Each nomeArquivo In arrNomeArquivoRetorno

                Dim strCaminhoDirBuscarArquivo As String = GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + nomeArquivo
                Dim reader As StreamReader
                Dim strLinha As String = String.Empty

                If File.Exists(strCaminhoDirBuscarArquivo) Then

                    Dim strCaminhoMoverArquivo As String = GetConfig("CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.SICOOB", Nothing, Nothing, "") + nomeArquivo

                    Dim strResultado As String = ""

                    ' Lines are joined without separators. The loop also ends at the first empty
                    ' line, since VB compares a String with Nothing as with "".
                    reader = New StreamReader(strCaminhoDirBuscarArquivo)
                    strLinha = reader.ReadLine()

                    While strLinha <> Nothing
                        strResultado += strLinha
                        strLinha = reader.ReadLine()
                    End While

                    reader.Close()

                    If Not String.IsNullOrWhiteSpace(strResultado) Then

                        Dim obj As Object
                        Dim strTipoArquivo As String = String.Empty

                        'Carrega arquivo json pix
                        If nomeArquivo.ToUpper() Like "*JSON_PIX_*" Then
                            obj = JsonConvert.DeserializeObject(Of entidadeConsultarPixPorDataSicoob)(strResultado)
                            strTipoArquivo = "RETORNOPIXSICOOB"

                            ' cobs is reached late-bound through Object; a reply with an empty
                            ' cobs list is not saved, but the file is still disposed of below.
                            If obj.cobs.Count > 0 Then
                                lSaveImportacaoArquivoRetornoSicoobPix(obj, strTipoArquivo, intIdServico)
                            End If

                        End If

                    End If

                    If nomeArquivo.ToUpper() Like "*JSON_BOLETO_*" Then
                        File.Move(strCaminhoDirBuscarArquivo, strCaminhoMoverArquivo)
                    Else
                        File.Delete(strCaminhoDirBuscarArquivo)
                    End If

                End If

                ' File.Delete does not throw for a missing file, so this call does nothing after
                ' the move or delete above and for names that were never found.
                File.Delete(strCaminhoDirBuscarArquivo)

            Next

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: ImportacaoArquivoRetornoSicoobPix")
        End Try

    End Function

    ''' <summary>
    ''' Receives the deserialized list as Object together with a type tag from the boleto híbrido
    ''' importer. The tag selects the branch and the element type the For Each casts to. The "LIQUI"
    ''' branch stores the record count, settles each liquidation through ArquivoRetornoLiquidacoes,
    ''' and then stores how many settlements were recorded.
    ''' </summary>
    Public Function lSaveImportacaoArquivoRetornoSicoobBoletoHibrido(ByRef vList As Object, ByRef strTipoArquivo As String, ByRef intIdServico As Integer)

        Dim objBanco As New entidadeBanco
        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos
        Dim objLogServicos As New entidadeLogServicos
        Dim objRepositorioLogServicos As New repositorioLogServicos

        Try

            If strTipoArquivo = "ENTR" Then

                For Each item As entidadeArquivoRetornoSicoobEntrada In vList

                Next

            ElseIf strTipoArquivo = "PROR" Then

                For Each item As entidadeArquivoRetornoSicoobProrrogacoes In vList

                Next

            ElseIf strTipoArquivo = "AVENC" Then

                For Each item As entidadeArquivoRetornoSicoobAVencer In vList

                Next

            ElseIf strTipoArquivo = "VENC" Then

                For Each item As entidadeArquivoRetornoSicoobVencido In vList

                Next

            ElseIf strTipoArquivo = "LIQUI" Then

                ' QTDTOTAL here is the number of liquidation records in the file, written before
                ' processing starts. The other save methods count matched invoices instead and
                ' write both totals at the end.
                objServicos.QTDTOTAL = vList.Count
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_1(objServicos)

                ' Only the executed counter is reset in this path; ArquivoRetornoLiquidacoes
                ' raises it for each invoice it actually settles.
                intCountExecutado = 0
                'ATUALIZAR OS DADOS DO BANCO NAS LIQUIDAÇÕES
                For Each item As entidadeArquivoRetornoSicoobLiquidacoes In vList
                    ' Each record has its own Try, so one bad record is logged and the loop goes
                    ' on with the next.
                    Try

                        ' NRBCO is set again for every record because CarregaDadosBanco hands back
                        ' a replacement object, which becomes objBanco. Its BAN_ID is the bank
                        ' code stored on the settled invoice.
                        objBanco.NRBCO = "756"
                        objBanco = CarregaDadosBanco(objBanco)

                        ArquivoRetornoLiquidacoes(
                    item.seuNumero,
                    item.valorLiquido,
                    item.dataLiquidacao,
                    item.dataVencimentoTitulo,
                    "SICOOB",
                    objBanco.BAN_ID,
                    intIdServico)

                    Catch ex As Exception
                        ' The log row carries service id 1 and the record's number, value and
                        ' date, but not the exception text. The same objLogServicos is refilled
                        ' and inserted for every failing record.
                        objLogServicos.IDSERVICO = 1
                        objLogServicos.NOME = "Serviço Retorno Bancos - SICOOB"
                        objLogServicos.DATA = DateTime.Now
                        objLogServicos.ERRO = $"NUMNF = {item.seuNumero} - VALOR LIQUIDO = {item.valorLiquido} - DATA LIQUIDAÇÃO = {item.dataLiquidacao}"
                        objRepositorioLogServicos.Insert(objLogServicos)
                    End Try
                Next

                ' Written after the loop, so an error that escapes the per-record Catch leaves
                ' QTDTOTAL stored but QTDEXECUTADO not updated.
                objServicos.QTDEXECUTADO = intCountExecutado
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_2(objServicos)

            ElseIf strTipoArquivo = "BAIX" Then

                For Each item As entidadeArquivoRetornoSicoobBaixas In vList

                Next

            End If

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: lSaveImportacaoArquivoRetornoSicoobBoletoHibrido")
        End Try

    End Function

    ''' <summary>
    ''' For each completed pix charge, the invoices whose NOSSONUMERO equals the txid are found
    ''' and settled. The payment date passed is the time the charge was paid (horario of its
    ''' first pix), so a charge listed again in a later run is seen as the same payment.
    ''' </summary>
    Public Function lSaveImportacaoArquivoRetornoSicoobPix(ByRef vList As Object, ByRef strTipoArquivo As String, ByRef intIdServico As Integer)

        Dim objBanco As New entidadeBanco
        Dim objNfPix As New entidadeNfPix
        Dim objRepositorioNfPix As New repositorioNfPix
        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos
        Dim objLogServicos As New entidadeLogServicos
        Dim objRepositorioLogServicos As New repositorioLogServicos

        Try

            If strTipoArquivo = "RETORNOPIXSICOOB" Then
                ' Both counters start at zero for this file. intCountGeral counts invoices matched
                ' to a completed charge, and intCountExecutado counts those
                ' ArquivoRetornoLiquidacoes settled.
                intCountGeral = 0
                intCountExecutado = 0
                ' cobs and the charge fields below are reached late-bound, so a missing field
                ' fails only at run time, inside the per-charge Try.
                For Each item In vList.cobs

                    Try

                        ' Charges in any other status are skipped and counted nowhere.
                        If item.status = "CONCLUIDA" Then
                            ' Only NOSSONUMERO is ever set on this filter object, so every charge
                            ' looks up NF pix rows by its txid alone.
                            objNfPix.NOSSONUMERO = item.txid

                            Dim obj As Object = objRepositorioNfPix.Select(objNfPix)

                            If obj.Count <> 0 Then

                                ' One charge may match several NF pix rows. Each row is settled
                                ' and counted separately, so intCountGeral can exceed the number
                                ' of charges.
                                For Each itemNfPix As entidadeNfPix In obj

                                    ' objBanco is replaced by CarregaDadosBanco on each pass, so
                                    ' NRBCO is set again before every lookup.
                                    objBanco.NRBCO = "756"
                                    objBanco = CarregaDadosBanco(objBanco)

                                    ' The due date handed on is the creation time plus expiracao
                                    ' seconds: a charge created at 12:00:00 with expiracao 3600
                                    ' yields 13:00:00 the same day. DateTime.Parse reads the
                                    ' creation text under the current culture.
                                    Dim inicio As DateTime = DateTime.Parse(Convert.ToString(item.calendario.criacao))
                                    Dim mDateFim As DateTime = inicio.AddSeconds(item.calendario.expiracao)

                                    ' The NF number comes from the NF pix row, the amount from
                                    ' valor.original, and the payment time from the first element
                                    ' of pix. A completed charge with an empty pix list throws and
                                    ' is logged.
                                    ArquivoRetornoLiquidacoes(Convert.ToString(itemNfPix.NUMNF),
                                                              item.valor.original,
                                                              item.pix(0).horario,
                                                              mDateFim,
                                                              "SICOOB",
                                                              objBanco.BAN_ID,
                                                              intIdServico)

                                    intCountGeral += 1

                                Next

                            End If

                        End If

                    Catch ex As Exception
                        ' The log puts the txid in the NUMNF slot and uses the current time as the
                        ' settlement date, evaluated when the message is built.
                        objLogServicos.IDSERVICO = 1
                        objLogServicos.NOME = "Serviço Retorno Bancos - SICOOB"
                        objLogServicos.DATA = DateTime.Now
                        objLogServicos.ERRO = "NUMNF = " & item.txid & " - VALOR LIQUIDO = " & item.valor.original & " - DATA LIQUIDAÇÃO = " & DateTime.Now
                        objRepositorioLogServicos.Insert(objLogServicos)
                    End Try

                Next

                ' Both totals are written only after every charge has been tried: first QTDTOTAL
                ' through Update_1, then QTDEXECUTADO through Update_2 on the same object.
                objServicos.QTDTOTAL = intCountGeral
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_1(objServicos)

                objServicos.QTDEXECUTADO = intCountExecutado
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_2(objServicos)

            End If

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: lSaveImportacaoArquivoRetornoSicoobPix")
        End Try

    End Function

    ''' <summary>
    ''' Lists boletos once per title status in the ";" list, each time with a new token and with no
    ''' pause between calls. ListarBoletos receives the Banco do Brasil download folder and returns
    ''' a name that ImportacaoArquivoRetornoBancoDoBrasil later looks up there. Non-blank names are
    ''' joined with a trailing ";", so two results x and y give "x;y;". On failure the service is
    ''' marked with Update_Erro and Nothing is returned.
    ''' </summary>
    Public Function RetornoBancoDoBrasil(ByRef intIdServico As Integer) As String

        Dim strRetorno As String = String.Empty
        Dim strUrlToken As String = String.Empty
        Dim strBasic As String = String.Empty
        Dim strGwDevAppKey As String = String.Empty
        Dim strUrlCobranca As String = String.Empty
        Dim intAgenciaBeneficiario As Integer = 0
        Dim intContaBeneficiario As Integer = 0
        Dim strToken As String = String.Empty
        Dim strResultado As String = String.Empty
        Dim objServicos As entidadeServicos = Nothing
        Dim objRepositorioServicos As repositorioServicos = Nothing
        Dim objRegraNegocio As regraNegocioBancoDoBrasil = Nothing

        Try

            objServicos = New entidadeServicos
            objRepositorioServicos = New repositorioServicos
            objRegraNegocio = New regraNegocioBancoDoBrasil
            Dim objIncluirBoletosBancoDoBrasil As New entidadeIncluirBoletosBancoDoBrasil

            strUrlToken = GetConfig("URL.TOKEN.BANCODOBRASIL", Nothing, Nothing, "")
            strBasic = GetConfig("BASIC.BANCODOBRASIL", Nothing, Nothing, "")
            strGwDevAppKey = GetConfig("GWDEVAPPKEY.BANCODOBRASIL", Nothing, Nothing, "")
            strUrlCobranca = GetConfig("URL.COBRANCA.BANCODOBRASIL", Nothing, Nothing, "")
            ' Agency and account must be numeric text; a non-numeric value throws here before any
            ' API call and ends in the Catch.
            intAgenciaBeneficiario = Convert.ToInt32(GetConfig("AGENCIABENEFICIARIO.BANCODOBRASIL", Nothing, Nothing, ""))
            intContaBeneficiario = Convert.ToInt32(GetConfig("CONTABENEFICIARIO.BANCODOBRASIL", Nothing, Nothing, ""))

            ' Each status in this ";" list produces one token request and one listing call, in the
            ' order written.
            Dim strCodSitTitulo As String = "A;B"
            Dim arrCodSitTitulo() As String = strCodSitTitulo.Split(";")


            For Each itemCodSituacaoTitulo In arrCodSitTitulo

                'Token = Token do Banco do Brasil
                'Status Titulo
                'A = EM ABERTO
                'B = BAIXADO POR PAGO

                'Gerar token banco do brasil
                strToken = objRegraNegocio.GerarToken(strUrlToken, strBasic)

                'Listar boletos
                strResultado = objRegraNegocio.ListarBoletos(
                    strUrlCobranca,
                    strToken,
                    strGwDevAppKey,
                    itemCodSituacaoTitulo,
                    intAgenciaBeneficiario,
                    intContaBeneficiario,
                    GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.BANCODOBRASIL", Nothing, Nothing, "")
                )

                ' A blank listing result is skipped, so no empty name enters the returned list.
                If Not String.IsNullOrWhiteSpace(strResultado) Then
                    strRetorno = strRetorno + strResultado + ";"
                Else
                    Continue For
                End If

            Next

            Return strRetorno

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: RetornoBancoDoBrasil")
        End Try

    End Function

    ''' <summary>
    ''' Reads each ";"-listed file from the Banco do Brasil download folder. Names matching
    ''' "*JSON_BOLETO_*" are deserialized into entidadeArquivoRetornoBancoDoBrasil, saved when
    ''' boletos is not empty, and then moved to the move folder; any other named file is deleted.
    ''' The list string must be non-empty, because Remove(Length - 1) on "" throws into the Catch.
    ''' </summary>
    Public Function ImportacaoArquivoRetornoBancoDoBrasil(ByRef strNomeArquivoRetorno As String, ByRef intIdServico As Integer)

        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos

        Try

            Dim strNomesArquivos As String = strNomeArquivoRetorno.Remove(strNomeArquivoRetorno.Length - 1)
            Dim arrNomeArquivoRetorno As String() = strNomesArquivos.Split(";")

            For Each nomeArquivo In arrNomeArquivoRetorno

                Dim strCaminhoDirBuscarArquivo As String = GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.BANCODOBRASIL", Nothing, Nothing, "") + nomeArquivo
                Dim reader As StreamReader
                Dim strLinha As String = String.Empty

                If File.Exists(strCaminhoDirBuscarArquivo) Then

                    Dim strCaminhoMoverArquivo As String = GetConfig("CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.BANCODOBRASIL", Nothing, Nothing, "") + nomeArquivo

                    Dim strResultado As String = ""

                    ' Lines are concatenated without separators, and reading stops at end of file
                    ' or at the first empty line, because a String compared with Nothing is
                    ' compared with "".
                    reader = New StreamReader(strCaminhoDirBuscarArquivo)
                    strLinha = reader.ReadLine()

                    While strLinha <> Nothing
                        strResultado += strLinha
                        strLinha = reader.ReadLine()
                    End While

                    reader.Close()

                    If Not String.IsNullOrWhiteSpace(strResultado) Then

                        Dim obj As Object
                        Dim strTipoArquivo As String = String.Empty

                        'Carrega arquivo json boletos
                        If nomeArquivo.ToUpper() Like "*JSON_BOLETO_*" Then
                            ' strTipoArquivo tells lSaveImportacaoArquivoRetornoBancoDoBrasil that
                            ' the Object holds this type; boletos is read late-bound.
                            obj = JsonConvert.DeserializeObject(Of entidadeArquivoRetornoBancoDoBrasil)(strResultado)
                            strTipoArquivo = "RETORNOBOLETOSBB"
                            If obj.boletos.Count > 0 Then
                                lSaveImportacaoArquivoRetornoBancoDoBrasil(obj, strTipoArquivo, intIdServico)
                            End If
                        End If

                    End If

                    If nomeArquivo.ToUpper() Like "*JSON_BOLETO_*" Then
                        ' File.Move throws IOException when the move folder already holds a file
                        ' of that name, which ends the import in the Catch with the remaining
                        ' names unprocessed.
                        File.Move(strCaminhoDirBuscarArquivo, strCaminhoMoverArquivo)
                    Else
                        File.Delete(strCaminhoDirBuscarArquivo)
                    End If

                End If

                ' File.Delete ignores a missing file, so this call does nothing after the move or
                ' delete above or for a name that was never found.
                File.Delete(strCaminhoDirBuscarArquivo)

            Next

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: ImportacaoArquivoRetornoBancoDoBrasil")
        End Try

    End Function

    ''' <summary>
    ''' For each boleto whose state code is 6, finds the NF pix rows whose NOSSONUMERO equals
    ''' numeroBoletoBB. For each such row it asks Banco do Brasil about that title, using a new
    ''' token. The invoice is settled only when that reply's MENSAGEM is "OK", using the reply's
    ''' receipt date with the listing's dataVencimento and valorPago. Each boleto has its own Try,
    ''' and the totals are written after the loop.
    ''' </summary>
    Public Function lSaveImportacaoArquivoRetornoBancoDoBrasil(ByRef vList As Object, ByRef strTipoArquivo As String, ByRef intIdServico As Integer)

        Dim strUrlToken As String = String.Empty
        Dim strBasic As String = String.Empty
        Dim strGwDevAppKey As String = String.Empty
        Dim strUrlCobranca As String = String.Empty
        Dim intNumeroConvenio As Integer = 0
        Dim strToken As String = String.Empty
        Dim objRegraNegocioBancoDoBrasil As New regraNegocioBancoDoBrasil
        Dim objEntidadeListarBoletoPorTituloDeCobranca As New entidadeListarBoletoPorTituloDeCobrancaBancoDoBrasil
        Dim objBanco As New entidadeBanco
        Dim objNfPix As New entidadeNfPix
        Dim objRepositorioNfPix As New repositorioNfPix
        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos
        Dim objLogServicos As New entidadeLogServicos
        Dim objRepositorioLogServicos As New repositorioLogServicos

        Try

            If strTipoArquivo = "RETORNOBOLETOSBB" Then

                intCountGeral = 0
                intCountExecutado = 0

                For Each item In vList.boletos

                    Try

                        ' Boletos with any other state code are skipped without a log entry or a
                        ' count.
                        If item.codigoEstadoTituloCobranca = 6 Then

                            ' Only NOSSONUMERO is set on this reused filter object; the same value
                            ' is later sent as the title to look up.
                            objNfPix.NOSSONUMERO = item.numeroBoletoBB

                            Dim obj As Object = objRepositorioNfPix.Select(objNfPix)

                            If obj.Count <> 0 Then

                                For Each itemNfPix As entidadeNfPix In obj

                                    ' These settings are read again for every matched row. A
                                    ' non-numeric convênio number throws here and is logged for
                                    ' this boleto.
                                    strUrlToken = GetConfig("URL.TOKEN.BANCODOBRASIL", Nothing, Nothing, "")
                                    strBasic = GetConfig("BASIC.BANCODOBRASIL", Nothing, Nothing, "")
                                    strGwDevAppKey = GetConfig("GWDEVAPPKEY.BANCODOBRASIL", Nothing, Nothing, "")
                                    strUrlCobranca = GetConfig("URL.COBRANCA.BANCODOBRASIL", Nothing, Nothing, "")
                                    intNumeroConvenio = Convert.ToInt32(GetConfig("NUMEROCONVENIO.BANCODOBRASIL", Nothing, Nothing, ""))

                                    'Gerar Token
                                    strToken = objRegraNegocioBancoDoBrasil.GerarToken(
                                    strUrlToken,
                                    strBasic)

                                    'consultar se o boleto hibrido esta baixado
                                    objEntidadeListarBoletoPorTituloDeCobranca = objRegraNegocioBancoDoBrasil.ListarBoletoPorTituloDeCobranca(
                                    strUrlCobranca,
                                    strToken,
                                    objNfPix.NOSSONUMERO,
                                    strGwDevAppKey,
                                    intNumeroConvenio
                                )

                                    ' Any MENSAGEM other than "OK" leaves the row unsettled and
                                    ' uncounted, with no log entry.
                                    If objEntidadeListarBoletoPorTituloDeCobranca.MENSAGEM = "OK" Then

                                        objBanco.NRBCO = "001"
                                        objBanco = CarregaDadosBanco(objBanco)

                                        ' Dots in DATARECEBIMENTOTITULO are replaced by slashes
                                        ' before Convert.ToDateTime parses it under the current
                                        ' culture. The due date comes from the listing, not from
                                        ' the per-title reply.
                                        ArquivoRetornoLiquidacoes(Convert.ToString(itemNfPix.NUMNF),
                                                          item.valorPago,
                                                          Convert.ToDateTime(objEntidadeListarBoletoPorTituloDeCobranca.DATARECEBIMENTOTITULO.Replace(".", "/")),
                                                          Convert.ToDateTime(item.dataVencimento),
                                                          "BANCO DO BRASIL",
                                                          objBanco.BAN_ID,
                                                          intIdServico)

                                        ' intCountGeral counts rows passed to
                                        ' ArquivoRetornoLiquidacoes, not boletos; whether an
                                        ' invoice was actually settled shows only in
                                        ' intCountExecutado.
                                        intCountGeral += 1

                                    End If

                                Next

                            End If

                        End If

                    Catch ex As Exception
                        objLogServicos.IDSERVICO = 1
                        objLogServicos.NOME = "Serviço Retorno Bancos - BANCO DO BRASIL"
                        objLogServicos.DATA = DateTime.Now
                        ' The NUMNF shown is the ten characters starting at index 10 of
                        ' numeroBoletoBB, so the number needs at least 20 characters. A shorter
                        ' one makes Substring throw inside this Catch, the exception reaches the
                        ' outer Catch, and the remaining boletos and the totals are not processed.
                        objLogServicos.ERRO = $"NUMNF = {Convert.ToString(item.numeroBoletoBB).Substring(10, 10)} - VALOR LIQUIDO = {item.valorPago} - DATA LIQUIDAÇÃO = {objEntidadeListarBoletoPorTituloDeCobranca.DATARECEBIMENTOTITULO}"
                        objRepositorioLogServicos.Insert(objLogServicos)
                    End Try

                Next

                ' Written only after every boleto has been tried; QTDTOTAL and QTDEXECUTADO go in
                ' two separate updates of the same service id.
                objServicos.QTDTOTAL = intCountGeral
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_1(objServicos)

                objServicos.QTDEXECUTADO = intCountExecutado
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_2(objServicos)

            End If

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: lSaveImportacaoArquivoRetornoBancoDoBrasil")
        End Try

    End Function

    ''' <summary>
    ''' This lists the beneficiary's paid boletos. ListarBoletos saves the result to the
    ''' download folder and returns its name, which comes back ";"-terminated.
    ''' </summary>
    Public Function RetornoCaixaEconomica(ByRef intIdServico As Integer) As String

        Dim strRetorno As String = String.Empty
        Dim strUrlToken As String = String.Empty
        Dim strClientID As String = String.Empty
        Dim strClientSecret As String = String.Empty
        Dim strUrlCobranca As String = String.Empty
        Dim strCodigoBeneficiario As String = String.Empty
        Dim strToken As String = String.Empty
        Dim strResultado As String = String.Empty
        Dim objServicos As entidadeServicos = Nothing
        Dim objRepositorioServicos As repositorioServicos = Nothing
        Dim objRegraNegocio As regraNegocioCaixaEconomica = Nothing

        Try

            objServicos = New entidadeServicos
            objRepositorioServicos = New repositorioServicos
            objRegraNegocio = New regraNegocioCaixaEconomica

            ' The five settings are read once per run. Unlike the other banks, a single listing
            ' call is made, with no status list and no pause.
            strUrlToken = GetConfig("URL.TOKEN.CAIXAECONOMICA", Nothing, Nothing, "")
            strClientID = GetConfig("CLIENTID.CAIXAECONOMICA", Nothing, Nothing, "")
            strClientSecret = GetConfig("CLIENTSECRET.CAIXAECONOMICA", Nothing, Nothing, "")
            strUrlCobranca = GetConfig("URL.COBRANCA.CAIXAECONOMICA", Nothing, Nothing, "")
            strCodigoBeneficiario = GetConfig("CODIGOBENEFICIARIO.CAIXAECONOMICA", Nothing, Nothing, "")

            'Gerar token caixa economica
            strToken = objRegraNegocio.GerarToken(strUrlToken, strClientID, strClientSecret)

            'Listar boletos pagos
            strResultado = objRegraNegocio.ListarBoletos(
                strUrlCobranca,
                strToken,
                strCodigoBeneficiario,
                GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.CAIXAECONOMICA", Nothing, Nothing, "")
            )

            ' A blank result is skipped so that no empty name reaches the ";" list.
            If Not String.IsNullOrWhiteSpace(strResultado) Then
                strRetorno = strRetorno + strResultado + ";"
            End If

            ' An empty result returns "". That value must not be handed to
            ' ImportacaoArquivoRetornoCaixaEconomica, whose Remove(Length - 1) throws on an empty
            ' string and ends in its Catch.
            Return strRetorno

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: RetornoCaixaEconomica")
        End Try

    End Function

    ''' <summary>
    ''' Reads each ";"-listed file from the Caixa download folder. A "*JSON_BOLETO_*" file is read
    ''' whole with File.ReadAllText and deserialized into entidadeArquivoRetornoCaixaEconomica. It
    ''' is saved when boletos is not empty and then moved to the move folder, even when it held no
    ''' boletos. Any other named file is deleted, and names with no file behind them are skipped.
    ''' </summary>
    Public Function ImportacaoArquivoRetornoCaixaEconomica(ByRef strNomeArquivoRetorno As String, ByRef intIdServico As Integer)

        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos

        Try

            ' This drops the trailing ";" added by RetornoCaixaEconomica.
            Dim strNomesArquivos As String = strNomeArquivoRetorno.Remove(strNomeArquivoRetorno.Length - 1)
            Dim arrNomeArquivoRetorno As String() = strNomesArquivos.Split(";")

            For Each nomeArquivo In arrNomeArquivoRetorno

                Dim strCaminhoDirBuscarArquivo As String = GetConfig("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO.CAIXAECONOMICA", Nothing, Nothing, "") + nomeArquivo
                ' Both paths are plain concatenations, so both folder settings must end with a
                ' path separator.
                Dim strCaminhoMoverArquivo As String = GetConfig("CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO.CAIXAECONOMICA", Nothing, Nothing, "") + nomeArquivo

                If File.Exists(strCaminhoDirBuscarArquivo) Then

                    If nomeArquivo.ToUpper() Like "*JSON_BOLETO_*" Then

                        ' ListarBoletos saves the reply on one line.
                        Dim strResultado As String = File.ReadAllText(strCaminhoDirBuscarArquivo)

                        If Not String.IsNullOrWhiteSpace(strResultado) Then

                            'Carrega arquivo json boletos
                            Dim obj As Object = JsonConvert.DeserializeObject(Of entidadeArquivoRetornoCaixaEconomica)(strResultado)

                            If obj.boletos.Count > 0 Then
                                lSaveImportacaoArquivoRetornoCaixaEconomica(obj, "RETORNOBOLETOSCAIXA", intIdServico)
                            End If

                        End If

                        ' File.Move throws IOException when the move folder already has a file
                        ' with this name, which ends the import in the Catch and skips the
                        ' remaining names.
                        File.Move(strCaminhoDirBuscarArquivo, strCaminhoMoverArquivo)
                    Else
                        File.Delete(strCaminhoDirBuscarArquivo)
                    End If

                End If

            Next

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: ImportacaoArquivoRetornoCaixaEconomica")
        End Try

    End Function

    ''' <summary>
    ''' For each paid boleto, the invoices sharing its nossoNumero are found and settled with
    ''' the boleto's payment and due dates. The listing already carries the payment date, so
    ''' there is no per-title call.
    ''' </summary>
    Public Function lSaveImportacaoArquivoRetornoCaixaEconomica(ByRef vList As Object, ByRef strTipoArquivo As String, ByRef intIdServico As Integer)

        Dim objBanco As New entidadeBanco
        Dim objNfPix As New entidadeNfPix
        Dim objRepositorioNfPix As New repositorioNfPix
        Dim objServicos As New entidadeServicos
        Dim objRepositorioServicos As New repositorioServicos
        Dim objLogServicos As New entidadeLogServicos
        Dim objRepositorioLogServicos As New repositorioLogServicos

        Try

            If strTipoArquivo = "RETORNOBOLETOSCAIXA" Then

                ' Both counters restart for this file: intCountGeral counts matched invoice rows,
                ' and intCountExecutado counts the settlements ArquivoRetornoLiquidacoes recorded.
                intCountGeral = 0
                intCountExecutado = 0

                For Each item In vList.boletos

                    Try

                        ' Only the exact text "PAGO" is settled; boletos in other situations are
                        ' skipped with no log entry.
                        If item.situacao = "PAGO" Then

                            ' Only NOSSONUMERO is set on this filter object, so the lookup uses
                            ' the boleto's nossoNumero alone, and one boleto may settle several
                            ' invoices.
                            objNfPix.NOSSONUMERO = item.nossoNumero

                            Dim obj As Object = objRepositorioNfPix.Select(objNfPix)

                            If obj.Count <> 0 Then

                                For Each itemNfPix As entidadeNfPix In obj

                                    ' NRBCO is set again each time because objBanco is replaced by
                                    ' the row CarregaDadosBanco returns.
                                    objBanco.NRBCO = "104"
                                    objBanco = CarregaDadosBanco(objBanco)

                                    ' valorPago, dataPagamento and dataVencimento are late-bound
                                    ' values converted implicitly to Double and Date; text that
                                    ' does not convert throws and is logged for this boleto.
                                    ArquivoRetornoLiquidacoes(Convert.ToString(itemNfPix.NUMNF),
                                                              item.valorPago,
                                                              item.dataPagamento,
                                                              item.dataVencimento,
                                                              "CAIXA ECONOMICA",
                                                              objBanco.BAN_ID,
                                                              intIdServico)

                                    intCountGeral += 1

                                Next

                            End If

                        End If

                    Catch ex As Exception
                        objLogServicos.IDSERVICO = 1
                        objLogServicos.NOME = "Serviço Retorno Bancos - CAIXA ECONOMICA"
                        objLogServicos.DATA = DateTime.Now
                        ' Unlike the logs of the other banks, this one shows the nossoNumero
                        ' rather than an NF number.
                        objLogServicos.ERRO = $"NOSSONUMERO = {item.nossoNumero} - VALOR LIQUIDO = {item.valorPago} - DATA LIQUIDAÇÃO = {item.dataPagamento}"
                        objRepositorioLogServicos.Insert(objLogServicos)
                    End Try

                Next

                objServicos.QTDTOTAL = intCountGeral
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_1(objServicos)

                objServicos.QTDEXECUTADO = intCountExecutado
                objServicos.ID = intIdServico
                objRepositorioServicos.Update_2(objServicos)

            End If

        Catch ex As Exception
            objServicos.ID = intIdServico
            objRepositorioServicos.Update_Erro(objServicos)
            MostrarErro("Ocorreu o Erro: " & Err.Description & " - Rotina: lSaveImportacaoArquivoRetornoCaixaEconomica")
        End Try

    End Function

    ' ARQUIVO RETORNO LIQUIDAÇÃO
    Public Function ArquivoRetornoLiquidacoes(ByRef strNumNF As String, ByRef dblValorLiquido As Double, ByRef dataPagamentoLiquidacao As Date, ByRef dataVencimentoLiquidacao As Date, ByRef strNomeBanco As String, ByRef intCodigoBanco As Integer, ByRef longIdServico As Long)

        ' Settles every invoice row with this NF number whose due date matches, choosing the case
        ' by FLGST. An open invoice is marked paid, with a convênio and devolução for any
        ' difference in value. An invoice at "P" with another payment date gets a full-value
        ' devolução once. An invoice at "C" with no earlier automatic "D" entry settles its open
        ' linked invoices or records a devolução. Each recorded case writes an
        ' automatic-collection entry and adds one to intCountExecutado. There is no Try, so errors
        ' reach the caller's per-item Catch, and updates already made stay.
        Dim tpScopeSicoob As String = String.Empty
        Dim strCodRef As String = String.Empty

        ' NOTA
        Dim objNf As New entidadeNf
        Dim objRepositorioNf As New repositorioNf
        ' The repositories return late-bound Object lists, so Count and indexing on them are
        ' resolved at run time.
        Dim lstNf As Object
        Dim objNf_CANCELADA As Object

        ' CONCORTE
        Dim objConcorte As New entidadeConcorte
        Dim objRepositorioConcorte As New repositorioConcorte
        Dim lstConcorte As Object

        ' CONVENIOS
        Dim objConvenios As New entidadeConvenios
        Dim objRepositorioConvenios As New repositorioConvenios

        ' DEVOLUCAO
        Dim objDevolucao As New entidadeDevolucao
        Dim objRepositorioDevolucao As New repositorioDevolucao

        ' NF PIX
        Dim objNfPix As New entidadeNfPix
        Dim objRepositorioNfPix As New repositorioNfPix

        ' ARRECADACAO AUTOMATICA
        Dim objArrecadacaoAutomatica As New entidadeArrecadacaoAutomatica
        Dim objRepositorioArrecadacaoAutomatica As New repositorioArrecadacaoAutomatica
        Dim lstArrecadacaoAutomatica As Object

        objNf.NUMNF = Convert.ToDouble(strNumNF)
        lstNf = objRepositorioNf.Select_22(objNf)

        ' When no invoice has this number, nothing is written and no counter moves.
        If lstNf.Count <> 0 Then

            For Each objNew As entidadeNf In lstNf

                ' The due date is copied per invoice so that the one-day shift below does not
                ' carry over to the next row.
                Dim dataVencimentoLiquidacao2 As Date = dataVencimentoLiquidacao

                ' One day of slack is allowed in one direction only. If the bank's due date is day
                ' 10 and DATAVENC is day 11, adding a day makes them equal, but a DATAVENC of day
                ' 9 never matches. Date equality also compares the time of day.
                If objNew.DATAVENC <> dataVencimentoLiquidacao2 Then

                    dataVencimentoLiquidacao2 = dataVencimentoLiquidacao2.AddDays(1)

                End If

                If objNew.DATAVENC = dataVencimentoLiquidacao2 Then

                    ' Invoices without a barcode image are left alone, whatever the payment.
                    If Not String.IsNullOrEmpty(objNew.CODBARRA_IMAGEM) Then

                        ' An invoice whose FLGST is none of P, C, J and R is treated as open and
                        ' is settled now.
                        If {"P", "C", "J", "R"}.Contains(objNew.FLGST) = False Then

                            ' This default reference goes to the automatic-collection entry unless
                            ' a value difference replaces it with the convênio's REF.
                            strCodRef = $"{objNew.NUMNF} - {objNew.MESANO} - LIQUIDADO"

                            objNew.DATAPAG = dataPagamentoLiquidacao
                            objNew.FLGST = "P"
                            objNew.BANARREC = intCodigoBanco
                            objNew.BANIDENT = strNomeBanco

                            ' The invoice row is written first; if a later step throws, it stays
                            ' marked as paid.
                            objRepositorioNf.Update_3(objNew)

                            objConcorte.CONS_ID = objNew.CONS_ID
                            objConcorte.UNID_ID = objNew.UNID_ID
                            objConcorte.ZONA = objNew.ZONA
                            objConcorte.LIVRO = objNew.LIVRO
                            objConcorte.CONTA = objNew.CONTA
                            objConcorte.NUMNF = objNew.NUMNF
                            ' The concorte row is matched on six keys and is updated only when
                            ' exactly one row comes back; zero or several rows are left as they
                            ' are.
                            lstConcorte = objRepositorioConcorte.Select_1(objConcorte)

                            If lstConcorte.Count = 1 Then

                                objConcorte = lstConcorte(0)
                                objConcorte.DATAPAG = dataPagamentoLiquidacao
                                objConcorte.SIT = "P"
                                objRepositorioConcorte.Update_3(objConcorte)

                            End If

                            'RECEBIMENTO A MAIOR/MENOR
                            If dblValorLiquido <> objNew.VALORLIQ Then

                                objConvenios.ZONA = objNew.ZONA
                                objConvenios.LIVRO = objNew.LIVRO
                                objConvenios.CONTA = objNew.CONTA
                                objConvenios.CONS_ID = objNew.CONS_ID
                                objConvenios.UNID_ID = objNew.UNID_ID
                                objConvenios.NUMNF = objNew.NUMNF
                                objConvenios.BANARREC = intCodigoBanco
                                objConvenios.BANIDENT = strNomeBanco
                                objConvenios.USUARIO_CADASTRO = "ARRECADACAO_AUTO"

                                ' The two tests are separate Ifs; since the values differ, exactly
                                ' one of them sets CONVENIO, VALOR and REF.
                                If dblValorLiquido > objNew.VALORLIQ Then
                                    objConvenios.CONVENIO = "9070000099"
                                    objConvenios.VALOR = dblValorLiquido - objNew.VALORLIQ
                                    objConvenios.REF = $"{objNew.NUMNF} - {objNew.MESANO} - DEVOLUÇÃO DE PAGAMENTO A MAIOR"
                                End If

                                If dblValorLiquido < objNew.VALORLIQ Then
                                    objConvenios.CONVENIO = "9080000004"
                                    objConvenios.VALOR = objNew.VALORLIQ - dblValorLiquido
                                    objConvenios.REF = $"{objNew.NUMNF} - {objNew.MESANO} - COBRANÇA DE PAGAMENTO A MENOR"
                                End If

                                ' The convênio covers the whole month after the payment. The text
                                ' "01/M/YYYY" is parsed and one month is added, so a January
                                ' payment gives DT_INI on the first of February and DT_FIM on its
                                ' last day from DaysInMonth. A December payment rolls into January
                                ' of the next year. The parse assumes the current culture reads
                                ' the day first.
                                Dim mDateInicio As Date = Convert.ToDateTime("01/" & dataPagamentoLiquidacao.Month.ToString() & "/" & dataPagamentoLiquidacao.Year.ToString()).AddMonths(1)
                                Dim mDateFim As Date = New Date(mDateInicio.Year, mDateInicio.Month, Date.DaysInMonth(mDateInicio.Year, mDateInicio.Month))

                                objConvenios.DT_INI = mDateInicio
                                objConvenios.DT_FIM = mDateFim
                                objConvenios.SIT = "NOVO"
                                objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                objRepositorioConvenios.Insert_3(objConvenios)
                                ' From here on, the automatic-collection entry carries the
                                ' convênio's reference instead of the LIQUIDADO text.
                                strCodRef = objConvenios.REF

                                ' Only an over-payment creates a devolução, for the amount paid
                                ' above VALORLIQ; an under-payment is left to the convênio alone.
                                If objConvenios.CONVENIO = "9070000099" Then

                                    'GERAR DEVOLUÇÃO REFERENTE AO CREDITO
                                    objDevolucao.NF = objNew.NUMNF
                                    objDevolucao.MESANO = objNew.MESANO
                                    objDevolucao.DATAEMIS = DateTime.Now
                                    objDevolucao.VALOR = dblValorLiquido - objNew.VALORLIQ
                                    objDevolucao.BANARREC = intCodigoBanco
                                    objDevolucao.ZONA = objNew.ZONA
                                    objDevolucao.LIVRO = objNew.LIVRO
                                    objDevolucao.CONTA = objNew.CONTA
                                    objDevolucao.TA = objNew.TA
                                    objRepositorioDevolucao.Insert(objDevolucao)

                                End If

                            End If

                            ' Type "L" records the settlement with the paid amount as Decimal, and
                            ' a blank UF is sent as a single space. Only after this call is the
                            ' invoice counted as executed.
                            GravaLiquidacaoArrecadacaoAutomatica(
                                objNew.NUMNF,
                                objNew.MESANO,
                                objNew.ZONA,
                                objNew.LIVRO,
                                objNew.CONTA,
                                Convert.ToDecimal(dblValorLiquido),
                                dataPagamentoLiquidacao,
                                "L",
                                intCodigoBanco,
                                strNomeBanco,
                                IIf(String.IsNullOrWhiteSpace(objNew.UF), " ", objNew.UF),
                                "OK",
                                longIdServico,
                                strCodRef
                                )

                            intCountExecutado += 1

                        Else

                            'LIQUIDADO PERIODO DEVIDO
                            If objNew.FLGST = "P" Then

                                ' A row already at "P" with the same payment date is taken as the
                                ' same payment seen again, and nothing is written. A different
                                ' date is treated as a second payment of the same invoice.
                                If objNew.DATAPAG <> dataPagamentoLiquidacao Then

                                    objConvenios.ZONA = objNew.ZONA
                                    objConvenios.LIVRO = objNew.LIVRO
                                    objConvenios.CONTA = objNew.CONTA
                                    objConvenios.NUMNF = objNew.NUMNF
                                    objConvenios.CONVENIO = "9070000082"
                                    objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                    objConvenios.BANARREC = intCodigoBanco
                                    objConvenios.BANIDENT = strNomeBanco

                                    ' Counts the existing convênios for this invoice, code,
                                    ' payment date and bank; the first cell of the first row holds
                                    ' the count. A non-zero count means this second payment was
                                    ' already recorded, so nothing is written or counted.
                                    Dim dt As DataTable = objRepositorioConvenios.SelectCount_3(objConvenios)

                                    If Convert.ToInt32(dt.Rows(0).ItemArray(0).ToString()) = 0 Then

                                        ' trata recebimento a maior/menor

                                        objConvenios.ZONA = objNew.ZONA
                                        objConvenios.LIVRO = objNew.LIVRO
                                        objConvenios.CONTA = objNew.CONTA
                                        objConvenios.CONS_ID = objNew.CONS_ID
                                        objConvenios.UNID_ID = objNew.UNID_ID
                                        objConvenios.NUMNF = objNew.NUMNF
                                        objConvenios.BANARREC = intCodigoBanco
                                        objConvenios.BANIDENT = strNomeBanco
                                        objConvenios.USUARIO_CADASTRO = "ARRECADACAO_AUTO"

                                        ' The whole amount paid is returned, because the invoice
                                        ' was already settled. The convênio covers the month after
                                        ' the payment, as in the open-invoice case.
                                        objConvenios.CONVENIO = "9070000082"

                                        objConvenios.VALOR = dblValorLiquido
                                        objConvenios.REF = $"{objNew.NUMNF} - {objNew.MESANO} - DEVOLUÇÃO DE DUP.PAGTO"

                                        Dim mDateInicio As Date = Convert.ToDateTime("01/" & dataPagamentoLiquidacao.Month.ToString() & "/" & dataPagamentoLiquidacao.Year.ToString()).AddMonths(1)
                                        Dim mDateFim As Date = New Date(mDateInicio.Year, mDateInicio.Month, Date.DaysInMonth(mDateInicio.Year, mDateInicio.Month))

                                        objConvenios.DT_INI = mDateInicio
                                        objConvenios.DT_FIM = mDateFim
                                        objConvenios.SIT = "NOVO"
                                        objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                        objRepositorioConvenios.Insert_3(objConvenios)
                                        strCodRef = objConvenios.REF

                                        objDevolucao.NF = objNew.NUMNF
                                        objDevolucao.MESANO = objNew.MESANO
                                        objDevolucao.DATAEMIS = DateTime.Now
                                        objDevolucao.VALOR = dblValorLiquido
                                        objDevolucao.BANARREC = intCodigoBanco
                                        objDevolucao.ZONA = objNew.ZONA
                                        objDevolucao.LIVRO = objNew.LIVRO
                                        objDevolucao.CONTA = objNew.CONTA
                                        objDevolucao.TA = objNew.TA
                                        objRepositorioDevolucao.Insert(objDevolucao)

                                        ' Type "D" marks the entry as a devolução rather than a
                                        ' settlement.
                                        GravaLiquidacaoArrecadacaoAutomatica(
                                        objNew.NUMNF,
                                        objNew.MESANO,
                                        objNew.ZONA,
                                        objNew.LIVRO,
                                        objNew.CONTA,
                                        Convert.ToDecimal(dblValorLiquido),
                                        dataPagamentoLiquidacao,
                                        "D",
                                        intCodigoBanco,
                                        strNomeBanco,
                                        IIf(String.IsNullOrWhiteSpace(objNew.UF), " ", objNew.UF),
                                        "OK",
                                        longIdServico,
                                        strCodRef
                                        )

                                        intCountExecutado += 1

                                    End If

                                End If

                                'SE PAGO ARRECADAÇÃO AUTOMATICA
                            ElseIf objNew.FLGST = "C" Then

                                ' For FLGST "C", the filter is filled with this payment's values
                                ' and type "D"; any matching automatic-collection row means the
                                ' payment was handled before, and the whole branch is skipped.
                                objArrecadacaoAutomatica.NUMNF = objNew.NUMNF
                                objArrecadacaoAutomatica.MESANO = objNew.MESANO
                                objArrecadacaoAutomatica.ZONA = objNew.ZONA
                                objArrecadacaoAutomatica.LIVRO = objNew.LIVRO
                                objArrecadacaoAutomatica.CONTA = objNew.CONTA
                                objArrecadacaoAutomatica.VALOR = Convert.ToDecimal(dblValorLiquido)
                                objArrecadacaoAutomatica.DATA = dataPagamentoLiquidacao
                                objArrecadacaoAutomatica.TIPO = "D"
                                objArrecadacaoAutomatica.BANARREC = intCodigoBanco
                                objArrecadacaoAutomatica.BANIDENT = strNomeBanco
                                objArrecadacaoAutomatica.UF = IIf(String.IsNullOrWhiteSpace(objNew.UF), " ", objNew.UF)

                                lstArrecadacaoAutomatica = objRepositorioArrecadacaoAutomatica.Select(objArrecadacaoAutomatica)

                                If lstArrecadacaoAutomatica.Count = 0 Then

                                    ' Looks up the invoices whose CANCELADA_NUMNF points to this
                                    ' one. When there are none, the payment is returned through a
                                    ' convênio and a devolução.
                                    objNf.CANCELADA_NUMNF = objNew.NUMNF
                                    objNf_CANCELADA = objRepositorioNf.Select_Nf_Cancelada(objNf)

                                    If objNf_CANCELADA.Count <> 0 Then

                                        For Each itemNotaCancelada As entidadeNf In objNf_CANCELADA

                                            ' regra para pagamento de faturas canceladas ...
                                            If {"P", "C", "J", "R"}.Contains(itemNotaCancelada.FLGST) = False Then

                                                strCodRef = $"{itemNotaCancelada.NUMNF} - {itemNotaCancelada.MESANO} - LIQUIDADO"

                                                itemNotaCancelada.DATAPAG = dataPagamentoLiquidacao
                                                itemNotaCancelada.FLGST = "P"
                                                itemNotaCancelada.BANARREC = intCodigoBanco
                                                itemNotaCancelada.BANIDENT = strNomeBanco

                                                objRepositorioNf.Update_3(itemNotaCancelada)

                                                objConcorte.CONS_ID = itemNotaCancelada.CONS_ID
                                                objConcorte.UNID_ID = itemNotaCancelada.UNID_ID
                                                objConcorte.ZONA = itemNotaCancelada.ZONA
                                                objConcorte.LIVRO = itemNotaCancelada.LIVRO
                                                objConcorte.CONTA = itemNotaCancelada.CONTA
                                                objConcorte.NUMNF = itemNotaCancelada.NUMNF
                                                lstConcorte = objRepositorioConcorte.Select_1(objConcorte)

                                                If lstConcorte.Count = 1 Then

                                                    objConcorte = lstConcorte(0)
                                                    objConcorte.DATAPAG = dataPagamentoLiquidacao
                                                    objConcorte.SIT = "P"
                                                    objRepositorioConcorte.Update_3(objConcorte)

                                                End If

                                                'RECEBIMENTO A MAIOR/MENOR
                                                If dblValorLiquido <> itemNotaCancelada.VALORLIQ Then

                                                    objConvenios.ZONA = itemNotaCancelada.ZONA
                                                    objConvenios.LIVRO = itemNotaCancelada.LIVRO
                                                    objConvenios.CONTA = itemNotaCancelada.CONTA
                                                    objConvenios.CONS_ID = itemNotaCancelada.CONS_ID
                                                    objConvenios.UNID_ID = itemNotaCancelada.UNID_ID
                                                    objConvenios.NUMNF = itemNotaCancelada.NUMNF
                                                    objConvenios.BANARREC = intCodigoBanco
                                                    objConvenios.BANIDENT = strNomeBanco
                                                    objConvenios.USUARIO_CADASTRO = "ARRECADACAO_AUTO"

                                                    If dblValorLiquido > itemNotaCancelada.VALORLIQ Then
                                                        objConvenios.CONVENIO = "9070000099"
                                                        objConvenios.VALOR = dblValorLiquido - itemNotaCancelada.VALORLIQ
                                                        objConvenios.REF = $"{itemNotaCancelada.NUMNF} - {itemNotaCancelada.MESANO} - DEVOLUÇÃO DE PAGAMENTO A MAIOR"
                                                    End If

                                                    If dblValorLiquido < itemNotaCancelada.VALORLIQ Then
                                                        objConvenios.CONVENIO = "9080000004"
                                                        objConvenios.VALOR = itemNotaCancelada.VALORLIQ - dblValorLiquido
                                                        objConvenios.REF = $"{itemNotaCancelada.NUMNF} - {itemNotaCancelada.MESANO} - COBRANÇA DE PAGAMENTO A MENOR"
                                                    End If

                                                    Dim mDateInicio As Date = Convert.ToDateTime("01/" & dataPagamentoLiquidacao.Month.ToString() & "/" & dataPagamentoLiquidacao.Year.ToString()).AddMonths(1)
                                                    Dim mDateFim As Date = New Date(mDateInicio.Year, mDateInicio.Month, Date.DaysInMonth(mDateInicio.Year, mDateInicio.Month))

                                                    objConvenios.DT_INI = mDateInicio
                                                    objConvenios.DT_FIM = mDateFim
                                                    objConvenios.SIT = "NOVO"
                                                    objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                                    objRepositorioConvenios.Insert_3(objConvenios)
                                                    strCodRef = objConvenios.REF

                                                    If objConvenios.CONVENIO = "9070000099" Then

                                                        'GERAR DEVOLUÇÃO REFERENTE AO CREDITO
                                                        objDevolucao.NF = itemNotaCancelada.NUMNF
                                                        objDevolucao.MESANO = itemNotaCancelada.MESANO
                                                        objDevolucao.DATAEMIS = DateTime.Now
                                                        objDevolucao.VALOR = dblValorLiquido - itemNotaCancelada.VALORLIQ
                                                        objDevolucao.BANARREC = intCodigoBanco
                                                        objDevolucao.ZONA = itemNotaCancelada.ZONA
                                                        objDevolucao.LIVRO = itemNotaCancelada.LIVRO
                                                        objDevolucao.CONTA = itemNotaCancelada.CONTA
                                                        objDevolucao.TA = itemNotaCancelada.TA
                                                        objRepositorioDevolucao.Insert(objDevolucao)

                                                    End If

                                                End If

                                                'BAIXA TABELA NFPIX
                                                objNfPix.NUMNF = itemNotaCancelada.NUMNF
                                                ' The NF pix rows are found by the linked invoice's
                                                ' NUMNF, MESANO and GRUPO. NOSSONUMERO is never set
                                                ' on this object, so it does not narrow the lookup.
                                                objNfPix.MESANO = itemNotaCancelada.MESANO
                                                objNfPix.GRUPO = itemNotaCancelada.GRUPO

                                                Dim objNfPix_Cancelada As Object = objRepositorioNfPix.Select(objNfPix)

                                                If objNfPix_Cancelada.Count <> 0 Then

                                                    For Each itemNotaPixCancelada As entidadeNfPix In objNfPix_Cancelada

                                                        ' BANIDENT is matched exactly here. For Sicoob the
                                                        ' scope setting decides between the boleto híbrido
                                                        ' and pix close calls, while Banco do Brasil and
                                                        ' Caixa rows both use BaixaBoletoHibrido. Any other
                                                        ' value closes nothing.
                                                        Select Case itemNotaPixCancelada.BANIDENT
                                                            Case "SICOOB"
                                                                'BAIXA LIQUIDACAO BOLETO HIBRIDO SICOOB
                                                                tpScopeSicoob = GetConfig("TYPE.SCOPE.SICOOB", Nothing, Nothing, "")
                                                                If tpScopeSicoob = "boletoHibrido" Then
                                                                    BaixaBoletoHibrido(itemNotaPixCancelada, itemNotaCancelada)
                                                                ElseIf tpScopeSicoob = "pix" Then
                                                                    BaixaPix(itemNotaPixCancelada, itemNotaCancelada)
                                                                End If
                                                            Case "BANCO DO BRASIL"
                                                                BaixaBoletoHibrido(itemNotaPixCancelada, itemNotaCancelada)
                                                            Case "CAIXA ECONOMICA"
                                                                BaixaBoletoHibrido(itemNotaPixCancelada, itemNotaCancelada)
                                                        End Select

                                                    Next

                                                End If

                                            Else

                                                ' The devolução is recorded against the cancelled
                                                ' invoice, not the linked one, and only when no
                                                ' convênio with this code, payment date and bank
                                                ' already exists for it.
                                                objConvenios.ZONA = objNew.ZONA
                                                objConvenios.LIVRO = objNew.LIVRO
                                                objConvenios.CONTA = objNew.CONTA
                                                objConvenios.NUMNF = objNew.NUMNF
                                                objConvenios.CONVENIO = "9070000081"
                                                objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                                objConvenios.BANARREC = intCodigoBanco
                                                objConvenios.BANIDENT = strNomeBanco

                                                Dim dtCancelada As DataTable = objRepositorioConvenios.SelectCount_3(objConvenios)

                                                If Convert.ToInt32(dtCancelada.Rows(0).ItemArray(0).ToString()) = 0 Then

                                                    objConvenios.ZONA = objNew.ZONA
                                                    objConvenios.LIVRO = objNew.LIVRO
                                                    objConvenios.CONTA = objNew.CONTA
                                                    objConvenios.CONS_ID = objNew.CONS_ID
                                                    objConvenios.UNID_ID = objNew.UNID_ID
                                                    objConvenios.NUMNF = objNew.NUMNF
                                                    objConvenios.BANARREC = intCodigoBanco
                                                    objConvenios.BANIDENT = strNomeBanco
                                                    objConvenios.USUARIO_CADASTRO = "ARRECADACAO_AUTO"

                                                    objConvenios.CONVENIO = "9070000081"

                                                    objConvenios.VALOR = dblValorLiquido
                                                    objConvenios.REF = $"{objNew.NUMNF} - {objNew.MESANO} - DEVOLUÇÃO POR FATURA CANCELADA"

                                                    Dim mDateInicio As Date = Convert.ToDateTime("01/" & dataPagamentoLiquidacao.Month.ToString() & "/" & dataPagamentoLiquidacao.Year.ToString()).AddMonths(1)
                                                    Dim mDateFim As Date = New Date(mDateInicio.Year, mDateInicio.Month, Date.DaysInMonth(mDateInicio.Year, mDateInicio.Month))

                                                    objConvenios.DT_INI = mDateInicio
                                                    objConvenios.DT_FIM = mDateFim
                                                    objConvenios.SIT = "NOVO"
                                                    objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                                    objRepositorioConvenios.Insert_3(objConvenios)
                                                    strCodRef = objConvenios.REF

                                                    objDevolucao.NF = objNew.NUMNF
                                                    objDevolucao.MESANO = objNew.MESANO
                                                    objDevolucao.DATAEMIS = DateTime.Now
                                                    objDevolucao.VALOR = dblValorLiquido
                                                    objDevolucao.BANARREC = intCodigoBanco
                                                    objDevolucao.ZONA = objNew.ZONA
                                                    objDevolucao.LIVRO = objNew.LIVRO
                                                    objDevolucao.CONTA = objNew.CONTA
                                                    objDevolucao.TA = objNew.TA
                                                    objRepositorioDevolucao.Insert(objDevolucao)

                                                End If

                                            End If

                                        Next

                                    Else

                                        'lançar em convenio e devolução
                                        'CI091R
                                        objConvenios.ZONA = objNew.ZONA
                                        ' With no linked invoice, the full payment is returned
                                        ' under the same code and guarded by the same existence
                                        ' check, so seeing the payment again does not duplicate
                                        ' the convênio.
                                        objConvenios.LIVRO = objNew.LIVRO
                                        objConvenios.CONTA = objNew.CONTA
                                        objConvenios.NUMNF = objNew.NUMNF
                                        objConvenios.CONVENIO = "9070000081"
                                        objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                        objConvenios.BANARREC = intCodigoBanco
                                        objConvenios.BANIDENT = strNomeBanco

                                        Dim dt As DataTable = objRepositorioConvenios.SelectCount_3(objConvenios)

                                        If Convert.ToInt32(dt.Rows(0).ItemArray(0).ToString()) = 0 Then

                                            objConvenios.ZONA = objNew.ZONA
                                            objConvenios.LIVRO = objNew.LIVRO
                                            objConvenios.CONTA = objNew.CONTA
                                            objConvenios.CONS_ID = objNew.CONS_ID
                                            objConvenios.UNID_ID = objNew.UNID_ID
                                            objConvenios.NUMNF = objNew.NUMNF
                                            objConvenios.BANARREC = intCodigoBanco
                                            objConvenios.BANIDENT = strNomeBanco
                                            objConvenios.USUARIO_CADASTRO = "ARRECADACAO_AUTO"

                                            objConvenios.CONVENIO = "9070000081"

                                            objConvenios.VALOR = dblValorLiquido
                                            objConvenios.REF = $"{objNew.NUMNF} - {objNew.MESANO} - DEVOLUÇÃO POR FATURA CANCELADA"

                                            Dim mDateInicio As Date = Convert.ToDateTime("01/" & dataPagamentoLiquidacao.Month.ToString() & "/" & dataPagamentoLiquidacao.Year.ToString()).AddMonths(1)
                                            Dim mDateFim As Date = New Date(mDateInicio.Year, mDateInicio.Month, Date.DaysInMonth(mDateInicio.Year, mDateInicio.Month))

                                            objConvenios.DT_INI = mDateInicio
                                            objConvenios.DT_FIM = mDateFim
                                            objConvenios.SIT = "NOVO"
                                            objConvenios.DT_CADASTRO = dataPagamentoLiquidacao
                                            objRepositorioConvenios.Insert_3(objConvenios)
                                            strCodRef = objConvenios.REF

                                            objDevolucao.NF = objNew.NUMNF
                                            objDevolucao.MESANO = objNew.MESANO
                                            objDevolucao.DATAEMIS = DateTime.Now
                                            objDevolucao.VALOR = dblValorLiquido
                                            objDevolucao.BANARREC = intCodigoBanco
                                            objDevolucao.ZONA = objNew.ZONA
                                            objDevolucao.LIVRO = objNew.LIVRO
                                            objDevolucao.CONTA = objNew.CONTA
                                            objDevolucao.TA = objNew.TA
                                            objRepositorioDevolucao.Insert(objDevolucao)

                                        End If

                                    End If

                                    ' This "D" entry is written whenever no earlier one was found,
                                    ' even if the convênio already existed. strCodRef holds
                                    ' whichever reference the last executed branch set.
                                    GravaLiquidacaoArrecadacaoAutomatica(
                                    objNew.NUMNF,
                                    objNew.MESANO,
                                    objNew.ZONA,
                                    objNew.LIVRO,
                                    objNew.CONTA,
                                    Convert.ToDecimal(dblValorLiquido),
                                    dataPagamentoLiquidacao,
                                    "D",
                                    intCodigoBanco,
                                    strNomeBanco,
                                    IIf(String.IsNullOrWhiteSpace(objNew.UF), " ", objNew.UF),
                                    "OK",
                                    longIdServico,
                                    strCodRef
                                    )

                                    ' Counted once per cancelled invoice, however many linked
                                    ' invoices were settled.
                                    intCountExecutado += 1

                                End If

                            End If

                        End If

                    End If

                End If

            Next

        End If

    End Function


    ''' <summary>
    ''' Blocks the calling thread for the given milliseconds. A value of 0 only gives up the rest of
    ''' the time slice and -1 waits forever. Other negative values make Thread.Sleep throw
    ''' ArgumentOutOfRangeException into the caller's Catch.
    ''' </summary>
    Private Function TempoEsperaEntreApi(ByRef intTempoEntreApi As Integer)

        Threading.Thread.Sleep(intTempoEntreApi)

    End Function

    ''' <summary>
    ''' Creates a new classGlobalArrecadacaoAutomatica for each call and forwards all fourteen
    ''' values to InsertArrecadacaoAutomatica. ArquivoRetornoLiquidacoes calls it with "L" for
    ''' settlements and "D" for devoluções.
    ''' </summary>
    Private Function GravaLiquidacaoArrecadacaoAutomatica(ByRef dblNumNF As Double, ByRef strMesAno As String, ByRef strZona As String,
                              ByRef strLivro As String, ByRef strConta As String, ByRef decValor As Decimal, ByRef data As Date,
                              ByRef strTipo As String, ByRef intCodigoBanco As Integer, ByRef strNomeBanco As String, ByRef strUf As String,
                                 ByRef strExecutadoSistema As String, ByRef longIdServico As Long, ByRef strRef As String)

        Dim objRefArrecadacaoAutomatica As New classGlobalArrecadacaoAutomatica
        objRefArrecadacaoAutomatica.InsertArrecadacaoAutomatica(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef)

    End Function

    ''' <summary>
    ''' Forwards the same fourteen values to UpdateArrecadacaoAutomatica on a new
    ''' classGlobalArrecadacaoAutomatica.
    ''' </summary>
    Private Function AtualizaLiquidacaoArrecadacaoAutomatica(ByRef dblNumNF As Double, ByRef strMesAno As String, ByRef strZona As String,
                          ByRef strLivro As String, ByRef strConta As String, ByRef decValor As Decimal, ByRef data As DateTime,
                          ByRef strTipo As String, ByRef intCodigoBanco As Integer, ByRef strNomeBanco As String, ByRef strUf As String,
                             ByRef strExecutadoSistema As String, ByRef longIdServico As Long, ByRef strRef As String)

        Dim objRefArrecadacaoAutomatica As New classGlobalArrecadacaoAutomatica
        objRefArrecadacaoAutomatica.UpdateArrecadacaoAutomatica(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef)

    End Function

    ''' <summary>
    ''' Returns the Boolean that SelectArrecadacaoAutomatica gives for the same fourteen values,
    ''' using a new classGlobalArrecadacaoAutomatica.
    ''' </summary>
    Private Function ConsultaLiquidacaoArrecadacaoAutomatica(ByRef dblNumNF As Double, ByRef strMesAno As String, ByRef strZona As String,
                          ByRef strLivro As String, ByRef strConta As String, ByRef decValor As Decimal, ByRef data As DateTime,
                          ByRef strTipo As String, ByRef intCodigoBanco As Integer, ByRef strNomeBanco As String, ByRef strUf As String,
                             ByRef strExecutadoSistema As String, ByRef longIdServico As Long, ByRef strRef As String) As Boolean

        Dim objRefArrecadacaoAutomatica As New classGlobalArrecadacaoAutomatica
        Return objRefArrecadacaoAutomatica.SelectArrecadacaoAutomatica(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef)

    End Function

    ''' <summary>
    ''' Returns the last row Select_1 finds for the filter, or the filter object itself when nothing
    ''' matches, in which case BAN_ID keeps whatever the caller's object held. Callers set NRBCO
    ''' before each call because the object they get back replaces their own.
    ''' </summary>
    Private Function CarregaDadosBanco(ByRef objBanco As entidadeBanco) As entidadeBanco

        Dim objRepositorioBanco As New repositorioBanco

        Dim lstBanco As Object = objRepositorioBanco.Select_1(objBanco)
        If lstBanco.Count > 0 Then
            For Each itemBanco As entidadeBanco In lstBanco
                Try
                    objBanco = itemBanco
                Catch ex As Exception

                End Try
            Next
        End If

        Return objBanco

    End Function

    ''' <summary>
    ''' Closes a linked boleto at its bank when automatic collection is on for that bank. BANIDENT
    ''' is upper-cased and trimmed to pick the setting name, and an unknown bank exits at once. The
    ''' setting counts as on only when a configuration row with that name exists and its trimmed
    ''' value is exactly "S"; with no row it is taken as "N".
    ''' </summary>
    Private Sub BaixaBoletoHibrido(ByVal objNfPix As entidadeNfPix, ByVal objNf As entidadeNf)

        Dim objConfiguracoes As New entidadeConfiguracoes
        Dim objRepositorioConfiguracoes As New repositorioConfiguracoes
        Dim objClassBaixaBanco As New classGlobalBaixaBanco
        Dim strBaixaAutomatica As String
        Dim strConfiguracao As String = String.Empty

        Select Case objNfPix.BANIDENT.ToUpper().Trim()
            Case "SICOOB"
                strConfiguracao = "arrecadacao.automatico.sicoob"
            Case "BANCO DO BRASIL"
                strConfiguracao = "arrecadacao.automatico.bancodobrasil"
            Case "CAIXA ECONOMICA"
                strConfiguracao = "arrecadacao.automatico.caixaeconomica"
            Case Else
                Exit Sub
        End Select

        objConfiguracoes.NOME = strConfiguracao

        Dim lstConfiguracoes As IList(Of entidadeConfiguracoes) = objRepositorioConfiguracoes.Select(objConfiguracoes)

        If lstConfiguracoes.Count <> 0 Then
            strBaixaAutomatica = Trim(GetConfig(strConfiguracao, Nothing, Nothing, ""))
        Else
            strBaixaAutomatica = "N"
        End If

        'BAIXA LIQUIDACAO BOLETO HIBRIDO
        If strBaixaAutomatica = "S" Then

            ' The close request carries only the NF number and the nosso número from the NF pix
            ' row, together with the linked invoice.
            Dim objEntidadeBoletoHibrido As New entidadeBoletoHibrido
            objEntidadeBoletoHibrido.NUMNF = objNfPix.NUMNF
            objEntidadeBoletoHibrido.NOSSONUMERO = objNfPix.NOSSONUMERO

            Dim strRetornoBaixa As String = String.Empty

            Select Case objNfPix.BANIDENT.ToUpper().Trim()
                Case "SICOOB"
                    strRetornoBaixa = objClassBaixaBanco.BaixaSicoob(objEntidadeBoletoHibrido, objNf)
                Case "BANCO DO BRASIL"
                    strRetornoBaixa = objClassBaixaBanco.BaixaBancoDoBrasil(objEntidadeBoletoHibrido, objNf)
                Case "CAIXA ECONOMICA"
                    strRetornoBaixa = objClassBaixaBanco.BaixaCaixaEconomica(objEntidadeBoletoHibrido, objNf)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Closes a Sicoob pix charge under the same rule as BaixaBoletoHibrido: a configuration row
    ''' must exist and its trimmed value must be "S". Any other bank exits at once.
    ''' </summary>
    Private Sub BaixaPix(ByVal objNfPix As entidadeNfPix, ByVal objNf As entidadeNf)

        Dim objConfiguracoes As New entidadeConfiguracoes
        Dim objRepositorioConfiguracoes As New repositorioConfiguracoes
        Dim objClassBaixaBanco As New classGlobalBaixaBanco
        Dim strBaixaAutomatica As String
        Dim strConfiguracao As String = String.Empty

        Select Case objNfPix.BANIDENT.ToUpper().Trim()
            Case "SICOOB"
                strConfiguracao = "arrecadacao.automatico.sicoob"
            Case Else
                Exit Sub
        End Select

        objConfiguracoes.NOME = strConfiguracao

        Dim lstConfiguracoes As IList(Of entidadeConfiguracoes) = objRepositorioConfiguracoes.Select(objConfiguracoes)

        If lstConfiguracoes.Count <> 0 Then
            strBaixaAutomatica = Trim(GetConfig(strConfiguracao, Nothing, Nothing, ""))
        Else
            strBaixaAutomatica = "N"
        End If

        'BAIXA LIQUIDACAO PIX
        If strBaixaAutomatica = "S" Then

            Dim objEntidadePix As New entidadePix
            ' The NF pix row's NOSSONUMERO is sent as the pix TXID, which matches how
            ' lSaveImportacaoArquivoRetornoSicoobPix looked up the row by txid.
            objEntidadePix.TXID = objNfPix.NOSSONUMERO

            Dim strRetornoBaixa As String = String.Empty

            Select Case objNfPix.BANIDENT.ToUpper().Trim()
                Case "SICOOB"
                    strRetornoBaixa = objClassBaixaBanco.BaixaSicoob(objEntidadePix, objNf)
            End Select

        End If

    End Sub

End Class
