' Linhas das tabelas do banco de dados (db/dalmera.sql), com os campos que o serviço usa.

Public Class entidadeServicos
    ''' <summary>
    ''' Inserir never writes ID, and the Update methods use it as the row key.
    ''' </summary>
    Public Property ID As Integer
    Public Property IDSERVICO As Integer
    ''' <summary>
    ''' Select_1 compares it to the stored value exactly, time included.
    ''' </summary>
    Public Property DATA As Date
    Public Property EXECUTADO As Boolean
    Public Property QTDTOTAL As Integer
    Public Property QTDEXECUTADO As Integer
    Public Property NOME As String
End Class

''' <summary>
''' With no ID property, every property here is inserted.
''' </summary>
Public Class entidadeLogServicos
    Public Property IDSERVICO As Integer
    Public Property NOME As String
    Public Property DATA As Date
    Public Property ERRO As String
End Class

Public Class entidadeConfiguracoes
    ''' <summary>
    ''' The only field used as a filter; TIPO and VALOR are only read back.
    ''' </summary>
    Public Property NOME As String
    Public Property TIPO As String
    Public Property VALOR As String
End Class

Public Class entidadeBanco
    Public Property NRBCO As String
    Public Property BAN_ID As Integer
End Class

Public Class entidadeNf
    ''' <summary>
    ''' A Double, so NUMNF parameters go to the database as floating-point numbers.
    ''' </summary>
    Public Property NUMNF As Double
    Public Property MESANO As String
    Public Property GRUPO As String
    Public Property ZONA As String
    Public Property LIVRO As String
    Public Property CONTA As String
    Public Property CONS_ID As Integer
    Public Property UNID_ID As Integer
    Public Property TA As String
    Public Property UF As String
    Public Property DATAVENC As Date
    ''' <summary>
    ''' Not nullable: a NULL column reads as Date.MinValue, and Update_3 writes whatever this holds.
    ''' </summary>
    Public Property DATAPAG As Date
    Public Property FLGST As String
    Public Property VALORLIQ As Double
    Public Property BANARREC As Integer
    Public Property BANIDENT As String
    Public Property CODBARRA_IMAGEM As String
    ''' <summary>
    ''' 0 when the column is NULL, since Preencher leaves the default.
    ''' </summary>
    Public Property CANCELADA_NUMNF As Double
End Class

''' <summary>
''' SelecionarPorCampos treats a NUMNF of 0 and Nothing strings as unset.
''' </summary>
Public Class entidadeNfPix
    Public Property NUMNF As Double
    Public Property MESANO As String
    Public Property GRUPO As String
    Public Property NOSSONUMERO As String
    Public Property BANIDENT As String
End Class

Public Class entidadeConcorte
    Public Property CONS_ID As Integer
    Public Property UNID_ID As Integer
    Public Property ZONA As String
    Public Property LIVRO As String
    Public Property CONTA As String
    ''' <summary>
    ''' Part of the six-column key that repositorioConcorte uses in both its query and its update.
    ''' </summary>
    Public Property NUMNF As Double
    Public Property DATAPAG As Date
    Public Property SIT As String
End Class

Public Class entidadeConvenios
    Public Property ZONA As String
    Public Property LIVRO As String
    Public Property CONTA As String
    Public Property CONS_ID As Integer
    Public Property UNID_ID As Integer
    Public Property NUMNF As Double
    Public Property CONVENIO As String
    Public Property VALOR As Double
    Public Property REF As String
    Public Property DT_INI As Date
    Public Property DT_FIM As Date
    Public Property SIT As String
    Public Property DT_CADASTRO As Date
    ''' <summary>
    ''' Compared alongside BANIDENT by SelectCount_3, so the same payment from another bank counts
    ''' as a different entry.
    ''' </summary>
    Public Property BANARREC As Integer
    Public Property BANIDENT As String
    Public Property USUARIO_CADASTRO As String
End Class

Public Class entidadeDevolucao
    ''' <summary>
    ''' Named NF, not NUMNF, so the insert writes a column named nf.
    ''' </summary>
    Public Property NF As Double
    Public Property MESANO As String
    Public Property DATAEMIS As Date
    Public Property VALOR As Double
    Public Property BANARREC As Integer
    Public Property ZONA As String
    Public Property LIVRO As String
    Public Property CONTA As String
    Public Property TA As String
End Class

Public Class entidadeArrecadacaoAutomatica
    Public Property NUMNF As Double
    Public Property MESANO As String
    Public Property ZONA As String
    Public Property LIVRO As String
    Public Property CONTA As String
    ''' <summary>
    ''' Decimal, unlike the Double values of the other tables; 0 is skipped as a filter.
    ''' </summary>
    Public Property VALOR As Decimal
    Public Property DATA As Date
    Public Property TIPO As String
    Public Property BANARREC As Integer
    Public Property BANIDENT As String
    Public Property UF As String
    Public Property EXECUTADO_SISTEMA As String
    ''' <summary>
    ''' Long, so the unset test compares it to a Long 0.
    ''' </summary>
    Public Property ID_SERVICO As Long
    Public Property REF As String
End Class
