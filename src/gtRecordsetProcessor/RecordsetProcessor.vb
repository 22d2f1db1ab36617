Imports System.Data.SqlClient
Imports System.Globalization

Namespace gtRecordsetProcessor

    ''' <summary>
    ''' Turns table rows into a gtRecordSet and writes uploaded recordsets into a device database,
    ''' one row at a time, so that a row that fails leaves the others to go in.
    ''' </summary>
    Public Class RecordsetProcessor

        ''' <summary>
        ''' This class never opens or closes it. WriteRows needs it open before it is called, while
        ''' SqlDataAdapter.Fill in CreateRecordset opens a closed connection itself and closes it
        ''' again.
        ''' </summary>
        Private ReadOnly m_Connection As SqlConnection

        ''' <summary>Which column VersionCheckedModifyTable compares: "Version" or "DateModified".</summary>
        Public Property VersionName As String
        ''' <summary>The rows that VersionCheckedModifyTable refused.</summary>
        Public Property FailedUpdatesList As New RecordsetStatusList
        ''' <summary>One status for every uploaded row.</summary>
        Public Property RecordsetValuesList As New RecordsetStatusList

        ''' <summary>
        ''' This leaves the connection Nothing, so only the DataTable overload of CreateRecordset
        ''' can run; every method that queries the database needs the other constructor.
        ''' </summary>
        Public Sub New(ByVal owner As Object)
            Me.New(owner, Nothing)
        End Sub

        Public Sub New(ByVal owner As Object, ByVal connection As SqlConnection)
            m_Connection = connection
        End Sub

        ''' <summary>
        ''' Values keep the table's column order, so the Nth value of every gtRow belongs to
        ''' ColumnNames(N). Each value goes through ToText, which turns DBNull into Nothing.
        ''' </summary>
        Public Function CreateRecordset(ByVal table As DataTable, ByVal keys As String, ByVal timeStampName As String) As gtRecordSet
            Dim rs As New gtRecordSet With {.Keys = keys, .TimeStampName = timeStampName}
            For Each col As DataColumn In table.Columns
                rs.ColumnNames.Add(col.ColumnName)
            Next
            For Each dr As DataRow In table.Rows
                Dim row As New gtRow
                For Each value As Object In dr.ItemArray
                    row.Values.Add(ToText(value))
                Next
                rs.RowList.Add(row)
            Next
            Return rs
        End Function

        Public Function CreateRecordset(ByVal sql As String, ByVal key As String) As gtRecordSet
            Dim table As New DataTable
            Using adapter As New SqlDataAdapter(sql, m_Connection)
                adapter.Fill(table)
            End Using
            Return CreateRecordset(table, key, Nothing)
        End Function

        Public Sub InsertIntoTable(ByVal table As String, ByVal recordset As gtRecordSet)
            WriteRows(table, recordset, False)
        End Sub

        Public Sub ModifyTable(ByVal table As String, ByVal recordset As gtRecordSet)
            WriteRows(table, recordset, True)
        End Sub

        ''' <summary>
        ''' Updates a row only when its stored VersionName value is not later than the uploaded one;
        ''' a row that is refused goes to FailedUpdatesList.
        ''' </summary>
        Public Sub VersionCheckedModifyTable(ByVal table As String, ByVal recordset As gtRecordSet)
            WriteRows(table, recordset, True, VersionName)
        End Sub

        Private Sub WriteRows(ByVal table As String, ByVal recordset As gtRecordSet, ByVal modify As Boolean, _
                              Optional ByVal versionColumn As String = Nothing)
            ' Lookups ignore case, so a recordset column named "id" finds the table's "Id". A
            ' recordset column that the table lacks throws KeyNotFoundException later, inside each
            ' row's Try, so every row is reported as an error.
            Dim types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            Dim rowVersions As New List(Of String)
            ' WHERE 1 = 0 returns no rows, only the schema, which gives each column's .NET type
            ' for FromText and the names of the timestamp columns.
            Using cmd As New SqlCommand("SELECT * FROM [" & table & "] WHERE 1 = 0", m_Connection)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        types(reader.GetName(i)) = reader.GetFieldType(i)
                        If reader.GetDataTypeName(i).Equals("timestamp", StringComparison.OrdinalIgnoreCase) Then rowVersions.Add(reader.GetName(i))
                    Next
                End Using
            End Using
            Dim keys As String() = If(recordset.Keys, "").Split(","c).Select(Function(k) k.Trim()).ToArray()

            For Each row As gtRow In recordset.RowList
                Dim status As New gtRowStatus
                Dim text As New List(Of String)
                For i As Integer = 0 To recordset.ColumnNames.Count - 1
                    text.Add(recordset.ColumnNames(i) & "=" & If(row.Values(i), "NULL"))
                Next
                ' The text is built before the attempt, so even a failed row's status shows the
                ' values it carried, e.g. "Id=7; Name=NULL".
                status.RowValues = String.Join("; ", text)
                Try
                    Using cmd As New SqlCommand("", m_Connection)
                        Dim columns As New List(Of Integer)
                        Dim where As New List(Of String)
                        For i As Integer = 0 To recordset.ColumnNames.Count - 1
                            Dim name As String = recordset.ColumnNames(i)
                            Dim value As Object = FromText(row.Values(i), types(name))
                            ' Parameters are named by column index (@p0, @p1, ...), so the SET,
                            ' WHERE and VALUES lists below all refer to a value through its index.
                            cmd.Parameters.AddWithValue("@p" & i, value)
                            ' In an update, key columns only select the row and never appear in
                            ' SET. In an insert every column goes in, keys included, except
                            ' timestamp columns, which SQL Server fills itself.
                            If modify AndAlso keys.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                                where.Add("[" & name & "] = @p" & i)
                            Else
                                ' Unless it is a timestamp, the version column stays in SET but
                                ' also guards the update, which changes the row only if the stored
                                ' value is NULL or not greater. With a stored Version of 5, an
                                ' uploaded 4 matches no row and gives 0 rows affected, while an
                                ' uploaded 5 or 6 updates it.
                                If name.Equals(versionColumn, StringComparison.OrdinalIgnoreCase) Then where.Add("([" & name & "] IS NULL OR [" & name & "] <= @p" & i & ")")
                                If Not rowVersions.Contains(name) Then columns.Add(i)
                            End If
                        Next
                        If modify Then
                            ' With columns Id (key), Name and Version, and VersionName "Version",
                            ' this gives UPDATE [T] SET [Name] = @p1, [Version] = @p2 WHERE [Id] =
                            ' @p0 AND ([Version] IS NULL OR [Version] <= @p2).
                            cmd.CommandText = "UPDATE [" & table & "] SET " & _
                                String.Join(", ", columns.Select(Function(c) "[" & recordset.ColumnNames(c) & "] = @p" & c)) & _
                                " WHERE " & String.Join(" AND ", where)
                        Else
                            cmd.CommandText = "INSERT INTO [" & table & "] (" & String.Join(", ", columns.Select(Function(c) "[" & recordset.ColumnNames(c) & "]")) & _
                                ") VALUES (" & String.Join(", ", columns.Select(Function(c) "@p" & c)) & ")"
                        End If
                        ' Zero rows affected cannot tell a refused version from a missing key,
                        ' hence the joint message; only refused rows are also added to
                        ' FailedUpdatesList.
                        If cmd.ExecuteNonQuery() > 0 Then
                            status.Status = If(modify, "modified", "inserted")
                        ElseIf versionColumn IsNot Nothing Then
                            status.Status = "refused"
                            status.IsError = True
                            status.ErrorMessage = "Not updated: the stored " & versionColumn & " is later than the uploaded one, or the row does not exist."
                            FailedUpdatesList.RowList.Add(status)
                        Else
                            status.Status = "not found"
                            status.IsError = True
                            status.ErrorMessage = "Not updated: no row has this key."
                        End If
                    End Using
                Catch ex As Exception
                    status.Status = "error"
                    status.IsError = True
                    status.ErrorMessage = ex.Message
                End Try
                RecordsetValuesList.RowList.Add(status)
            Next
        End Sub

        ''' <summary>
        ''' A value as text; a timestamp (8-byte big-endian rowversion) becomes the number that the
        ''' device sends back.
        ''' </summary>
        Private Shared Function ToText(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            If TypeOf value Is Byte() Then
                ' The array is cloned because Array.Reverse works in place and would otherwise
                ' change the array held by the DataRow.
                Dim bytes As Byte() = CType(CType(value, Byte()).Clone(), Byte())
                If bytes.Length <> 8 Then Return Convert.ToBase64String(bytes)
                ' Reversing turns the big-endian bytes into the order BitConverter reads on
                ' little-endian machines, so 00 00 00 00 00 00 07 D1 becomes "2001"; FromText
                ' turns that number back into the same bytes.
                Array.Reverse(bytes)
                Return BitConverter.ToUInt64(bytes, 0).ToString(CultureInfo.InvariantCulture)
            End If
            ' A fixed invariant format keeps the text independent of the server's culture, and
            ' Convert.ChangeType in FromText reads it back.
            If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromText(ByVal text As String, ByVal type As Type) As Object
            If text Is Nothing Then Return DBNull.Value
            If type Is GetType(Byte()) Then
                Dim number As ULong
                ' NumberStyles.None accepts digits only, so text holding a number goes back to 8
                ' big-endian bytes, while any other text is taken as Base64.
                If Not ULong.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, number) Then Return Convert.FromBase64String(text)
                Dim bytes As Byte() = BitConverter.GetBytes(number)
                Array.Reverse(bytes)
                Return bytes
            End If
            Return Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
