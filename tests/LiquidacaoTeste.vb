Imports dalmera.ENTIDADE
Imports dalmera.Util
Imports Xunit

''' <summary>GetConfig e as regras de ArquivoRetornoLiquidacoes.</summary>
Public Class LiquidacaoTeste

    Private ReadOnly dataPag As Date = #12/15/2026#
    ''' <summary>
    ''' Payment falls five days after the due date. Liquidar uses these two dates unless a test
    ''' passes its own.
    ''' </summary>
    Private ReadOnly dataVenc As Date = #12/10/2026#
    Private ReadOnly objRetorno As New classGlobalRetornoBanco

    Public Sub New()
        NovoBanco()
    End Sub

    Private Sub Liquidar(strNumNF As String, dblValor As Double, Optional dataVencBanco As Date = Nothing, Optional dataPagamento As Date = Nothing)
        ' An omitted Date equals Nothing, which is 1 January of year 1, so comparing with Nothing
        ' detects it. In this call the payment date comes before the due date, and the bank name
        ' is always SICOOB.
        objRetorno.ArquivoRetornoLiquidacoes(strNumNF, dblValor, If(dataPagamento = Nothing, dataPag, dataPagamento), If(dataVencBanco = Nothing, dataVenc, dataVencBanco), "SICOOB", 1, 7)
    End Sub

    <Fact>
    Public Sub GetConfigTipaPeloTipoEUsaOPadrao()
        ' The setting type decides the result. "Número Inteiro" gives 42, and "Número Real" reads
        ' the comma decimal 1,5 as 1.5. "Boolean" with True gives True, while "BOOLEAN" with
        ' lowercase true is expected to give False.
        Sql("INSERT INTO configuracoes VALUES ('t.int', 'Número Inteiro', '42'), ('t.real', 'Número Real', '1,5'), ('t.bool', 'Boolean', 'True'), ('t.bool2', 'BOOLEAN', 'true'), ('t.outro', 'Texto', 'abc')")
        Assert.Equal("SICOOB", GetConfig("BANCOS.PIX"))
        Assert.Equal(42, GetConfig("t.int"))
        Assert.Equal(1.5, GetConfig("t.real"))
        Assert.Equal(True, GetConfig("t.bool"))
        Assert.Equal(False, GetConfig("t.bool2"))
        Assert.Equal("abc", GetConfig("t.outro"))
        ' A missing name gives "", or the default when one is passed as the second argument.
        Assert.Equal("", GetConfig("nao.existe"))
        Assert.Equal(7, GetConfig("nao.existe", 7))
    End Sub

    <Fact>
    Public Sub FaturaAbertaFicaPagaComConcorteERegistroL()
        Fatura(1001, dataVenc, 100D)
        Dim intServico As Integer = Servico()
        Dim objLista As New List(Of entidadeArquivoRetornoSicoobLiquidacoes) From {
            New entidadeArquivoRetornoSicoobLiquidacoes With {.seuNumero = "1001", .valorLiquido = 100, .dataLiquidacao = dataPag, .dataVencimentoTitulo = dataVenc}}

        ' This test goes through the list entry point rather than Liquidar, so the service row's
        ' totals can be checked afterwards.
        objRetorno.lSaveImportacaoArquivoRetornoSicoobBoletoHibrido(objLista, "LIQUI", intServico)

        Assert.Equal(1, Contar("nf", "numnf = 1001 AND flgst = 'P' AND datapag = @p0 AND banarrec = 1 AND banident = 'SICOOB'", dataPag))
        Assert.Equal(1, Contar("concorte", "numnf = 1001 AND sit = 'P' AND datapag = @p0", dataPag))
        ' The expected ref reads numnf - mesano - LIQUIDADO, here "1001 - 11/2026 - LIQUIDADO". An
        ' exact payment creates no convênio.
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 1001 AND tipo = 'L' AND valor = 100 AND ref = '1001 - 11/2026 - LIQUIDADO' AND id_servico = @p0 AND executado_sistema = 'OK'", intServico))
        Assert.Equal(1, Contar("servicos", "id = @p0 AND qtdtotal = 1 AND qtdexecutado = 1", intServico))
        Assert.Equal(0, Contar("convenios", "true"))
    End Sub

    <Fact>
    Public Sub PagamentoAMaiorDevolveEAMenorCobra()
        Fatura(1001, dataVenc, 100D)
        Fatura(1002, dataVenc, 100D)

        ' Paying 105.5 on a 100 invoice leaves 5.5 over, expected as a January 2027 convênio plus
        ' a devolução. Paying 95 leaves 5 short, expected as a convênio with another code and no
        ' devolução, and the invoice still becomes paid.
        Liquidar("1001", 105.5)
        Liquidar("1002", 95)

        Assert.Equal(1, Contar("convenios", "numnf = 1001 AND convenio = '9070000099' AND valor = 5.5 AND dt_ini = '2027-01-01' AND dt_fim = '2027-01-31' AND sit = 'NOVO'"))
        Assert.Equal(1, Contar("devolucao", "nf = 1001 AND valor = 5.5"))
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 1001 AND tipo = 'L' AND valor = 105.5 AND ref LIKE '%PAGAMENTO A MAIOR'"))
        Assert.Equal(1, Contar("convenios", "numnf = 1002 AND convenio = '9080000004' AND valor = 5"))
        Assert.Equal(0, Contar("devolucao", "nf = 1002"))
        Assert.Equal("P", Situacao(1002))
    End Sub

    <Fact>
    Public Sub FaturaJaPagaEmOutraDataDevolveUmaVezSo()
        Fatura(1003, dataVenc, 100D, "P", #12/1/2026#)

        ' When the invoice was already paid on the same date, nothing is returned. The later 12/15
        ' payment counts as a second payment and must yield exactly one devolução, even when
        ' imported twice.
        Liquidar("1003", 100, dataPagamento:=#12/1/2026#)
        Assert.Equal(0, Contar("convenios", "true"))

        Liquidar("1003", 100)
        Liquidar("1003", 100)

        Assert.Equal(1, Contar("convenios", "numnf = 1003 AND convenio = '9070000082' AND valor = 100"))
        Assert.Equal(1, Contar("devolucao", "nf = 1003 AND valor = 100"))
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 1003 AND tipo = 'D'"))
    End Sub

    <Fact>
    Public Sub FaturaCanceladaSemSubstitutaDevolveUmaVezSo()
        ' A cancelled invoice with no replacement gets one devolução of the full 100 however often
        ' it is imported, and it keeps flgst C.
        Fatura(1004, dataVenc, 100D, "C")

        Liquidar("1004", 100)
        Liquidar("1004", 100)

        Assert.Equal(1, Contar("convenios", "numnf = 1004 AND convenio = '9070000081' AND valor = 100"))
        Assert.Equal(1, Contar("devolucao", "nf = 1004"))
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 1004 AND tipo = 'D' AND ref LIKE '%FATURA CANCELADA'"))
        Assert.Equal("C", Situacao(1004))
    End Sub

    <Fact>
    Public Sub VencimentoDoBancoUmDiaAntesValeEDoisNao()
        Fatura(1005, dataVenc, 100D)
        Fatura(1006, dataVenc, 100D)

        ' A bank due date one day before the invoice's due date is accepted. At two days before,
        ' the invoice stays open.
        Liquidar("1005", 100, dataVenc.AddDays(-1))
        Liquidar("1006", 100, dataVenc.AddDays(-2))

        Assert.Equal("P", Situacao(1005))
        Assert.Equal("A", Situacao(1006))
    End Sub

    <Fact>
    Public Sub FaturaSemCodigoDeBarrasFicaComoEstava()
        ' Without a barcode, the liquidation leaves the invoice open and records nothing in
        ' arrecadacao_automatica.
        Fatura(1007, dataVenc, 100D, strCodBarra:=Nothing)

        Liquidar("1007", 100)

        Assert.Equal("A", Situacao(1007))
        Assert.Equal(0, Contar("arrecadacao_automatica", "true"))
    End Sub

End Class
