''' <summary>Opens and closes the connections of the data-access classes.</summary>
Public Class ABD
    ''' <summary>
    ''' Gives the connection the "BD" entry of the running program's connectionStrings when it has
    ''' no connection string yet, and opens it.
    ''' </summary>
    Sub Abrir(ByVal sqlc As SqlClient.SqlConnection)
        If sqlc.ConnectionString = "" Then
            sqlc.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString
        End If
        sqlc.Open()
    End Sub

    Sub Cerrar(ByVal sqlc As SqlClient.SqlConnection)
        sqlc.Close()
    End Sub
End Class
