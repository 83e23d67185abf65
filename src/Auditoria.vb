Namespace Global.SentAuditoria
    Public Class Auditoria
        ' On the caller's cmd: its connection and transaction.
        Public Sub InsertarTabla(ByVal producto As String, ByVal codigo As String, ByVal descripcion As String, ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
            ' FECGRA is stamped by the database clock through GETDATE(), not passed in by the
            ' caller.
            cmd.CommandText = "INSERT INTO AUDITORIA(PRODUCTO, CODIGO, DESCRIPCION, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                              "VALUES(@PRODUCTO, @CODIGO, @DESCRIPCION, @INSERTAR, @MODIFICAR, @ELIMINAR, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            ' The command is reused from the caller, so its earlier parameters are dropped first;
            ' leftover names would clash with these.
            cmd.Parameters.Clear()
            ' Nothing becomes an empty string for the three text values, so a null code is audited
            ' as "".
            cmd.Parameters.AddWithValue("@PRODUCTO", If(producto, ""))
            cmd.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@INSERTAR", insertar)
            cmd.Parameters.AddWithValue("@MODIFICAR", modificar)
            cmd.Parameters.AddWithValue("@ELIMINAR", eliminar)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            ' A failure here is not caught, so it reaches the caller inside the caller's own
            ' transaction.
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
