' Manages rows of the FAMILIA table. Insertar, Modificar and Eliminar each run their statement and
' an audit record in one transaction on the shared command, and commit only when both succeed.
' DsRecorrerCodigo and DsRecorrerDescripcion read into tables that are fields of the class. All
' methods share one connection, one command and one transaction field, handed to ser.Abrir at the
' start and ser.Cerrar in Finally, so calls on one instance must not overlap. The three write
' methods pass the flags 1,0,0, 0,1,0 and 0,0,1 to InsertarTabla.
Imports Funcion.Funcion
Imports SentAuditoria.Auditoria
Imports BD.ABD
Imports System.Data.SqlClient
Public Class Familia
    Private objFuncion As New Funcion.Funcion
    Private objAuditoria As New SentAuditoria.Auditoria
    Private ser As New BD.ABD
    Private sqlc As SqlConnection
    Private cmd As SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal compra As Byte, ByVal venta As Byte, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal porcentajeComision As String) As Boolean
        ser.Abrir(sqlc)
        ' Binding cmd to the transaction here means the later audit call, which receives cmd, runs
        ' inside the same transaction and is rolled back with it.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarFamilia") : cmd.Connection = sqlc : cmd.Transaction = myTrans

        Try
            ' UPDLOCK with HOLDLOCK keeps the locks taken by this read until the transaction ends,
            ' so a second Insertar running this statement waits instead of reading the same
            ' maximum.
            cmd.CommandText = "SELECT MAX(CODFAMILIA) FROM FAMILIA WITH (UPDLOCK, HOLDLOCK)" : cmd.ExecuteNonQuery()
            sql = ""
            ' The new CODFAMILIA is the current maximum plus one, for example 41 becomes 42, and
            ' ISNULL makes the first row of an empty table get 1. The caller's codigo is stored as
            ' NUMFAMILIA, not as the key.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODFAMILIA), 0) + 1 FROM FAMILIA) " & _
                  "INSERT INTO FAMILIA(CODFAMILIA, NUMFAMILIA, DESFAMILIA, CODUSUARIO, CODEMPRESA, FECGRA, PORCENTAJECOMISION, COMPRA, VENTA) " & _
                  "VALUES(@CODIGO, @NUMFAMILIA, @DESFAMILIA, " & codUsuario & ", " & codEmpresa & ", GETDATE(), @PORCENTAJECOMISION, " & compra & ", " & venta & ")"
            cmd.CommandText = sql
            ' The command is shared, so leftover parameters are cleared first. A Nothing text
            ' argument is sent as an empty string.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMFAMILIA", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESFAMILIA", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@PORCENTAJECOMISION", If(porcentajeComision, ""))

            cmd.ExecuteNonQuery()
            ' Clearing again hands InsertarTabla the command without this insert's parameters.
            cmd.Parameters.Clear()
            objAuditoria.InsertarTabla(producto1, codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the rollback itself throws, that error is swallowed, and the method returns
                ' False on every failure path.
                myTrans.Rollback("InsertarFamilia")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal compra As Byte, ByVal venta As Byte, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal porcentajeComision As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarFamilia") : cmd.Connection = sqlc : cmd.Transaction = myTrans

        Try
            sql = ""
            ' codigo is the CODFAMILIA key used in the WHERE clause, while numcodigo is only
            ' passed on to the audit record.
            sql = "UPDATE FAMILIA " & _
                  "SET DESFAMILIA = @DESFAMILIA, CODUSUARIO = " & codUsuario & ", FECGRA = GETDATE(), PORCENTAJECOMISION = @PORCENTAJECOMISION, COMPRA = " & compra & ", VENTA = " & venta & " " & _
                  "WHERE CODFAMILIA = " & codigo & ""
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESFAMILIA", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@PORCENTAJECOMISION", If(porcentajeComision, ""))

            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            objAuditoria.InsertarTabla(producto1, numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarFamilia")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            ' Unlike the other write methods, Modificar shows the full exception text in a message
            ' box before returning False.
            MsgBox(ex.ToString)
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal producto1 As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarFamilia") : cmd.Connection = sqlc : cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "DELETE FROM FAMILIA " & _
                  "WHERE CODFAMILIA = " & codigo & " "
            cmd.CommandText = sql

            cmd.ExecuteNonQuery()
            ' The audit row is written only after the delete succeeds, and both are undone
            ' together if either throws.
            objAuditoria.InsertarTabla(producto1, numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarFamilia")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' The table is a field returned by reference, so each call empties and refills the same
        ' instance the caller may still hold.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The argument is matched against CODEMPRESA, so this returns every family key for one
        ' company.
        sql = "SELECT CODFAMILIA FROM FAMILIA WHERE CODEMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            ' The adapter is built over the shared command, so it fills through the connection
            ' just passed to ser.Abrir. Any error is rethrown after Finally has called ser.Cerrar.
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        ' This has the same caveat as dtCodigo: the returned instance is emptied on the next call.
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' RTRIM strips trailing padding from the code and description. ISNULL turns a missing
        ' commission, COMPRA or VENTA into 0, so callers read 0 instead of DBNull.
        sql = "SELECT RTRIM(NUMFAMILIA) AS NUMFAMILIA, RTRIM(DESFAMILIA) AS DESFAMILIA, isnull(porcentajecomision,0) as PORCENTAJECOMISION, ISNULL(COMPRA,0) AS COMPRA, ISNULL(VENTA,0) AS VENTA FROM FAMILIA WHERE CODFAMILIA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
End Class
