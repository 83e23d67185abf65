' Runs every job of Familia. Argument: the connection string.
Module Example
    Sub Main(args As String())
        ' Every later open by BD.ABD reads this shared connection string, so it must be set before
        ' the first Familia call.
        BD.ABD.CadenaConexion = args(0)
        Dim f As New sentFamilia.Familia
        Console.WriteLine("Insertar: {0} {1}", f.Insertar("F1", "Bebidas", "FAMILIA", 1, 0, 1, 1, "5"), f.Insertar("F2", "Leche", "FAMILIA", 0, 1, 1, 1, "2.5"))
        Mostrar(f.DsRecorrerCodigo(1))
        ' Takes the first column of the first row for company 1; if company 1 has no rows, this
        ' line fails.
        Dim codigo As Long = f.DsRecorrerCodigo(1).Rows(0)(0)
        Mostrar(f.DsRecorrerDescripcion(codigo))
        Console.WriteLine("Modificar: " & f.Modificar(codigo, "F1", "Frias", "FAMILIA", 1, 1, 1, 1, "7.5"))
        Mostrar(f.DsRecorrerDescripcion(codigo))
        Console.WriteLine("Eliminar: " & f.Eliminar(codigo, "F1", "Frias", "FAMILIA", 1, 1))
        Mostrar(f.DsRecorrerCodigo(1))
    End Sub

    Sub Mostrar(t As DataTable)
        Console.WriteLine(t.TableName & ": " & String.Join(", ", t.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" | ", r.ItemArray))))
    End Sub
End Module
