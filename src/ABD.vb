Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the connection of every job with the connection string of one setting, the
    ''' environment variable BD_CONEXION.
    ''' </summary>
    Public Class ABD
        Public Sub Abrir(ByVal sqlc As SqlConnection)
            ' A job that threw before its Try leaves the connection open; close it before reusing it.
            If sqlc.State <> ConnectionState.Closed Then
                sqlc.Close()
            End If
            sqlc.ConnectionString = Environment.GetEnvironmentVariable("BD_CONEXION")
            sqlc.Open()
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
