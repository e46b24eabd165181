Imports System.Configuration
Imports System.IO
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Banco de teste feito de db/dalmera.sql e db/configuracoes.sql, pastas e faturas.</summary>
Module Apoio

    ''' <summary>
    ''' This is the temporary root set by NovoBanco, always ending in "/". Bank folders and
    ''' bancos.json are concatenated onto it, so NovoBanco must run before Fatura-based imports or
    ''' Bancos.
    ''' </summary>
    Public Pasta As String
    ''' <summary>
    ''' Bancos adds one before each use, so the first listener gets 18101 and every later call in
    ''' the run gets a port that no earlier listener holds.
    ''' </summary>
    Private intPorta As Integer = 18100

    Function Sql(strSql As String, ParamArray valores() As Object) As Object
        Using objConexao As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("dalmera").ConnectionString)
            objConexao.Open()
            Using objComando As New NpgsqlCommand(strSql, objConexao)
                For i As Integer = 0 To valores.Length - 1
                    objComando.Parameters.AddWithValue("p" & i, If(valores(i), DBNull.Value))
                Next
                Return objComando.ExecuteScalar()
            End Using
        End Using
    End Function

    Function Contar(strTabela As String, strFiltro As String, ParamArray valores() As Object) As Integer
        ' Table and filter are pasted into the SQL text, and only the values become parameters.
        ' For example, Contar("nf", "numnf = @p0", 1001) runs SELECT count(*) FROM nf WHERE numnf
        ' = @p0 with 1001 bound.
        Return Convert.ToInt32(Sql($"SELECT count(*) FROM {strTabela} WHERE {strFiltro}", valores))
    End Function

    ''' <summary>Banco novo, pastas novas de download e arquivo de cada banco, sem pausa e com um certificado PFX.</summary>
    Sub NovoBanco()
        Dim strDb As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "db")
        ' The whole public schema is dropped and rebuilt in one command from the two scripts, so
        ' every test constructor starts from the same rows and settings.
        Sql("DROP SCHEMA public CASCADE; CREATE SCHEMA public;" & File.ReadAllText(Path.Combine(strDb, "dalmera.sql")) & File.ReadAllText(Path.Combine(strDb, "configuracoes.sql")))
        ' A new GUID folder per call keeps files left by an earlier test out of the download
        ' folders the settings point to.
        Pasta = Path.Combine(Path.GetTempPath(), "dalmera_" & Guid.NewGuid().ToString("N")) & "/"
        For Each strBanco In {"SICOOB", "BANCODOBRASIL", "CAIXAECONOMICA"}
            Directory.CreateDirectory(Pasta & strBanco & "/download")
            Directory.CreateDirectory(Pasta & strBanco & "/arquivo")
            Config("CAMINHO.DOWNLOADARQUIVOMOVIMENTACAO." & strBanco, Pasta & strBanco & "/download/")
            Config("CAMINHO.MOVEDOWNLOADARQUIVOMOVIMENTACAO." & strBanco, Pasta & strBanco & "/arquivo/")
        Next
        Config("arrecadacao.automatico.sicoob.sleep", "0")
        Dim strPfx As String = Path.Combine(Path.GetTempPath(), "dalmera_teste.pfx")
        ' The PFX is made once and reused by later runs from the temp folder. Making it needs an
        ' openssl executable on the PATH, and the file is protected with the password dalmera.
        If Not File.Exists(strPfx) Then
            Openssl($"req -x509 -newkey rsa:2048 -nodes -subj /CN=dalmera -days 30 -keyout {strPfx}.key -out {strPfx}.crt")
            Openssl($"pkcs12 -export -legacy -in {strPfx}.crt -inkey {strPfx}.key -passout pass:dalmera -out {strPfx}")
        End If
        Config("PATH.CERTIFICADO.SICOOB", strPfx)
    End Sub

    Private Sub Openssl(strArgumentos As String)
        Using objProcesso As Process = Process.Start(New ProcessStartInfo("openssl", strArgumentos) With {.UseShellExecute = False, .RedirectStandardError = True})
            ' Reading standard error to the end before WaitForExit keeps openssl from blocking on
            ' a full pipe.
            objProcesso.StandardError.ReadToEnd()
            objProcesso.WaitForExit()
        End Using
    End Sub

    Sub Config(strNome As String, strValor As String)
        ' This is an upsert on nome: an existing setting keeps its row and only gets the new
        ' valor.
        Sql("INSERT INTO configuracoes (nome, tipo, valor) VALUES (@p0, 'String', @p1) ON CONFLICT (nome) DO UPDATE SET valor = @p1", strNome, strValor)
    End Sub

    ''' <summary>Uma fatura (NF) e o seu CONCORTE; com nosso número, também a sua linha em NFPIX.</summary>
    Sub Fatura(lngNumNF As Long, dataVenc As Date, decValor As Decimal, Optional strFlgst As String = "A", Optional dataPag As Object = Nothing,
               Optional lngCancelada As Object = Nothing, Optional strCodBarra As String = "IMG", Optional strNossoNumero As String = Nothing, Optional strBanco As String = "SICOOB")
        ' Only numnf, the due and payment dates, flgst, valor, código de barras and the
        ' cancellation value vary, and the period is always 11/2026. numnf also fills the other
        ' @p0 column, and its text form fills @p1.
        Sql("INSERT INTO nf VALUES (@p0, '11/2026', '1', '01', '001', @p1, @p0, 1, 'N', 'SP', @p2, @p3, @p4, @p5, NULL, NULL, @p6, @p7)",
            lngNumNF, lngNumNF.ToString(), dataVenc, dataPag, strFlgst, decValor, strCodBarra, lngCancelada)
        Sql("INSERT INTO concorte VALUES (@p0, 1, '01', '001', @p1, @p0, NULL, 'A')", lngNumNF, lngNumNF.ToString())
        ' Without a nosso número, no NFPIX row is written.
        If strNossoNumero IsNot Nothing Then Sql("INSERT INTO nfpix VALUES (@p0, '11/2026', '1', @p1, @p2)", lngNumNF, strNossoNumero, strBanco)
    End Sub

    Function Situacao(lngNumNF As Long) As String
        Return Sql("SELECT flgst FROM nf WHERE numnf = @p0", lngNumNF)
    End Function

    Function Servico() As Integer
        ' A service row is started with zero totals, and its generated id is returned; tests later
        ' check qtdtotal and qtdexecutado against that id.
        Return Sql("INSERT INTO servicos (idservico, data, executado, qtdtotal, qtdexecutado, nome) VALUES (1, now(), false, 0, 0, 'teste') RETURNING id")
    End Function

    ''' <summary>Inicia o stand-in dos bancos numa porta nova com os dados dados e aponta as URLs para ela.</summary>
    Function Bancos(strDados As String) As Net.HttpListener
        intPorta += 1
        File.WriteAllText(Pasta & "bancos.json", strDados)
        Sql("UPDATE configuracoes SET valor = replace(valor, '127.0.0.1:18085', '127.0.0.1:' || @p0)", intPorta.ToString())
        Return dalmera.Stubs.BancosStandIn.Iniciar(intPorta, Pasta & "bancos.json")
    End Function

End Module
