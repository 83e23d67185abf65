' Each test uses its own company.
Public Class FamiliaTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test starts with its own Familia.
    ''' </summary>
    Private f As New sentFamilia.Familia

    Shared Sub New()
        ' Runs once for the class: starts the stub server on port 14331 with the Familia.sql
        ' script, then points BD.ABD at it.
        SqlServer.Iniciar(14331, AppDomain.CurrentDomain.BaseDirectory & "/../../../../src/Familia.sql")
        BD.ABD.CadenaConexion = "Server=127.0.0.1,14331;User ID=sa;Password=x"
    End Sub

    Function Escalar(sql As String, Optional codigo As String = "") As Integer
        Using c As New SqlConnection(BD.ABD.CadenaConexion), cmd As New SqlCommand(sql, c)
            c.Open()
            cmd.Parameters.AddWithValue("@C", codigo)
            ' The object from ExecuteScalar is converted to Integer, so a statement with no result
            ' set, such as ALTER TABLE, gives 0.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Function Auditadas(marca As String, codigo As String) As Integer
        ' marca is pasted into the SQL text, so it must be a column name such as INSERTAR.
        Return Escalar("SELECT COUNT(*) FROM AUDITORIA WHERE " & marca & " = 1 AND CODIGO = @C", codigo)
    End Function

    Function Codigos(empresa As Long) As Long()
        Return f.DsRecorrerCodigo(empresa).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray()
    End Function

    Function Nueva(numero As String, empresa As Long) As Boolean
        Return f.Insertar(numero, "Uno", "FAMILIA", 1, 0, 9, empresa, "12.5")
    End Function

    <Fact> Sub Insertar_DaElCodigoMasAltoDeTodaLaTablaMasUno()
        Assert.True(Nueva("I1", 101) And Nueva("I2", 102))
        ' Codes run over the whole table, not per company: if 101 got 7, 102 gets 8.
        Assert.Equal(Codigos(101).Single() + 1, Codigos(102).Single())
    End Sub

    <Fact> Sub Insertar_CambiaNothingPorVacio()
        Assert.True(f.Insertar(Nothing, Nothing, Nothing, 1, 0, 9, 103, "1"))
        Assert.Equal({"", ""}, f.DsRecorrerDescripcion(Codigos(103)(0)).Rows(0).ItemArray.Take(2))
        Assert.Equal(1, Auditadas("INSERTAR", ""))
    End Sub

    <Fact> Sub Insertar_SinAuditoriaNoDejaLaFamilia()
        Escalar("ALTER TABLE AUDITORIA RENAME TO AUDITORIA2")
        Try
            Assert.False(Nueva("R1", 104))
        Finally
            ' Restores the table even when the assertion fails, so later tests can still write
            ' audit rows.
            Escalar("ALTER TABLE AUDITORIA2 RENAME TO AUDITORIA")
        End Try
        Assert.Empty(Codigos(104))
    End Sub

    <Fact> Sub Modificar()
        Nueva("M1", 105)
        Assert.True(f.Modificar(Codigos(105)(0), "M1", "Dos", "FAMILIA", 0, 1, 9, 105, "2.5"))
        Assert.Equal({"M1", "Dos", 2.5, 0.0, 1.0}, f.DsRecorrerDescripcion(Codigos(105)(0)).Rows(0).ItemArray)
        Assert.Equal(1, Auditadas("MODIFICAR", "M1"))
    End Sub

    <Fact> Sub Eliminar_DosVecesConLaMismaInstancia()
        Nueva("E1", 106)
        Nueva("E2", 106)
        Assert.True(f.Eliminar(Codigos(106)(0), "E1", "Uno", "FAMILIA", 9, 106))
        ' After the first delete, Codigos(106)(0) is the remaining E2 family.
        Assert.True(f.Eliminar(Codigos(106)(0), "E2", "Uno", "FAMILIA", 9, 106))
        Assert.Empty(Codigos(106))
        Assert.Equal(1, Auditadas("ELIMINAR", "E2"))
    End Sub

    <Fact> Sub DsRecorrerCodigo_RellenaLaMismaTabla()
        Nueva("C1", 107)
        Dim t = f.DsRecorrerCodigo(107)
        Assert.Single(t.Rows)
        ' The same DataTable object is refilled; company 199 has no rows, so t is now empty.
        Assert.Same(t, f.DsRecorrerCodigo(199))
        Assert.Empty(t.Rows)
    End Sub

    <Fact> Sub DsRecorrerDescripcion()
        Nueva("D1", 108)
        Assert.Equal({"D1", "Uno", 12.5, 1.0, 0.0}, f.DsRecorrerDescripcion(Codigos(108)(0)).Rows(0).ItemArray)
    End Sub
End Class
