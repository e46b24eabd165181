' Reads a semicolon-separated list of bank names from configuration and, for each bank, logs a
' service run, fetches that bank's return file and imports it. RetornoBancos splits the list and
' passes each trimmed, upper-cased name to ProcessarBanco. ProcessarBanco inserts a service row,
' reads back its ID, runs the bank's fetch and import with that ID, then marks the row executed.
' GetConfig is the shared settings lookup. One Try surrounds the whole loop, so a failure in one
' bank stops every bank after it.
Imports dalmera.BLL.Repositorio
Imports dalmera.ENTIDADE
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices
Imports System.IO.Compression


Public Class classWindowsServiceRetornoBanco

    Public Sub RetornoBancos()
        Try
            ' If the setting is missing, GetConfig returns an empty string, so Split yields one
            ' empty name; a service row is still logged for it, but no Case matches.
            Dim lBancos As String = GetConfig("BANCOS.PIX")

            'Dividir a string pelo delimitador ";"
            Dim lArrayBancos() As String = lBancos.Split(";"c)

            ' Trim and ToUpper are needed because the Select Case below compares exact upper-case
            ' text, so "sicoob " becomes "SICOOB".
            For Each iBanco As String In lArrayBancos
                'Chamar a rotina ProcessarBanco
                ProcessarBanco(iBanco.Trim.ToUpper)
            Next
        Catch ex As Exception
            MostrarErro("Ocorreu o erro: " & ex.Message & " - Rotina: RetornoBancos")
        End Try
    End Sub

    ''' <summary>
    ''' A failure after the ID is known is written to the row through Update_Erro and then rethrown
    ''' to RetornoBancos.
    ''' </summary>
    Private Sub ProcessarBanco(banco As String)
        Dim bllArquivo As New classGlobalRetornoBanco
        Dim lEntidadeRetornoSicoob As New entidadeRetornoSicoob
        Dim lEntidadeServicos As New entidadeServicos
        Dim lRepositorioServicos As New repositorioServicos
        Dim lID_Servico As Integer = 0

        Try
            lEntidadeServicos.IDSERVICO = 1
            lEntidadeServicos.DATA = Date.Today
            lEntidadeServicos.EXECUTADO = False
            lEntidadeServicos.QTDTOTAL = 0
            lEntidadeServicos.QTDEXECUTADO = 0
            lEntidadeServicos.NOME = $"Serviço Retorno Bancos - {banco}"

            ' Insert returns nothing here, so the ID is found by querying with the same entity
            ' values, and exactly one matching row must come back; zero or several rows raise the
            ' exception below.
            lRepositorioServicos.Insert(lEntidadeServicos)

            'Instruções para recuperar o ID do servico
            Dim lDataTable As DataTable = lRepositorioServicos.Select_1(lEntidadeServicos)

            If lDataTable.Rows.Count = 1 Then
                lID_Servico = Convert.ToInt32(lDataTable.Rows(0)(0))
                lEntidadeServicos.ID = lID_Servico
            Else
                Throw New Exception("Erro ao recuperar ID do serviço.")
            End If

            ' The current time replaces the date only after the lookup, so the lookup used the
            ' same date value that was inserted.
            lEntidadeServicos.DATA = Date.Now
            lRepositorioServicos.Update(lEntidadeServicos)

            Dim lArquivo As String = String.Empty

            Select Case banco
                Case "SICOOB"
                    ' Convert.ToInt32 throws if this setting is absent, because GetConfig then
                    ' returns an empty string. The date window runs from the day before the run
                    ' date through the run date.
                    Dim lPausaRetornoSicoob As Integer = Convert.ToInt32(GetConfig("arrecadacao.automatico.sicoob.sleep"))
                    lEntidadeRetornoSicoob.DATAINICIO = Date.Today.AddDays(-1)
                    lEntidadeRetornoSicoob.DATAFIM = Date.Today
                    lArquivo = bllArquivo.RetornoSicoob(lEntidadeRetornoSicoob, lPausaRetornoSicoob, lID_Servico)

                    ' An empty path means there is nothing to import, and the run is still marked
                    ' executed.
                    If Not (String.IsNullOrWhiteSpace(lArquivo)) Then
                        bllArquivo.ImportacaoArquivoRetornoSicoob(lArquivo, lID_Servico)
                    End If
                Case "BANCO DO BRASIL"
                    lArquivo = bllArquivo.RetornoBancoDoBrasil(lID_Servico)

                    If Not (String.IsNullOrWhiteSpace(lArquivo)) Then
                        bllArquivo.ImportacaoArquivoRetornoBancoDoBrasil(lArquivo, lID_Servico)
                    End If
                Case "CAIXA ECONOMICA"
                    lArquivo = bllArquivo.RetornoCaixaEconomica(lID_Servico)

                    If Not (String.IsNullOrWhiteSpace(lArquivo)) Then
                        bllArquivo.ImportacaoArquivoRetornoCaixaEconomica(lArquivo, lID_Servico)
                    End If

            End Select

            ' Names that match no Case also reach this line and are recorded as executed without
            ' any work done.
            lEntidadeServicos.EXECUTADO = True
            lEntidadeServicos.DATA = Date.Now
            lRepositorioServicos.Update(lEntidadeServicos)
        Catch ex As Exception
            ' When the failure comes from Insert or the ID lookup, no row receives the error mark.
            If lID_Servico > 0 Then
                lEntidadeServicos.ID = lID_Servico
                lRepositorioServicos.Update_Erro(lEntidadeServicos)
            End If

            Throw
        End Try
    End Sub

