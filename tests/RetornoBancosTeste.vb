Imports System.IO
Imports dalmera.Util
Imports Xunit

''' <summary>Cada banco de ponta a ponta por RetornoBancos, contra o stand-in dos bancos.</summary>
Public Class RetornoBancosTeste

    ''' <summary>
    ''' Today's date as yyyy-MM-dd, read once per instance. xUnit builds a new instance for each
    ''' fact, so each test gets its own value.
    ''' </summary>
    Private ReadOnly strHoje As String = Date.Today.ToString("yyyy-MM-dd")

    ''' <summary>
    ''' Runs before every fact, because xUnit creates one instance per test method, so each test
    ''' starts right after a NovoBanco call.
    ''' </summary>
    Public Sub New()
        NovoBanco()
    End Sub

    ''' <summary>
    ''' Builds one liquidation entry as JSON, with nossoNumero set to "NN" plus the invoice number
    ''' and seuNumero set to the bare number. intTipo defaults to 5 and strData to today. For
    ''' example, Liquidacao("2001", "2026-12-10") gives tipo 5, nossoNumero "NN2001" and
    ''' dataVencimentoTitulo "2026-12-10T00:00:00". The doubled braces give literal braces.
    ''' </summary>
    Private Function Liquidacao(strNumNF As String, strVenc As String, Optional intTipo As Integer = 5, Optional strData As String = Nothing) As String
        Return $"{{""tipo"":{intTipo},""data"":""{If(strData, strHoje)}"",""nossoNumero"":""NN{strNumNF}"",""seuNumero"":""{strNumNF}"",""valorLiquido"":100.0," &
               $"""dataLiquidacao"":""{strHoje}T00:00:00"",""dataVencimentoTitulo"":""{strVenc}T00:00:00""}}"
    End Function

    ''' <summary>
    ''' Writes BANCOS.PIX as a semicolon-separated list of bank names, then calls RetornoBancos once
    ''' on a new service object. The tests call this inside a Bancos scope, so the run happens while
    ''' the JSON given to Bancos is in place.
    ''' </summary>
    Private Sub Executar(strBancos As String)
        Config("BANCOS.PIX", strBancos)
        Call New classWindowsServiceRetornoBanco().RetornoBancos()
    End Sub

    <Fact>
    Public Sub SicoobBoletoHibridoLiquidaEArquiva()
        Fatura(2001, #12/10/2026#, 100D)
        Fatura(2002, #12/11/2026#, 100D)
        ' There are three entries: 2001 and 2002 with the default tipo 5, and 2003 with tipo 1.
        ' Fatura is never called for 2003, and the asserts expect two paid invoices and qtdtotal
        ' 2.
        Using Bancos($"{{""sicoob"":{{""clientId"":""dalmera-sicoob"",""boletos"":[{Liquidacao("2001", "2026-12-10")},{Liquidacao("2002", "2026-12-11")},{Liquidacao("2003", "2026-12-11", 1)}]}}}}")
            Executar("SICOOB")
        End Using

        ' Contar takes a table, a WHERE clause and values bound to @p0; here datapag must equal
        ' today.
        Assert.Equal(2, Contar("nf", "numnf IN (2001, 2002) AND flgst = 'P' AND datapag = @p0", Date.Today))
        Assert.Single(Directory.GetFiles(Pasta & "SICOOB/arquivo/", "LIQUIDACAO_*.json"))
        Assert.Empty(Directory.GetFiles(Pasta & "SICOOB/download/"))
        Assert.Equal(1, Contar("servicos", "nome = 'Serviço Retorno Bancos - SICOOB' AND executado AND NOT erro AND qtdtotal = 2 AND qtdexecutado = 2"))
    End Sub

    <Fact>
    Public Sub SicoobPixLiquidaAFaturaDoTxid()
        Config("TYPE.SCOPE.SICOOB", "pix")
        Fatura(3001, Date.Today.AddDays(1), 100D, strNossoNumero:="TX3001")
        Fatura(3002, Date.Today.AddDays(1), 100D, strNossoNumero:="TX3002")
        ' Composite format template where {0} is the txid and {1} the status. The pix horario is
        ' today at 00:05:30.
        Dim strCob As String = "{{""txid"":""{0}"",""status"":""{1}"",""calendario"":{{""criacao"":""" & strHoje & "T00:00:00"",""expiracao"":86400}},""valor"":{{""original"":""100.00""}}," &
                               """pix"":[{{""txid"":""{0}"",""horario"":""" & strHoje & "T00:05:30""}}]}}"
        Using Bancos($"{{""sicoob"":{{""clientId"":""dalmera-sicoob"",""pix"":[{String.Format(strCob, "TX3001", "CONCLUIDA")},{String.Format(strCob, "TX3002", "ATIVA")}]}}}}")
            Executar("SICOOB")
            ' Two runs on the same data; the assert below still expects exactly one servicos row
            ' with qtdtotal 1 and qtdexecutado 1.
            Executar("SICOOB")
        End Using

        ' Date.Today.AddMinutes(5.5) is today at 00:05:30, the pix horario of TX3001.
        Assert.Equal(1, Contar("nf", "numnf = 3001 AND flgst = 'P' AND datapag = @p0", Date.Today.AddMinutes(5.5)))
        ' TX3002 came back ATIVA, so invoice 3002 keeps situation "A".
        Assert.Equal("A", Situacao(3002))
        Assert.Equal(0, Contar("convenios", "true") + Contar("devolucao", "true"))
        Assert.Equal(1, Contar("servicos", "executado AND NOT erro AND qtdtotal = 1 AND qtdexecutado = 1"))
    End Sub

    <Fact>
    Public Sub SicoobEBancoDoBrasilNumaExecucaoLiquidamOBoletoPagoComADataDoBanco()
        Fatura(4001, #12/10/2026#, 100D, strNossoNumero:="00031285570000004001", strBanco:="BANCO DO BRASIL")
        Fatura(4002, #12/10/2026#, 100D, strNossoNumero:="00031285570000004002", strBanco:="BANCO DO BRASIL")
        ' Template fields are numeroBoletoBB, codigoEstadoTituloCobranca, valorPago and
        ' dataRecebimentoTitulo, with dates written as dd.MM.yyyy.
        Dim strBoleto As String = "{{""numeroBoletoBB"":""{0}"",""codigoEstadoTituloCobranca"":{1},""valorPago"":{2},""dataVencimento"":""10.12.2026"",""dataRecebimentoTitulo"":""{3}""}}"
        Using Bancos($"{{""sicoob"":{{""clientId"":""dalmera-sicoob"",""boletos"":[]}},""bb"":{{""basic"":""ZGFsbWVyYS1iYjpzZWdyZWRv"",""boletos"":[" &
                     $"{String.Format(strBoleto, "00031285570000004001", 6, 100, "14.12.2026")},{String.Format(strBoleto, "00031285570000004002", 1, 0, "")}]}}}}")
            Executar("SICOOB;BANCO DO BRASIL")
        End Using

        ' The expected datapag of 2026-12-14 is the dataRecebimentoTitulo of 14.12.2026 read as
        ' day.month.year.
        Assert.Equal(1, Contar("nf", "numnf = 4001 AND flgst = 'P' AND datapag = '2026-12-14' AND banarrec = 2 AND banident = 'BANCO DO BRASIL'"))
        Assert.Equal("A", Situacao(4002))
        ' Two JSON files are expected, one per boleto, although only 4001 is liquidated.
        Assert.Equal(2, Directory.GetFiles(Pasta & "BANCODOBRASIL/arquivo/", "JSON_BOLETO_*.json").Length)
        Assert.Equal(1, Contar("servicos", "nome LIKE '% - BANCO DO BRASIL' AND executado AND NOT erro AND qtdtotal = 1 AND qtdexecutado = 1"))
        Assert.Equal(1, Contar("servicos", "nome LIKE '% - SICOOB' AND executado AND NOT erro"))
    End Sub

    <Fact>
    Public Sub SemDesktopUmBancoQueFalhaFicaMarcadoEOProximoSegue()
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        ' Moves every configuracoes value from port 18085 to port 1. No Bancos scope is opened, so
        ' both banks' calls go to port 1.
        Sql("UPDATE configuracoes SET valor = replace(valor, '127.0.0.1:18085', '127.0.0.1:1')")

        Executar("SICOOB;BANCO DO BRASIL")

        ' Both servicos rows are marked with an error, so the first bank's failure did not keep
        ' the second from running.
        Assert.Equal(2, Contar("servicos", "executado AND erro"))
    End Sub

    <Fact>
    Public Sub FaturaCanceladaPagaLiquidaASubstitutaEBaixaOSeuBoleto()
        Fatura(5001, #12/10/2026#, 100D, "C")
        ' Invoice 5002 refers to 5001, which was created with situation "C", through lngCancelada.
        Fatura(5002, #12/20/2026#, 100D, lngCancelada:=5001L, strNossoNumero:="NN5002")
        Using Bancos($"{{""sicoob"":{{""clientId"":""dalmera-sicoob"",""boletos"":[{Liquidacao("5001", "2026-12-10")},{Liquidacao("5002", "2026-12-20", 1, "2026-11-01")}]}}}}")
            Executar("SICOOB")
        End Using

        Assert.Equal("P", Situacao(5002))
        Assert.Equal(1, Contar("concorte", "numnf = 5002 AND sit = 'P'"))
        ' The expected ref holds 5002 and 11/2026, the month of the data given to 5002's entry.
        Assert.Equal(1, Contar("arrecadacao_automatica", "numnf = 5001 AND tipo = 'D' AND ref = '5002 - 11/2026 - LIQUIDADO'"))
        ' The NN5002 entry was sent with tipo 1 and must read back as tipo 6 after the run.
        Assert.Equal(6, dalmera.Stubs.BancosStandIn.Dados.SelectToken("sicoob.boletos[?(@.nossoNumero == 'NN5002')].tipo").ToObject(Of Integer)())
    End Sub

    <Fact>
    Public Sub CaixaEconomicaLiquidaOBoletoPagoComASuaData()
        Fatura(6001, #12/10/2026#, 100D, strNossoNumero:="14000000000006001", strBanco:="CAIXA ECONOMICA")
        Fatura(6002, #12/10/2026#, 100D, strNossoNumero:="14000000000006002", strBanco:="CAIXA ECONOMICA")
        Dim strBoleto As String = "{{""nossoNumero"":""{0}"",""situacao"":""{1}"",""valorPago"":100.0,""dataPagamento"":""2026-12-13"",""dataVencimento"":""2026-12-10""}}"
        ' Only 6001 is PAGO; 6002 is EM ABERTO and must stay in situation "A".
        Using Bancos($"{{""caixa"":{{""clientId"":""dalmera-caixa"",""clientSecret"":""segredo-caixa"",""boletos"":[{String.Format(strBoleto, "14000000000006001", "PAGO")},{String.Format(strBoleto, "14000000000006002", "EM ABERTO")}]}}}}")
            Executar("CAIXA ECONOMICA")
        End Using

        ' datapag must be the dataPagamento of 2026-12-13, and banarrec must be 3.
        Assert.Equal(1, Contar("nf", "numnf = 6001 AND flgst = 'P' AND datapag = '2026-12-13' AND banarrec = 3 AND banident = 'CAIXA ECONOMICA'"))
        Assert.Equal("A", Situacao(6002))
        Assert.Single(Directory.GetFiles(Pasta & "CAIXAECONOMICA/arquivo/", "JSON_BOLETO_*.json"))
        Assert.Equal(1, Contar("servicos", "nome = 'Serviço Retorno Bancos - CAIXA ECONOMICA' AND executado AND NOT erro AND qtdtotal = 1 AND qtdexecutado = 1"))
    End Sub

End Class
