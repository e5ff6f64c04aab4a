' Runs the jobs as a caller does, against the SQL Server stand-in started here with the schema and the sample rows.
Public Class PruebasPromocion
    ''' <summary>
    ''' Agregar passes this range, so the rows it writes match the lookups and deletions that use
    ''' Desde and Hasta.
    ''' </summary>
    Const Desde As String = "2026-12-01", Hasta As String = "2026-12-31"
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own object.
    ''' </summary>
    ReadOnly promociones As New SentMantenimientoPromocion.sentMantenimientoPromocion()

    ''' <summary>
    ''' Runs once before the first test. It starts ServidorSql on a free port (0), loads the schema
    ''' and sample rows, and then points BD_CONEXION there so every job connects to it.
    ''' </summary>
    Shared Sub New()
        Dim puerto = Iniciar(0, {"esquema.sql", "muestra.sql"})
        Environment.SetEnvironmentVariable("BD_CONEXION", "Data Source=127.0.0.1," & puerto & ";Initial Catalog=promociones;User ID=sa;Password=x;")
    End Sub

    ''' <summary>
    ''' Runs before each test and empties PROMOCION, so every test starts with no promotions while
    ''' the sample products and branches stay.
    ''' </summary>
    Public Sub New()
        Consultar("DELETE FROM PROMOCION")
    End Sub

    ''' <summary>
    ''' Runs any statement on its own connection through SqlDataAdapter. For a DELETE the table
    ''' comes back empty.
    ''' </summary>
    Shared Function Consultar(ByVal sql As String) As DataTable
        Dim tabla As New DataTable()
        Using da As New SqlDataAdapter(sql, Environment.GetEnvironmentVariable("BD_CONEXION"))
            da.Fill(tabla)
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Ordering by company, product and branch lets tests compare rows by position. A NULL branch
    ''' sorts first, as ModificarCambiaElRangoDeEsaSucursal expects.
    ''' </summary>
    Shared Function Filas() As DataRow()
        Return Consultar("SELECT * FROM PROMOCION ORDER BY CODEMPRESA, CODPRODUCTO, CODSUCURSAL").Select()
    End Function

    ''' <summary>
    ''' Asserting here stops a test at a failed insert rather than at a later row count.
    ''' </summary>
    Sub Agregar(ByVal CodProducto As Long, ByVal Codigo_Sucursal As String, Optional ByVal fechaHasta As String = Hasta, Optional ByVal Codigo_Empresa As Long = 1)
        Assert.True(promociones.Insertar(CodProducto, Codigo_Sucursal, Desde, fechaHasta, 7, Codigo_Empresa))
    End Sub

    <Fact>
    Sub InsertarGuardaUnaFilaConLaFechaDeGrabacion()
        Agregar(10, "1")
        Dim fila = Assert.Single(Filas())
        ' The first six columns are product 10, branch 1, the two dates, company 1 and the 7
        ' passed in. Branch "1" comes back as 1L.
        Assert.Equal({10L, 1L, Desde, Hasta, 1L, 7L}, fila.ItemArray.Take(6))
        ' FECGRA comes from GETDATE() in the database, so it must fall within the last minute.
        Assert.InRange(CDate(fila("FECGRA")), Date.Now.AddMinutes(-1), Date.Now)
    End Sub

    <Fact>
    Sub EliminarQuitaSoloEsaSucursal()
        Agregar(10, "1")
        Agregar(10, "2")
        Assert.True(promociones.Eliminar(10, "1", Desde, Hasta, 7, 1))
        Assert.Equal(2L, Assert.Single(Filas())("CODSUCURSAL"))
    End Sub

    <Fact>
    Sub EliminarTodoQuitaElProductoSoloEnEsaEmpresa()
        Agregar(10, "1")
        Agregar(10, "0", "2027-01-31")
        Agregar(20, "1")
        ' Company 2's row and product 20 survive EliminarTodo(10, 1). The all-branches row with
        ' the later end date is removed along with branch 1.
        Agregar(10, "1", Codigo_Empresa:=2)
        Assert.True(promociones.EliminarTodo(10, 1))
        Assert.Equal({"20-1", "10-2"}, Filas().Select(Function(f) f("CODPRODUCTO") & "-" & f("CODEMPRESA")))
    End Sub

    <Fact>
    Sub ModificarCambiaElRangoDeEsaSucursal()
        Agregar(10, "0")
        Agregar(10, "1")
        Agregar(10, "2")
        Assert.True(promociones.Modificar(10, "1", Desde, "2027-01-31", 7, 1))
        ' Branch "0" reaches only the NULL-branch row: its dates change while branches 1 and 2
        ' keep theirs.
        Assert.True(promociones.Modificar(10, "0", "2027-02-01", "2027-02-28", 7, 1))
        Assert.Equal({"-2027-02-01-2027-02-28", "1-2026-12-01-2027-01-31", "2-2026-12-01-2026-12-31"},
                     Filas().Select(Function(f) f("CODSUCURSAL") & "-" & f("FECHADESDE") & "-" & f("FECHAHASTA")))
    End Sub

    <Fact>
    Sub DsRecorrerCodigoListaSoloLosActivosDeLaEmpresa()
        ' PROMOCION is empty here, so codes 10 and 20 come from the sample data loaded at start.
        Dim tabla = promociones.DsRecorrerCodigo(1)
        Assert.Equal("CODIGO", tabla.TableName)
        Assert.Equal({10L, 20L}, tabla.Select().Select(Function(f) f("CODPRODUCTO")))
    End Sub

    <Fact>
    Sub DsRecorrerDescripcionDescribeElProducto()
        Dim tabla = promociones.DsRecorrerDescripcion(10, 1)
        Assert.Equal("DESCRIPCION", tabla.TableName)
        Assert.Equal({10L, "7790010", "Yerba 1 kg"}, Assert.Single(tabla.Select()).ItemArray)
    End Sub

    <Fact>
    Sub DsGeneracionListaLasPromocionesDelRango()
        Agregar(10, "1")
        ' Product 20 ends after Hasta, so only product 10's row comes back.
        Agregar(20, "2", "2027-01-31")
        Dim tabla = promociones.DsGeneracion(Desde, Hasta, 1)
        Assert.Equal("GENERACION", tabla.TableName)
        Assert.Equal({1L, "001", "Centro", 10L, "7790010", "Yerba 1 kg", 7L, 1L}, Assert.Single(tabla.Select()).ItemArray.Take(8))
    End Sub

    <Fact>
    Sub ExistePrecioMiraLaEmpresa()
        Assert.False(promociones.ExistePrecio("10", 1))
        Agregar(10, "1")
        Assert.True(promociones.ExistePrecio("10", 1))
        ' The same product is not found in company 2, so the check is per company.
        Assert.False(promociones.ExistePrecio("10", 2))
    End Sub

    <Fact>
    Sub ExisteDetallePrecioMiraSucursalYRango()
        Agregar(10, "1")
        Assert.True(promociones.ExisteDetallePrecio("10", 1, 1, Desde, Hasta))
        Assert.False(promociones.ExisteDetallePrecio("10", 2, 1, Desde, Hasta))
        ' A range ending 2027-01-31 does not find the row that ends 2026-12-31.
        Assert.False(promociones.ExisteDetallePrecio("10", 1, 1, Desde, "2027-01-31"))
    End Sub

    <Fact>
    Sub CargarPrecioTraeLasPromocionesDelProducto()
        Agregar(10, "1")
        Dim tabla = promociones.CargarPrecio(10, 2, 1)
        Assert.Equal("RESULTADO", tabla.TableName)
        Dim fila = Assert.Single(tabla.Select())
        Assert.Equal({1L, "001", "Centro", 10L}, fila.ItemArray.Take(4))
        Assert.Equal(New Object() {Desde, Hasta}, {fila("FECHADESDE"), fila("FECHAHASTA")})
    End Sub

    <Fact>
    Sub SucursalCeroEsLaFilaDeTodasLasSucursales()
        ' "00" also becomes the NULL branch, so any string whose value is 0 selects all branches.
        Agregar(10, "00")
        Assert.Equal(DBNull.Value, Assert.Single(Filas())("CODSUCURSAL"))
        Assert.True(promociones.ExisteDetallePrecio("10", 0, 1, Desde, Hasta))
        ' DsGeneracion reports the NULL branch as 0, while CargarPrecio keeps it NULL and labels
        ' it "Todas".
        Assert.Equal(0L, Assert.Single(promociones.DsGeneracion(Desde, Hasta, 1).Select())("CODSUCURSAL"))
        Assert.Equal(New Object() {DBNull.Value, "Todas", "Todas"}, Assert.Single(promociones.CargarPrecio(10, 2, 1).Select()).ItemArray.Take(3))
        Assert.True(promociones.Eliminar(10, "0", Desde, Hasta, 7, 1))
        Assert.Empty(Filas())
    End Sub

    <Fact>
    Sub SucursalNoNumericaLanzaAlLlamador()
        Assert.Throws(Of InvalidCastException)(Function() promociones.Insertar(10, "Centro", Desde, Hasta, 7, 1))
        Assert.Throws(Of InvalidCastException)(Function() promociones.Eliminar(10, "Centro", Desde, Hasta, 7, 1))
        Assert.Throws(Of InvalidCastException)(Function() promociones.Modificar(10, "Centro", Desde, Hasta, 7, 1))
        Agregar(10, "1")
        Assert.Single(Filas())
    End Sub

    <Fact>
    Sub FechasNothingSeMandanVacias()
        ' Dates given as Nothing are stored as empty strings, and lookups with Nothing match them.
        Assert.True(promociones.Insertar(10, "1", Nothing, Nothing, 7, 1))
        Assert.Equal({"", ""}, Assert.Single(Filas()).ItemArray.Skip(2).Take(2))
        Assert.True(promociones.ExisteDetallePrecio("10", 1, 1, Nothing, Nothing))
        Assert.Single(promociones.DsGeneracion(Nothing, Nothing, 1).Select())
        Assert.True(promociones.Eliminar(10, "1", Nothing, Nothing, 7, 1))
        Assert.Empty(Filas())
    End Sub

    <Fact>
    Sub CadaLlamadaVaciaSuTabla()
        Agregar(10, "1")
        ' The second pass must give the same counts, so each call returns only its own rows, not
        ' those of an earlier call added on.
        For vez = 1 To 2
            Assert.Equal(2, promociones.DsRecorrerCodigo(1).Rows.Count)
            Assert.Equal(1, promociones.DsRecorrerDescripcion(10, 1).Rows.Count)
            Assert.Equal(1, promociones.DsGeneracion(Desde, Hasta, 1).Rows.Count)
            Assert.Equal(1, promociones.CargarPrecio(10, 2, 1).Rows.Count)
        Next
    End Sub
End Class
