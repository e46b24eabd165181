Imports System.Configuration
Imports Npgsql

Namespace Repositorio

    ''' <summary>
    ''' Acesso ao PostgreSQL pela conexão "dalmera" do App.config do programa que usa a
    ''' biblioteca. Os valores vão sempre como parâmetros @p0, @p1, ... na ordem dada.
    ''' </summary>
    Friend Module moduloConexao

        Function Consultar(sql As String, ParamArray valores() As Object) As DataTable
            Dim tabela As New DataTable
            Using conexao As NpgsqlConnection = Conectar(), comando As NpgsqlCommand = CriarComando(conexao, sql, valores), leitor = comando.ExecuteReader()
                tabela.Load(leitor)
            End Using
            Return tabela
        End Function

        Sub Executar(sql As String, ParamArray valores() As Object)
            Using conexao As NpgsqlConnection = Conectar(), comando As NpgsqlCommand = CriarComando(conexao, sql, valores)
                comando.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Grava todos os campos da entidade, menos ID, que o banco numera.</summary>
        Sub Inserir(tabela As String, entidade As Object)
            Dim campos = entidade.GetType().GetProperties().Where(Function(p) p.Name <> "ID").ToList()
            Executar($"INSERT INTO {tabela} ({String.Join(", ", campos.Select(Function(p) p.Name))}) VALUES ({String.Join(", ", campos.Select(Function(p, i) "@p" & i))})",
                     campos.Select(Function(p) p.GetValue(entidade)).ToArray())
        End Sub

        ''' <summary>Linhas iguais à entidade em cada campo preenchido (texto não nulo, número e data fora do padrão).</summary>
        Function SelecionarPorCampos(Of T As New)(tabela As String, entidade As T) As List(Of T)
            Dim condicoes As New List(Of String)
            Dim valores As New List(Of Object)
            For Each propriedade In GetType(T).GetProperties()
                Dim valor As Object = propriedade.GetValue(entidade)
                If valor Is Nothing OrElse (propriedade.PropertyType.IsValueType AndAlso valor.Equals(Activator.CreateInstance(propriedade.PropertyType))) Then Continue For
                condicoes.Add($"{propriedade.Name} = @p{valores.Count}")
                valores.Add(valor)
            Next
            Return Preencher(Of T)(Consultar($"SELECT * FROM {tabela} WHERE {String.Join(" AND ", condicoes)}", valores.ToArray()))
        End Function

        ''' <summary>Lê cada linha nas propriedades de mesmo nome da entidade; NULL deixa o valor padrão.</summary>
        Function Preencher(Of T As New)(tabela As DataTable) As List(Of T)
            Dim lista As New List(Of T)
            For Each linha As DataRow In tabela.Rows
                Dim item As New T
                For Each propriedade In GetType(T).GetProperties()
                    If tabela.Columns.Contains(propriedade.Name) AndAlso Not IsDBNull(linha(propriedade.Name)) Then
                        propriedade.SetValue(item, Convert.ChangeType(linha(propriedade.Name), propriedade.PropertyType))
                    End If
                Next
                lista.Add(item)
            Next
            Return lista
        End Function

        Private Function Conectar() As NpgsqlConnection
            Dim conexao As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("dalmera").ConnectionString)
            conexao.Open()
            Return conexao
        End Function

        Private Function CriarComando(conexao As NpgsqlConnection, sql As String, valores() As Object) As NpgsqlCommand
            Dim objComando As New NpgsqlCommand(sql, conexao)
            For i As Integer = 0 To valores.Length - 1
                objComando.Parameters.AddWithValue("p" & i, If(valores(i), DBNull.Value))
            Next
            Return objComando
        End Function

    End Module

End Namespace