End Class

Module moduleGlobal

    ''' <summary>
    ''' Only the first row returned is used. When no row matches, the result is pRetornoPadrao, or
    ''' an empty string if no default is given.
    ''' </summary>
    Public Function GetConfig(pParametro As String, Optional pRetornoPadrao As Object = Nothing, Optional pBanco_Dados As String = Nothing, Optional pTabela As String = "") As Object
        Dim lEntidadeConfiguracoes As New entidadeConfiguracoes
        Dim lRepositorioConfiguracoes As New repositorioConfiguracoes
        Dim lRetorno As Object = Nothing

        lEntidadeConfiguracoes.NOME = pParametro
        Dim lColEntidade As Object = lRepositorioConfiguracoes.Select(lEntidadeConfiguracoes)

        ' lColEntidade is typed as Object, so Count and the enumeration are resolved late, at run
        ' time.
        If lColEntidade.Count <> 0 Then
            For Each iEntidade As entidadeConfiguracoes In lColEntidade
                Select Case iEntidade.TIPO
                    Case "String"
                        lRetorno = iEntidade.VALOR
                    Case "Número Inteiro"
                        lRetorno = Convert.ToInt32(iEntidade.VALOR)
                    Case "Número Real"
                        lRetorno = Convert.ToDouble(iEntidade.VALOR)
                    Case "Boolean", "BOOLEAN"
                        ' Only the exact texts "True" and "TRUE" give True; "true" or "1" give
                        ' False.
                        lRetorno = (iEntidade.VALOR = "True" Or iEntidade.VALOR = "TRUE")
                    Case Else
                        lRetorno = iEntidade.VALOR
                End Select
                Exit For
            Next
        Else
            If pRetornoPadrao IsNot Nothing Then
                lRetorno = pRetornoPadrao
            Else
                lRetorno = String.Empty
            End If
        End If

        Return lRetorno
    End Function

    ''' <summary>
    ''' Shows the error dialog. With no desktop session (a Windows service, a scheduler, no
    ''' display), Windows Forms throws instead; the message then goes to standard error and the
    ''' run goes on.
    ''' </summary>
    Public Sub MostrarErro(strMensagem As String)
        Try
            MessageBox.Show(strMensagem, "Aviso de Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Console.Error.WriteLine(strMensagem)
        End Try
    End Sub

End Module
