Namespace Funcion
    Public Class Funcion

        ''' <summary>
        ''' The highest value of campo in tabla plus 1, or 0 when the table has no rows. Runs on
        ''' the caller's open connection and leaves it open.
        ''' </summary>
        Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Int64
            Dim cmd As New SqlCommand("SELECT MAX(" & campo & ") AS MAXIMO FROM " & tabla, cnn)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Try
                dr.Read()
                If IsDBNull(dr("MAXIMO")) Then
                    Return 0
                End If
                Return dr("MAXIMO") + 1
            Finally
                dr.Close()
            End Try
        End Function

    End Class
End Namespace
