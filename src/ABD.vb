Namespace BD
    ''' <summary>
    ''' Opens the connection to the database named by the connection string "BD" of the
    ''' calling application's configuration file.
    ''' </summary>
    Public Class ABD

        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

    End Class
End Namespace
