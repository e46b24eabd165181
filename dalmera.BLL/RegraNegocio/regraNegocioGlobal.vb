Namespace RegraNegocio

    ''' <summary>
    ''' Declares no members, so an instance holds no state and offers no behavior.
    ''' </summary>
    Public Class regraNegocioGlobal
    End Class

End Namespace
