Imports dalmera.Util

''' <summary>Executa uma vez o serviço de retorno bancário; um agendador o executa de novo.</summary>
Module Program

    Sub Main()
        Dim objServico As New classWindowsServiceRetornoBanco
        objServico.RetornoBancos()
    End Sub

End Module
