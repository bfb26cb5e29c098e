Namespace Global.DAL

    ' The site's data-access class: runs one command against SQL Server.
    Public Class SqlHelper

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand(commandText, connection)
                    command.CommandType = commandType
                    command.Parameters.AddRange(commandParameters)
                    Return command.ExecuteNonQuery()
                End Using
            End Using
        End Function

    End Class

End Namespace
