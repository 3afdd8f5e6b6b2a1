''' <summary>
''' Stand-in for the SqlHelper data access block, which no package registry serves: the three calls
''' the library makes, run through System.Data.SqlClient. Only the parameters that are set are
''' attached, since the callers' arrays end with an empty slot.
''' </summary>
Public NotInheritable Class SqlHelper

    Private Shared Function NewCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters As SqlParameter()) As SqlCommand
        Dim cmd As New SqlCommand(commandText, connection)
        cmd.CommandType = commandType
        If commandParameters IsNot Nothing Then
            For Each p As SqlParameter In commandParameters
                If p IsNot Nothing Then
                    If p.Value Is Nothing Then p.Value = DBNull.Value
                    cmd.Parameters.Add(p)
                End If
            Next
        End If
        Return cmd
    End Function

    Private Shared Sub Detach(ByVal cmd As SqlCommand)
        ' The caller's parameters may be sent again on another command.
        cmd.Parameters.Clear()
    End Sub

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Integer
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim cmd As SqlCommand = NewCommand(connection, commandType, commandText, commandParameters)
            Dim result As Integer = cmd.ExecuteNonQuery()
            Detach(cmd)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Closing the returned reader closes the connection it opened.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As SqlDataReader
        Dim connection As New SqlConnection(connectionString)
        Try
            connection.Open()
            Dim cmd As SqlCommand = NewCommand(connection, commandType, commandText, commandParameters)
            Dim reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Detach(cmd)
            Return reader
        Catch
            connection.Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills one table for each result set, named Table, Table1, ...
    ''' </summary>
    Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As DataSet
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim cmd As SqlCommand = NewCommand(connection, commandType, commandText, commandParameters)
            Dim ds As New DataSet()
            Using adapter As New SqlDataAdapter(cmd)
                adapter.Fill(ds)
            End Using
            Detach(cmd)
            Return ds
        End Using
    End Function

End Class
