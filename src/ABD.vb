Namespace Global.BD
    Public Class ABD
        ' Set by the calling program before the first call.
        Public Shared CadenaConexion As String

        Public Sub Abrir(ByVal sqlc As SqlConnection)
            sqlc.ConnectionString = CadenaConexion
            sqlc.Open()
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
