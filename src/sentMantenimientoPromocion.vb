' Reads and writes promotion periods in the PROMOCION table, each keyed by product and company and
' optionally by a branch, where a NULL branch stands for all branches. The write methods
' (Insertar, Eliminar, EliminarTodo, Modificar) open the shared connection with ser.Abrir and run
' one statement inside a named transaction. They commit and return True, or roll back and return
' False. The read methods fill one of four class-level DataTables or read a single CASE result,
' and close the connection in a Finally. Every method reuses the same connection, command and SQL
' string fields, so all calls on one instance run against that shared state.
Imports System.Data.SqlClient
Imports System.Data
Imports BD.ABD
Imports Funcion.Funcion
Public Class sentMantenimientoPromocion
    Dim objFuncion As New Funcion.Funcion()
    Dim ser As New BD.ABD()
    ''' <summary>
    ''' The connection and command are created once in New and reused by every method. Each method
    ''' reassigns Connection and CommandText, and the write methods also reassign Transaction,
    ''' before executing.
    ''' </summary>
    Dim sqlc As SqlConnection
    Dim cmd As SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String

    ''' <summary>
    ''' Each result table lives as long as the instance. Its method clears the rows and refills the
    ''' same DataTable object, so a caller still holding an earlier result sees it change, and the
    ''' columns from the first fill stay in place.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dtGeneracion As New DataTable("GENERACION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim ds As DataSet
    Dim dt As New DataTable("RESULTADO")

    Public Sub New()
        cmd = New SqlCommand()
        sqlc = New SqlConnection()
    End Sub
    ''' <summary>
    ''' Adds one promotion row. For example, product 15, branch "3", company 1 and user 7 give
    ''' VALUES (15, '3', desde, hasta, 1, 7, GETDATE()). The column list puts CODEMPRESA before
    ''' CODUSUARIO, which matches the order in which the two numbers are concatenated.
    ''' </summary>
    Public Function Insertar(ByVal CodProducto As Long,
                            ByVal Codigo_Sucursal As String,
                            ByVal fechaDesde As String,
                            ByVal fechaHasta As String,
                           ByVal Codigo_Usuario As Long,
                            ByVal Codigo_Empresa As Long) As Boolean

        ' With a String compared to 0, Visual Basic compares the values as numbers. A branch code
        ' of "0" or "00" therefore becomes the all-branches marker. Because this runs before the
        ' connection opens, a non-numeric code raises an exception to the caller instead of returning False.
        If (Codigo_Sucursal = 0) Then
            Codigo_Sucursal = "NULL"
        End If
        ' Opening the connection and beginning the transaction sit outside the Try. A failure
        ' there reaches the caller as an exception rather than False, and the Finally does not run
        ' for it.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            sql = ""
            sql = "INSERT INTO PROMOCION(CODPRODUCTO, " & _
                  "CODSUCURSAL, " & _
                  "FECHADESDE, FECHAHASTA, " & _
                  "CODEMPRESA ,CODUSUARIO, " & _
                  "FECGRA) " & _
                 "VALUES (" & CodProducto & ", " & _
                  "@CodSucursal, @FechaDesde, @FechaHasta, " & Codigo_Empresa & ", " & Codigo_Usuario & ", " & _
                  "GETDATE ())"

            cmd.Parameters.Clear()
            ' The "NULL" marker set above becomes DBNull, so the column stores a real NULL. Any
            ' other code is sent as its string.
            cmd.Parameters.AddWithValue("@CodSucursal", If(Codigo_Sucursal = "NULL", DBNull.Value, CObj(Codigo_Sucursal)))
            ' If() turns a Nothing date into an empty string, so the parameter value is never
            ' Nothing.
            cmd.Parameters.AddWithValue("@FechaDesde", If(fechaDesde, ""))
            cmd.Parameters.AddWithValue("@FechaHasta", If(fechaHasta, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try

                ' The name matches the one given to BeginTransaction, so the whole transaction is
                ' undone. A SqlException from the rollback still ends in False, while any other
                ' exception type from Rollback propagates after the Finally closes the connection.
                myTrans.Rollback("InsertarPrecio")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the promotion rows that match product, company, branch and the exact date pair. It
    ''' returns True even when no row matched, since the affected count is not checked. Branch codes
    ''' are normalized the same way as in Insertar.
    ''' </summary>
    Public Function Eliminar(ByVal CodProducto As Long,
                            ByVal Codigo_Sucursal As String,
                            ByVal fechaDesde As String,
                            ByVal fechaHasta As String,
                           ByVal Codigo_Usuario As Long,
                           ByVal Codigo_Empresa As Long) As Boolean
        If (Codigo_Sucursal = 0) Then
            Codigo_Sucursal = "NULL"
        End If
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPrecios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            ' The all-branches case needs IS NULL because CODSUCURSAL = NULL never matches in SQL.
            ' In this branch @CodSucursal is still bound below, but the statement does not
            ' reference it.
            If (Codigo_Sucursal = "NULL") Then
                sql = "DELETE FROM PROMOCION " & _
                      "WHERE CODSUCURSAL IS NULL AND CODPRODUCTO=" & CodProducto & " AND FECHADESDE=@FechaDesde AND FECHAHASTA = @FechaHasta " & _
                      " AND CODEMPRESA=" & Codigo_Empresa & ""
            Else
                sql = "DELETE FROM PROMOCION " & _
                      "WHERE CODSUCURSAL=@CodSucursal AND CODPRODUCTO=" & CodProducto & " AND FECHADESDE=@FechaDesde AND FECHAHASTA = @FechaHasta " & _
                      " AND CODEMPRESA=" & Codigo_Empresa & ""
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodSucursal", Codigo_Sucursal)
            cmd.Parameters.AddWithValue("@FechaDesde", If(fechaDesde, ""))
            cmd.Parameters.AddWithValue("@FechaHasta", If(fechaHasta, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarPrecios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every promotion of the product in the company, across all branches and periods, in
    ''' one transaction. It adds no parameters of its own.
    ''' </summary>
    Public Function EliminarTodo(ByVal CodProducto As Long, ByVal Codigo_Empresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTodosPrecios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM PROMOCION " & _
                  "WHERE CODPRODUCTO=" & CodProducto & _
                  " AND " &
                  "CODEMPRESA=" & Codigo_Empresa & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarTodosPrecios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Sets new dates on every row for the product, company and branch, whatever their current
    ''' dates, so a product with several periods in one branch ends up with all of them on the same
    ''' dates. For example, Codigo_Sucursal "0" with company 1 and product 15 filters on codempresa
    ''' = 1 and codsucursal is null and codproducto = 15.
    ''' </summary>
    Public Function Modificar(ByVal CodProducto As Long,
                            ByVal Codigo_Sucursal As String,
                            ByVal fechaDesde As String,
                            ByVal fechaHasta As String,
                           ByVal Codigo_Usuario As Long,
                            ByVal Codigo_Empresa As Long) As Boolean
        If (Codigo_Sucursal = 0) Then
            Codigo_Sucursal = "NULL"
        End If
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPrecio")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "UPDATE PROMOCION SET " & _
                        "FECHADESDE = @FechaDesde, FECHAHASTA= @FechaHasta " & _
                        " WHERE codempresa = " & Codigo_Empresa & "" & _
                        If(Codigo_Sucursal = "NULL", " and codsucursal is null", " and codsucursal = @CodSucursal") & _
                        " and codproducto = " & CodProducto & ""

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodSucursal", If(Codigo_Sucursal = "NULL", DBNull.Value, CObj(Codigo_Sucursal)))
            cmd.Parameters.AddWithValue("@FechaDesde", If(fechaDesde, ""))
            cmd.Parameters.AddWithValue("@FechaHasta", If(fechaHasta, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarPrecio")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Lists the codes of active products (PRODUCTOACTIVO = 1) in the company. Any query error is
    ''' swallowed, so a failure returns the cleared, empty table.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal Codigo_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""

        sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & Codigo_Empresa & " AND PRODUCTOACTIVO = 1"

        Try

            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtCodigo)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function


    ''' <summary>
    ''' Returns the code, barcode and description of one product, with trailing spaces trimmed.
    ''' Errors yield the cleared table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal empcodigo As Long) As DataTable

        dtDescripcion.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT CODPRODUCTO, RTRIM(CODIGOBARRA) AS CODIGOBARRA, RTRIM(DESPRODUCTO) AS DESPRODUCTO FROM " & _
              " PRODUCTOS WHERE CODPRODUCTO = " & codigo_de_busqueda & " AND CODEMPRESA = " & empcodigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Lists all promotions with exactly the given date pair. ISNULL maps an all-branches row to
    ''' branch 0, the same value the write methods turn into NULL, so a branch read here can be
    ''' passed back to Eliminar or Modificar. The LEFT JOIN keeps such rows even though no SUCURSAL
    ''' row matches, which leaves their branch number and name NULL.
    ''' </summary>
    Public Function DsGeneracion(ByVal fechaDesde As String, ByVal fechaHasta As String, ByVal empcodigo As Long) As DataTable

        dtGeneracion.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT isnull(PR.CODSUCURSAL,0) as CODSUCURSAL,RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL,RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
              "PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, PR.CODUSUARIO, " & _
              "PR.CODEMPRESA, PR.FECGRA FROM PROMOCION PR INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO  " & _
              "LEFT OUTER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL  WHERE " & _
                        "PR.FECHADESDE = @FechaDesde AND  PR.FECHAHASTA = @FechaHasta AND PR.CODEMPRESA = " & empcodigo & " "
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FechaDesde", If(fechaDesde, ""))
            cmd.Parameters.AddWithValue("@FechaHasta", If(fechaHasta, ""))
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtGeneracion)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtGeneracion
    End Function

    ''' <summary>
    ''' Reports whether the product has any promotion in the company. The CASE always yields 'True'
    ''' or 'False' because a count is never negative, so the single row that is read always has a
    ''' value to compare.
    ''' </summary>
    Public Function ExistePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Empresa As Long) As Boolean
        ser.Abrir(sqlc)

        sql = ""
        sql = "select " & _
              "case when (SELECT count(*) as cantidad FROM PROMOCION where codempresa = " & Codigo_Empresa & " and codproducto = @CodProducto) <= 0  then 'False' " & _
              "when (SELECT count(*) as cantidad FROM PROMOCION where codempresa = " & Codigo_Empresa & " and codproducto = @CodProducto) > 0  then 'True' end as Existe "

        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodProducto", If(Codigo_Producto, ""))
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                ' The column holds text, so the comparison is against the string "True", not a
                ' Boolean.
                If dr("Existe") = "True" Then
                    Return True
                End If
                Return False
            Finally
                ' The reader must close before the outer Finally closes the connection, and this
                ' nested Finally keeps that order on both return paths.
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Checks for a promotion with this exact product, company, branch and date pair. A branch
    ''' above 0 matches that branch, while 0 or below matches the all-branches row, so
    ''' Codigo_Sucursal 0 tests codsucursal is null.
    ''' </summary>
    Public Function ExisteDetallePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal fechaDesde As String, ByVal fechaHasta As String) As Boolean
        ser.Abrir(sqlc)

        sql = ""
        If Codigo_Sucursal > 0 Then
            sql = "select " & _
                  "case when (SELECT count(*) as cantidad FROM PROMOCION PR where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @CodProducto " & _
                  "and codsucursal = " & Codigo_Sucursal & " AND PR.FECHADESDE = @FechaDesde AND  PR.FECHAHASTA = @FechaHasta ) <= 0  then 'False' " & _
                  "when (SELECT count(*) as cantidad FROM PROMOCION PR where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @CodProducto " & _
                  "and codsucursal = " & Codigo_Sucursal & " AND PR.FECHADESDE = @FechaDesde AND  PR.FECHAHASTA = @FechaHasta ) > 0  then 'True' end as Existe "
        Else
            sql = "select " & _
                 "case when (SELECT count(*) as cantidad FROM PROMOCION PR where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @CodProducto " & _
                 "and codsucursal is null AND PR.FECHADESDE = @FechaDesde AND  PR.FECHAHASTA = @FechaHasta ) <= 0  then 'False' " & _
                 "when (SELECT count(*) as cantidad FROM PROMOCION PR where codempresa = " & Codigo_Empresa & " and CODPRODUCTO = @CodProducto " & _
                 "and codsucursal is null AND PR.FECHADESDE = @FechaDesde AND  PR.FECHAHASTA = @FechaHasta ) > 0  then 'True' end as Existe "
        End If

        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodProducto", If(Codigo_Producto, ""))
            cmd.Parameters.AddWithValue("@FechaDesde", If(fechaDesde, ""))
            cmd.Parameters.AddWithValue("@FechaHasta", If(fechaHasta, ""))
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader()
            Try
                dr.Read()

                ' As in ExistePrecio, the CASE text is compared with the string "True".
                If dr("Existe") = "True" Then
                    Return True
                End If
                Return False

            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Loads every promotion of the product in the company together with both dates. For
    ''' all-branches rows it shows 'Todas' as the branch number and name, and their CODSUCURSAL
    ''' stays NULL here, unlike in DsGeneracion. Errors yield the cleared table.
    ''' </summary>
    Public Function CargarPrecio(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long) As DataTable
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PR.CODSUCURSAL,ISNULL(RTRIM(S.NUMSUCURSAL),'Todas') AS NUMSUCURSAL,ISNULL(RTRIM(S.DESSUCURSAL),'Todas') AS DESSUCURSAL, " & _
              "PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, PR.CODUSUARIO, " & _
              "PR.CODEMPRESA, PR.FECGRA, PR.FECHADESDE, PR.FECHAHASTA FROM PROMOCION PR INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO  " & _
              "LEFT OUTER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL  WHERE " & _
              "PR.CODPRODUCTO = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function


End Class
