Namespace Global.Funcion
    ''' <summary>
    ''' Declares no members; instances hold no state or behavior.
    ''' </summary>
    Public Class Funcion
    End Class
End Namespace
