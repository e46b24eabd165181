Imports System.IO
Imports System.IO.Compression
Imports dalmera.Util
Imports Xunit

''' <summary>As importações de arquivos já baixados, sem chamar os bancos.</summary>
Public Class ImportacaoTeste

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test gets a fresh database and fresh
        ' folders.
        NovoBanco()
    End Sub

    <Fact>
    Public Sub ZipDeLiquidacaoLiquidaRegistraOInvalidoEArquiva()
        Fatura(1001, #12/10/2026#, 100D)
        Dim intServico As Integer = Servico()
        Dim strDownload As String = Pasta & "SICOOB/download/"
        ' One zip entry holds two liquidations: seuNumero "ABC", which matches no numeric invoice,
        ' and 1001, which pays its full 100.
        Using objZip As ZipArchive = ZipFile.Open(strDownload & "MOV_1.zip", ZipArchiveMode.Create), objEscritor As New StreamWriter(objZip.CreateEntry("LIQUIDACAO_1.json").Open())
            objEscritor.Write("[{""seuNumero"":""ABC"",""valorLiquido"":50.0,""dataLiquidacao"":""2026-12-15T00:00:00"",""dataVencimentoTitulo"":""2026-12-10T00:00:00""}," &
                              "{""seuNumero"":""1001"",""valorLiquido"":100.0,""dataLiquidacao"":""2026-12-15T00:00:00"",""dataVencimentoTitulo"":""2026-12-10T00:00:00""}]")
        End Using

        ' The file list is given as names each ending with a semicolon.
        Call New classGlobalRetornoBanco().ImportacaoArquivoRetornoSicoob("MOV_1.zip;", intServico)

        ' The expected outcome is that ABC is logged, 1001 is paid on the liquidation date, and
        ' the service counts 2 records with 1 done. The extracted JSON should move to the archive
        ' folder, leaving the download folder empty.
        Assert.Equal(1, Contar("logservicos", "erro LIKE 'NUMNF = ABC %'"))
        Assert.Equal(1, Contar("nf", "numnf = 1001 AND flgst = 'P' AND datapag = '2026-12-15'"))
        Assert.Equal(1, Contar("servicos", "id = @p0 AND qtdtotal = 2 AND qtdexecutado = 1", intServico))
        Assert.True(File.Exists(Pasta & "SICOOB/arquivo/LIQUIDACAO_1.json"))
        Assert.Empty(Directory.GetFiles(strDownload))
    End Sub

    <Fact>
    Public Sub ArquivoPixLiquidaAFaturaDoTxid()
        Config("TYPE.SCOPE.SICOOB", "pix")
        Fatura(1001, #12/15/2026#, 100D, strNossoNumero:="TX1001")
        Fatura(1002, #12/15/2026#, 100D, strNossoNumero:="TX1002")
        ' TX1001 is CONCLUIDA with a pix payment, while TX1002 is still ATIVA without one, so only
        ' invoice 1001 should become paid.
        File.WriteAllText(Pasta & "SICOOB/download/JSON_PIX_1.json",
            "{""cobs"":[{""status"":""CONCLUIDA"",""txid"":""TX1001"",""calendario"":{""criacao"":""2026-12-14T00:00:00"",""expiracao"":86400},""valor"":{""original"":""100.00""},""pix"":[{""horario"":""2026-12-14T10:00:00""}]}," &
            "{""status"":""ATIVA"",""txid"":""TX1002"",""calendario"":{""criacao"":""2026-12-14T00:00:00"",""expiracao"":86400},""valor"":{""original"":""100.00""}}]}")

        Call New classGlobalRetornoBanco().ImportacaoArquivoRetornoSicoob("JSON_PIX_1.json;", Servico())

        Assert.Equal("P", Situacao(1001))
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 1001 AND tipo = 'L' AND valor = 100"))
        Assert.Equal("A", Situacao(1002))
        Assert.Empty(Directory.GetFiles(Pasta & "SICOOB/download/"))
    End Sub

End Class
