Imports System.Data.SqlClient

Namespace gTicket.DAL

    ''' <summary>
    ''' Runs commands on a SQL Server database, each on a connection of its own.
    ''' </summary>
    Public NotInheritable Class SqlHelper

        ''' <summary>
        ''' Every member is Shared, so the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a command on a connection that the caller has already opened and still owns. The
        ''' caller's own SqlParameter objects are added, not copies, and a parameter can sit in only
        ''' one collection at a time, so after a successful run the collection is cleared and the
        ''' caller can pass the same objects to another call.
        ''' </summary>
        Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, _
                                              ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
            Dim cmd As New SqlCommand(commandText, connection)
            cmd.CommandType = commandType
            If commandParameters IsNot Nothing Then
                For Each p As SqlParameter In commandParameters
                    ' Nothing becomes DBNull.Value so that the parameter is sent as SQL NULL.
                    ' SqlClient does not send a parameter whose Value is Nothing, and a stored
                    ' procedure without a default rejects that. The change is made on the caller's
                    ' own object.
                    If p.Value Is Nothing Then p.Value = DBNull.Value
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' The reader owns its connection: closing the reader closes the connection.
        ''' </summary>
        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, _
                                             ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
            Dim connection As New SqlConnection(connectionString)
            Try
                connection.Open()
                Dim cmd As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
                ' CloseConnection ties the connection's life to the reader, which is why the
                ' connection is not in a Using block: the caller must close or dispose the reader,
                ' or the connection stays open.
                Dim reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                cmd.Parameters.Clear()
                Return reader
            Catch
                connection.Close()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Runs a stored procedure; each of its result sets becomes a table of the DataSet.
        ''' </summary>
        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal spName As String, _
                                              ByVal ParamArray commandParameters() As SqlParameter) As DataSet
            Return Execute(connectionString, CommandType.StoredProcedure, spName, commandParameters, _
                           Function(cmd)
                               Dim ds As New DataSet
                               ' The adapter finds the connection already open and leaves it open;
                               ' the result sets become tables named Table, Table1 and so on, in
                               ' the order the procedure returns them.
                               Using adapter As New SqlDataAdapter(cmd)
                                   adapter.Fill(ds)
                               End Using
                               Return ds
                           End Function)
        End Function

        Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, _
                                             ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
            ' ExecuteScalar gives the first column of the first row, Nothing when there is no row,
            ' and DBNull.Value when that value is NULL.
            Return Execute(connectionString, commandType, commandText, commandParameters, Function(cmd) cmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Runs a stored procedure and returns the rows affected.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal spName As String, _
                                               ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Return ExecuteNonQuery(connectionString, CommandType.StoredProcedure, spName, commandParameters)
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, _
                                               ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            ' The count is -1 for statements that are not INSERT, UPDATE or DELETE, and when the
            ' procedure sets NOCOUNT ON.
            Return Execute(connectionString, commandType, commandText, commandParameters, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Runs the command on a connection of its own, closed afterwards; the parameters are freed
        ''' for the caller to use again.
        ''' </summary>
        Private Shared Function Execute(Of T)(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, _
                                              ByVal commandParameters() As SqlParameter, ByVal run As Func(Of SqlCommand, T)) As T
            ' The Using blocks close the connection and dispose the command even when run throws,
            ' so run must finish all of its reading inside; the connection is gone afterwards.
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using cmd As SqlCommand = CreateCommand(connection, commandType, commandText, commandParameters)
                    Dim result As T = run(cmd)
                    cmd.Parameters.Clear()
                    Return result
                End Using
            End Using
        End Function

    End Class

End Namespace
