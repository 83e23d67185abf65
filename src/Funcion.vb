Namespace Global.Funcion
    ''' <summary>
    ''' Declares no members, fields or methods.
    ''' </summary>
    Public Class Funcion
    End Class
End Namespace
