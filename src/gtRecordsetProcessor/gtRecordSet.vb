Imports System.Xml.Serialization

Namespace gtRecordsetProcessor

    ''' <summary>
    ''' Table rows as they travel between the databases and the devices: the column names, the key
    ''' column(s) (comma-separated), the timestamp column and every value as text. A NULL value is
    ''' written as xsi:nil, apart from an empty string.
    ''' </summary>
    Public Class gtRecordSet
        <XmlArray("columns")>
        <XmlArrayItem("column")>
        Public Property ColumnNames As New List(Of String)
        <XmlElement("keys")>
        Public Property Keys As String
        <XmlElement("timeStampName")>
        Public Property TimeStampName As String
        <XmlArray("rows")>
        <XmlArrayItem("row")>
        Public Property RowList As New List(Of gtRow)
    End Class

    Public Class gtRow
        <XmlArray("values")>
        <XmlArrayItem("value", IsNullable:=True)>
        Public Property Values As New List(Of String)
    End Class

    ''' <summary>
    ''' What became of one uploaded row.
    ''' </summary>
    Public Class gtRowStatus
        Public Property Status As String
        Public Property ErrorMessage As String
        Public Property IsError As Boolean
        Public Property RowValues As String
    End Class

    Public Class RecordsetStatusList
        Public Property RowList As New List(Of gtRowStatus)

        Public ReadOnly Property Count As Integer
            Get
                Return RowList.Count
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return String.Join(Environment.NewLine, RowList.Select(Function(r) r.ErrorMessage & " " & r.RowValues))
            End Get
        End Property
    End Class

End Namespace
