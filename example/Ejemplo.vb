' Runs the ten jobs of the library against the database that BD_CONEXION names (see README.md).
Module Ejemplo
    ''' <summary>
    ''' Every job in Main uses this one December range, so Modificar and Eliminar reach the rows
    ''' that Insertar wrote with the same dates.
    ''' </summary>
    Const Desde As String = "2026-12-01", Hasta As String = "2026-12-31"

    Sub Main()
        Dim promociones As New SentMantenimientoPromocion.sentMantenimientoPromocion()
        Console.WriteLine("Insertar 10, branch 1: " & promociones.Insertar(10, "1", Desde, Hasta, 7, 1))
        ' Branch "0" is stored with no branch, which is the row for all branches, so product 10
        ' ends up with two rows here.
        Console.WriteLine("Insertar 10, all branches: " & promociones.Insertar(10, "0", Desde, Hasta, 7, 1))
        Console.WriteLine("Insertar 20, branch 2: " & promociones.Insertar(20, "2", Desde, Hasta, 7, 1))
        Mostrar("DsRecorrerCodigo", promociones.DsRecorrerCodigo(1))
        Mostrar("DsRecorrerDescripcion 10", promociones.DsRecorrerDescripcion(10, 1))
        Mostrar("DsGeneracion", promociones.DsGeneracion(Desde, Hasta, 1))
        Console.WriteLine("ExistePrecio 10: " & promociones.ExistePrecio("10", 1))
        Console.WriteLine("ExisteDetallePrecio 10, all branches: " & promociones.ExisteDetallePrecio("10", 0, 1, Desde, Hasta))
        Mostrar("CargarPrecio 10", promociones.CargarPrecio(10, 2, 1))
        ' Modificar and Eliminar target branch 1. EliminarTodo then clears what is left of product
        ' 10 in company 1, so the last ExistePrecio shows the state after both deletions.
        Console.WriteLine("Modificar 10, branch 1: " & promociones.Modificar(10, "1", Desde, Hasta, 7, 1))
        Console.WriteLine("Eliminar 10, branch 1: " & promociones.Eliminar(10, "1", Desde, Hasta, 7, 1))
        Console.WriteLine("EliminarTodo 10: " & promociones.EliminarTodo(10, 1))
        Console.WriteLine("ExistePrecio 10: " & promociones.ExistePrecio("10", 1))
    End Sub

    ''' <summary>
    ''' Prints the name each job gives its table, then one line per row with the values joined by "
    ''' | ". It expects tabla to be set.
    ''' </summary>
    Sub Mostrar(ByVal trabajo As String, ByVal tabla As DataTable)
        Console.WriteLine(trabajo & ", table " & tabla.TableName & ":")
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(" | ", fila.ItemArray))
        Next
    End Sub
End Module
