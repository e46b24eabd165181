' Pedidos e respostas das APIs dos bancos, e os arquivos JSON de retorno que o serviço importa.
' Os campos dos arquivos JSON mantêm os nomes que os bancos usam.

Public Class entidadeRetornoSicoob
    ''' <summary>
    ''' Sent as dataInicial, formatted yyyy-MM-dd, so its time part is dropped.
    ''' </summary>
    Public Property DATAINICIO As Date
    Public Property DATAFIM As Date
    ''' <summary>
    ''' Sent to the bank as tipoMovimento.
    ''' </summary>
    Public Property CODIGOSITUACAO As Integer
End Class

Public Class entidadeSolicitarMovimentacaoCarteiraCobrancaRegistradaBeneficiarioInformadoSicoob
    ''' <summary>
    ''' 0 when the response has no resultado.codigoSolicitacao.
    ''' </summary>
    Public Property CODIGOSOLICITACAO As Integer
End Class

Public Class entidadeConsultarSituacaoSolicitacaoMovimentacaoSicoob
    Public Property MENSAGEM As String
    ''' <summary>
    ''' An empty list, never Nothing, when MENSAGEM carries the bank's message.
    ''' </summary>
    Public Property IDARQUIVOS As List(Of Integer)
End Class

Public Class entidadeDownloadArquivoMovimentacaoSicoob
    ''' <summary>
    ''' The base64 text exactly as the bank sent it; nothing decodes it here.
    ''' </summary>
    Public Property ARQUIVO As String
    Public Property NOMEARQUIVO As String
End Class

Public Class entidadeBoletoHibrido
    Public Property NUMNF As Double
    Public Property NOSSONUMERO As String
End Class

Public Class entidadePix
    Public Property TXID As String
End Class

Public Class entidadeIncluirBoletosBancoDoBrasil
End Class

Public Class entidadeListarBoletoPorTituloDeCobrancaBancoDoBrasil
    ''' <summary>
    ''' "OK" on success; otherwise the exception message, which for an HTTP error holds the status
    ''' code, method, URL and bank text.
    ''' </summary>
    Public Property MENSAGEM As String
    ''' <summary>
    ''' Nothing when the bank's response has no dataRecebimentoTitulo.
    ''' </summary>
    Public Property DATARECEBIMENTOTITULO As String
End Class

Public Class entidadeArquivoRetornoSicoobEntrada
End Class

Public Class entidadeArquivoRetornoSicoobProrrogacoes
End Class

Public Class entidadeArquivoRetornoSicoobAVencer
End Class

Public Class entidadeArquivoRetornoSicoobVencido
End Class

Public Class entidadeArquivoRetornoSicoobBaixas
End Class

Public Class entidadeArquivoRetornoSicoobLiquidacoes
    ''' <summary>
    ''' These names keep the bank's casing, unlike the uppercase database entities.
    ''' </summary>
    Public Property seuNumero As String
    Public Property valorLiquido As Double
    Public Property dataLiquidacao As Date
    Public Property dataVencimentoTitulo As Date
End Class

Public Class entidadeConsultarPixPorDataSicoob
    ''' <summary>
    ''' Same name as the list that SalvarJson checks before writing a JSON_PIX_ file.
    ''' </summary>
    Public Property cobs As List(Of Cobranca)

    Public Class Cobranca
        Public Property status As String
        Public Property txid As String
        Public Property calendario As Calendario
        Public Property valor As Valor
        Public Property pix As List(Of Pix)
    End Class

    Public Class Calendario
        Public Property criacao As Date
        ''' <summary>
        ''' An integer, unlike the Date fields around it.
        ''' </summary>
        Public Property expiracao As Integer
    End Class

    Public Class Valor
        Public Property original As Double
    End Class

    Public Class Pix
        Public Property horario As Date
    End Class
End Class

Public Class entidadeArquivoRetornoBancoDoBrasil
    ''' <summary>
    ''' Same name as the list that SalvarJson checks before writing a JSON_BOLETO_ file.
    ''' </summary>
    Public Property boletos As List(Of Boleto)

    Public Class Boleto
        Public Property numeroBoletoBB As String
        Public Property codigoEstadoTituloCobranca As Integer
        Public Property valorPago As Double
        ''' <summary>
        ''' Kept as a String, while the Caixa entity types the same field as a Date.
        ''' </summary>
        Public Property dataVencimento As String
    End Class
End Class

Public Class entidadeArquivoRetornoCaixaEconomica
    Public Property boletos As List(Of Boleto)

    Public Class Boleto
        Public Property nossoNumero As String
        Public Property situacao As String
        Public Property valorPago As Double
        ''' <summary>
        ''' Typed as a Date here, unlike the Banco do Brasil entity, which keeps its dates as text.
        ''' </summary>
        Public Property dataPagamento As Date
        Public Property dataVencimento As Date
    End Class
End Class
