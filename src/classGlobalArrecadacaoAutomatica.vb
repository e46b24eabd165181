Imports dalmera.ENTIDADE
Imports dalmera.BLL.Repositorio

''' <summary>
''' Registro de cada liquidação feita pela arrecadação automática (tabela
''' ARRECADACAO_AUTOMATICA): tipo "L" liquidação, "D" devolução.
''' </summary>
Public Class classGlobalArrecadacaoAutomatica

    ''' <summary>
    ''' The row is built by Entidade and handed to a new repositorioArrecadacaoAutomatica for
    ''' Insert. All three public methods take the same fourteen values in the same order, so one
    ''' argument list can go to SelectArrecadacaoAutomatica first and then to Insert or Update.
    ''' </summary>
    Public Sub InsertArrecadacaoAutomatica(ByVal dblNumNF As Double, ByVal strMesAno As String, ByVal strZona As String,
                              ByVal strLivro As String, ByVal strConta As String, ByVal decValor As Decimal, ByVal data As Date,
                              ByVal strTipo As String, ByVal intCodigoBanco As Integer, ByVal strNomeBanco As String, ByVal strUf As String,
                              ByVal strExecutadoSistema As String, ByVal longIdServico As Long, ByVal strRef As String)

        Dim objRepositorioArrecadacaoAutomatica As New repositorioArrecadacaoAutomatica
        objRepositorioArrecadacaoAutomatica.Insert(Entidade(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef))

    End Sub

    ''' <summary>
    ''' Update receives the full entity, not only the changed fields, so every argument must hold
    ''' the value the row should end with.
    ''' </summary>
    Public Sub UpdateArrecadacaoAutomatica(ByVal dblNumNF As Double, ByVal strMesAno As String, ByVal strZona As String,
                              ByVal strLivro As String, ByVal strConta As String, ByVal decValor As Decimal, ByVal data As Date,
                              ByVal strTipo As String, ByVal intCodigoBanco As Integer, ByVal strNomeBanco As String, ByVal strUf As String,
                              ByVal strExecutadoSistema As String, ByVal longIdServico As Long, ByVal strRef As String)

        Dim objRepositorioArrecadacaoAutomatica As New repositorioArrecadacaoAutomatica
        objRepositorioArrecadacaoAutomatica.Update(Entidade(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef))

    End Sub

    ''' <summary>Diz se já existe o registro com estes valores.</summary>
    Public Function SelectArrecadacaoAutomatica(ByVal dblNumNF As Double, ByVal strMesAno As String, ByVal strZona As String,
                              ByVal strLivro As String, ByVal strConta As String, ByVal decValor As Decimal, ByVal data As Date,
                              ByVal strTipo As String, ByVal intCodigoBanco As Integer, ByVal strNomeBanco As String, ByVal strUf As String,
                              ByVal strExecutadoSistema As String, ByVal longIdServico As Long, ByVal strRef As String) As Boolean

        Dim objRepositorioArrecadacaoAutomatica As New repositorioArrecadacaoAutomatica
        ' Count <> 0 turns the repository's list into a yes or no: zero matches gives False, and
        ' one or several give True.
        Return objRepositorioArrecadacaoAutomatica.Select(Entidade(dblNumNF, strMesAno, strZona, strLivro, strConta, decValor, data, strTipo, intCodigoBanco, strNomeBanco, strUf, strExecutadoSistema, longIdServico, strRef)).Count <> 0

    End Function

    Private Function Entidade(ByVal dblNumNF As Double, ByVal strMesAno As String, ByVal strZona As String,
                              ByVal strLivro As String, ByVal strConta As String, ByVal decValor As Decimal, ByVal data As Date,
                              ByVal strTipo As String, ByVal intCodigoBanco As Integer, ByVal strNomeBanco As String, ByVal strUf As String,
                              ByVal strExecutadoSistema As String, ByVal longIdServico As Long, ByVal strRef As String) As entidadeArrecadacaoAutomatica

        ' Arguments map to column properties by position: intCodigoBanco goes to BANARREC,
        ' strNomeBanco to BANIDENT, strExecutadoSistema to EXECUTADO_SISTEMA and longIdServico to
        ' ID_SERVICO. Insert, Update and Select all go through here, so a new column needs this
        ' initializer and the four signatures changed together.
        Return New entidadeArrecadacaoAutomatica With {
            .NUMNF = dblNumNF, .MESANO = strMesAno, .ZONA = strZona, .LIVRO = strLivro, .CONTA = strConta, .VALOR = decValor, .DATA = data,
            .TIPO = strTipo, .BANARREC = intCodigoBanco, .BANIDENT = strNomeBanco, .UF = strUf, .EXECUTADO_SISTEMA = strExecutadoSistema,
            .ID_SERVICO = longIdServico, .REF = strRef}

    End Function

End Class
