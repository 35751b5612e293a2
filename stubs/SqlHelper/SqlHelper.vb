' Stand-in for Microsoft.ApplicationBlocks.Data's SqlHelper, which no registry serves here: only the
' calls that the site makes, run through System.Data.SqlClient.
Imports System.Data.SqlClient

Public NotInheritable Class SqlHelper

    ''' <summary>
    ''' Opens its own connection; closing the reader closes it. The parameters are taken off the
    ''' command afterwards, so the caller may pass the same SqlParameter objects again.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Dim connection As New SqlConnection(connectionString)
        Try
            connection.Open()
            Dim command As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
            ExecuteReader = command.ExecuteReader(CommandBehavior.CloseConnection)
            command.Parameters.Clear()
        Catch
            connection.Close()
            Throw
        End Try
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim command As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
            ExecuteScalar = command.ExecuteScalar()
            command.Parameters.Clear()
        End Using
    End Function

    Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, _
            ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
        Dim command As New SqlCommand(commandText, connection)
        command.CommandType = commandType
        command.Parameters.AddRange(commandParameters)
        Return command
    End Function

End Class
