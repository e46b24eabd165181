Imports dalmera.ENTIDADE

Namespace Repositorio

    ''' <summary>
    ''' Each method opens its own connection and runs a single statement, so two calls here never
    ''' share a transaction.
    ''' </summary>
    Public Class repositorioServicos

        ''' <summary>
        ''' Inserir writes IDSERVICO, DATA, EXECUTADO, QTDTOTAL, QTDEXECUTADO and NOME, skipping ID,
        ''' so the new id must be read back through Select_1.
        ''' </summary>
        Public Sub Insert(objServicos As entidadeServicos)
            Inserir("servicos", objServicos)
        End Sub

        ''' <summary>O ID das execuções iguais, nos seis campos gravados, à entidade dada.</summary>
        Public Function Select_1(objServicos As entidadeServicos) As DataTable
            ' DATA is compared to the exact value, time included, so it finds the row only when
            ' the entity holds what Insert wrote; the table has one column, id, with no rows when
            ' nothing matches.
            Return Consultar("SELECT id FROM servicos WHERE idservico = @p0 AND data = @p1 AND executado = @p2 AND qtdtotal = @p3 AND qtdexecutado = @p4 AND nome = @p5",
                             objServicos.IDSERVICO, objServicos.DATA, objServicos.EXECUTADO, objServicos.QTDTOTAL, objServicos.QTDEXECUTADO, objServicos.NOME)
        End Function

        ''' <summary>Grava só DATA e EXECUTADO: as quantidades e o erro gravados antes ficam.</summary>
        Public Sub Update(objServicos As entidadeServicos)
            Executar("UPDATE servicos SET data = @p0, executado = @p1 WHERE id = @p2", objServicos.DATA, objServicos.EXECUTADO, objServicos.ID)
        End Sub

        ''' <summary>
        ''' Each Update_N touches one column, so QTDTOTAL and QTDEXECUTADO can be written at
        ''' different moments without overwriting each other.
        ''' </summary>
        Public Sub Update_1(objServicos As entidadeServicos)
            Executar("UPDATE servicos SET qtdtotal = @p0 WHERE id = @p1", objServicos.QTDTOTAL, objServicos.ID)
        End Sub

        Public Sub Update_2(objServicos As entidadeServicos)
            Executar("UPDATE servicos SET qtdexecutado = @p0 WHERE id = @p1", objServicos.QTDEXECUTADO, objServicos.ID)
        End Sub

        Public Sub Update_Erro(objServicos As entidadeServicos)
            ' Only ID is read from the entity; the erro column is set here alone, because
            ' entidadeServicos has no property that Inserir could write to it.
            Executar("UPDATE servicos SET erro = true WHERE id = @p0", objServicos.ID)
        End Sub

    End Class

    Public Class repositorioLogServicos

        Public Sub Insert(objLogServicos As entidadeLogServicos)
            ' entidadeLogServicos has no ID property, so all four of its properties become
            ' columns.
            Inserir("logservicos", objLogServicos)
        End Sub

    End Class

    Public Class repositorioConfiguracoes

        Public Function [Select](objConfiguracoes As entidadeConfiguracoes) As IList(Of entidadeConfiguracoes)
            ' Only NOME is read from the argument; the lowercase columns reach the uppercase
            ' properties because DataTable column lookup ignores case. With no match the list is
            ' empty.
            Return Preencher(Of entidadeConfiguracoes)(Consultar("SELECT nome, tipo, valor FROM configuracoes WHERE nome = @p0", objConfiguracoes.NOME))
        End Function

    End Class

    Public Class repositorioBanco

        Public Function Select_1(objBanco As entidadeBanco) As List(Of entidadeBanco)
            ' Filters only by NRBCO; the BAN_ID of the argument is ignored.
            Return Preencher(Of entidadeBanco)(Consultar("SELECT nrbco, ban_id FROM banco WHERE nrbco = @p0", objBanco.NRBCO))
        End Function

    End Class

    Public Class repositorioNf

        Public Function Select_22(objNf As entidadeNf) As List(Of entidadeNf)
            ' SELECT * fills only the columns that have a same-named property; a NULL column
            ' leaves the default, for example DATAPAG as Date.MinValue.
            Return Preencher(Of entidadeNf)(Consultar("SELECT * FROM nf WHERE numnf = @p0", objNf.NUMNF))
        End Function

        ''' <summary>As faturas que substituem a fatura cancelada dada em CANCELADA_NUMNF.</summary>
        Public Function Select_Nf_Cancelada(objNf As entidadeNf) As List(Of entidadeNf)
            Return Preencher(Of entidadeNf)(Consultar("SELECT * FROM nf WHERE cancelada_numnf = @p0", objNf.CANCELADA_NUMNF))
        End Function

        Public Sub Update_3(objNf As entidadeNf)
            ' The row is keyed by NUMNF, MESANO and GRUPO; only the four payment columns change.
            ' DATAPAG is a Date, so it is never sent as NULL.
            Executar("UPDATE nf SET datapag = @p0, flgst = @p1, banarrec = @p2, banident = @p3 WHERE numnf = @p4 AND mesano = @p5 AND grupo = @p6",
                     objNf.DATAPAG, objNf.FLGST, objNf.BANARREC, objNf.BANIDENT, objNf.NUMNF, objNf.MESANO, objNf.GRUPO)
        End Sub

    End Class

    Public Class repositorioNfPix

        ''' <summary>Por NOSSONUMERO, ou por NUMNF, MESANO e GRUPO: os campos preenchidos filtram.</summary>
        Public Function [Select](objNfPix As entidadeNfPix) As List(Of entidadeNfPix)
            ' SelecionarPorCampos skips Nothing strings and a NUMNF of 0, so an entity with only
            ' NOSSONUMERO = "123" gives WHERE NOSSONUMERO = @p0. An empty string still filters,
            ' and a NUMNF of 0 can't be searched.
            Return SelecionarPorCampos("nfpix", objNfPix)
        End Function

    End Class

    Public Class repositorioConcorte

        Private Const strChave As String = "cons_id = @p0 AND unid_id = @p1 AND zona = @p2 AND livro = @p3 AND conta = @p4 AND numnf = @p5"

        Public Function Select_1(objConcorte As entidadeConcorte) As List(Of entidadeConcorte)
            Return Preencher(Of entidadeConcorte)(Consultar("SELECT * FROM concorte WHERE " & strChave,
                objConcorte.CONS_ID, objConcorte.UNID_ID, objConcorte.ZONA, objConcorte.LIVRO, objConcorte.CONTA, objConcorte.NUMNF))
        End Function

        Public Sub Update_3(objConcorte As entidadeConcorte)
            ' DATAPAG and SIT go last, as @p6 and @p7, after the six key values; reordering the
            ' arguments would write key values into the updated columns.
            Executar("UPDATE concorte SET datapag = @p6, sit = @p7 WHERE " & strChave,
                objConcorte.CONS_ID, objConcorte.UNID_ID, objConcorte.ZONA, objConcorte.LIVRO, objConcorte.CONTA, objConcorte.NUMNF, objConcorte.DATAPAG, objConcorte.SIT)
        End Sub

    End Class

    Public Class repositorioConvenios

        Public Sub Insert_3(objConvenios As entidadeConvenios)
            ' All 16 properties are written; the entity has no ID to skip.
            Inserir("convenios", objConvenios)
        End Sub

        ''' <summary>Uma linha: quantos lançamentos iguais já existem (mesma conta, fatura, convênio, data e banco).</summary>
        Public Function SelectCount_3(objConvenios As entidadeConvenios) As DataTable
            ' The result has one row and one column holding the count; 0 means no entry with these
            ' eight values exists yet.
            Return Consultar("SELECT count(*) FROM convenios WHERE zona = @p0 AND livro = @p1 AND conta = @p2 AND numnf = @p3 AND convenio = @p4 AND dt_cadastro = @p5 AND banarrec = @p6 AND banident = @p7",
                objConvenios.ZONA, objConvenios.LIVRO, objConvenios.CONTA, objConvenios.NUMNF, objConvenios.CONVENIO, objConvenios.DT_CADASTRO, objConvenios.BANARREC, objConvenios.BANIDENT)
        End Function

    End Class

    Public Class repositorioDevolucao

        Public Sub Insert(objDevolucao As entidadeDevolucao)
            ' The NF property maps to a column named nf.
            Inserir("devolucao", objDevolucao)
        End Sub

    End Class

    Public Class repositorioArrecadacaoAutomatica

        Public Function [Select](objArrecadacaoAutomatica As entidadeArrecadacaoAutomatica) As List(Of entidadeArrecadacaoAutomatica)
            ' Filters by every property that is set: a VALOR or ID_SERVICO of 0, a default DATA,
            ' or a Nothing string adds no condition.
            Return SelecionarPorCampos("arrecadacao_automatica", objArrecadacaoAutomatica)
        End Function

        Public Sub Insert(objArrecadacaoAutomatica As entidadeArrecadacaoAutomatica)
            Inserir("arrecadacao_automatica", objArrecadacaoAutomatica)
        End Sub

        ''' <summary>Regrava valor, banco, UF, situação, serviço e referência da baixa da mesma fatura, data, tipo e banco.</summary>
        Public Sub Update(objArrecadacaoAutomatica As entidadeArrecadacaoAutomatica)
            ' @p0 to @p5 are the updated values and @p6 to @p13 the key, so the argument list must
            ' follow that split.
            Executar("UPDATE arrecadacao_automatica SET valor = @p0, banident = @p1, uf = @p2, executado_sistema = @p3, id_servico = @p4, ref = @p5 " &
                     "WHERE numnf = @p6 AND mesano = @p7 AND zona = @p8 AND livro = @p9 AND conta = @p10 AND data = @p11 AND tipo = @p12 AND banarrec = @p13",
                     objArrecadacaoAutomatica.VALOR, objArrecadacaoAutomatica.BANIDENT, objArrecadacaoAutomatica.UF, objArrecadacaoAutomatica.EXECUTADO_SISTEMA, objArrecadacaoAutomatica.ID_SERVICO, objArrecadacaoAutomatica.REF, objArrecadacaoAutomatica.NUMNF, objArrecadacaoAutomatica.MESANO, objArrecadacaoAutomatica.ZONA, objArrecadacaoAutomatica.LIVRO, objArrecadacaoAutomatica.CONTA, objArrecadacaoAutomatica.DATA, objArrecadacaoAutomatica.TIPO, objArrecadacaoAutomatica.BANARREC)
        End Sub

    End Class

End Namespace
