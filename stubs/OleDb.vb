' Stand-in for the ACE OLE DB provider: Mono's System.Data.OleDb is not implemented.
' These types, compiled into the program, win over System.Data's. They read the sheet
' named in "Select * FROM [Name$]" of the workbook named by Data Source, its first row
' as column names, through the Excel stand-in's reader.
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Source As String

        Public Sub New(connectionString As String)
            Source = Regex.Match(connectionString, "Data Source='?([^';]*)").Groups(1).Value
        End Sub

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        ReadOnly CommandText As String
        ReadOnly Connection As OleDbConnection

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim sheetName As String = Regex.Match(CommandText, "\[(.*)\$\]").Groups(1).Value
            Dim book = New Microsoft.Office.Interop.Excel.Application().Workbooks.Open(Connection.Source)
            Dim sheet = book.Sheets.Find(Function(s) s.Name = sheetName)
            Dim t As New DataTable
            For Each name As Object In sheet.Rows(0)
                t.Columns.Add(CStr(name), GetType(Object))
            Next
            For Each row As Object() In sheet.Rows.Skip(1)
                t.Rows.Add(row)
            Next
            Return New OleDbDataReader(t)
        End Function

        Public Sub Cancel()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    'A data reader over the sheet's rows
    Public Class OleDbDataReader
        Inherits Common.DbDataReader
        ReadOnly r As DataTableReader

        Public Sub New(table As DataTable)
            r = table.CreateDataReader()
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return r.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return r.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return r.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property
        Public Default Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return r(ordinal)
            End Get
        End Property
        Public Default Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return r(name)
            End Get
        End Property
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return r.GetBoolean(ordinal)
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return r.GetByte(ordinal)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return r.GetChar(ordinal)
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return r.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return r.GetDateTime(ordinal)
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return r.GetDecimal(ordinal)
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return r.GetDouble(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return r.GetEnumerator()
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return r.GetFieldType(ordinal)
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return r.GetFloat(ordinal)
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return r.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return r.GetInt16(ordinal)
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return r.GetInt32(ordinal)
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return r.GetInt64(ordinal)
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return r.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return r.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return r.GetString(ordinal)
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return r.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(values As Object()) As Integer
            Return r.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return r.IsDBNull(ordinal)
        End Function
        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function
        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function
    End Class

End Namespace
