''' <summary>
''' Opens and closes the connections of every class that touches the database, with the
''' connection string named BD in the host program's .config.
''' </summary>
Public Class ABD
    Sub Abrir(ByVal sqlc As SqlConnection)
        sqlc.ConnectionString = ConfigurationManager.ConnectionStrings("BD").ConnectionString
        sqlc.Open()
    End Sub

    Sub Cerrar(ByVal sqlc As SqlConnection)
        sqlc.Close()
    End Sub
End Class
