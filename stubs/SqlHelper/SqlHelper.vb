''' <summary>
''' Stand-in for SqlHelper of the Data Access Application Block (Microsoft.ApplicationBlocks.Data),
''' which no package registry serves: the two calls that Cube Credit Service makes, each on its own
''' System.Data.SqlClient connection.
''' </summary>
Public NotInheritable Class SqlHelper

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using cn As New SqlConnection(connectionString), cmd As SqlCommand = Prepare(cn, commandType, commandText, commandParameters)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using cn As New SqlConnection(connectionString), cmd As SqlCommand = Prepare(cn, commandType, commandText, commandParameters)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function Prepare(ByVal cn As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
        cn.Open()
        Dim cmd As New SqlCommand(commandText, cn)
        cmd.CommandType = commandType
        cmd.Parameters.AddRange(commandParameters)
        Return cmd
    End Function

End Class
