' Stand-in for Microsoft.Office.Interop.Excel (no Office or COM here): the Application,
' Workbooks, Workbook, Worksheet and Range that fNode uses, reading .xlsx through ExcelDataReader.
Imports System.IO
Imports ExcelDataReader

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook
            Using stream As New FileStream(Filename, FileMode.Open, FileAccess.Read), reader As IExcelDataReader = ExcelReaderFactory.CreateOpenXmlReader(stream)
                Do
                    Dim sheet As New Worksheet With {.Name = reader.Name}
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        sheet.Rows.Add(row)
                    End While
                    book.Sheets.Add(sheet)
                Loop While reader.NextResult()
            End Using
            Return book
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Sheets As New List(Of Worksheet)

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Public Property Name As String
        Friend ReadOnly Rows As New List(Of Object())

        'A cell such as "A1"
        Public ReadOnly Property Range(Cell1 As String) As Range
            Get
                Dim m = System.Text.RegularExpressions.Regex.Match(Cell1.ToUpper(), "^([A-Z]+)(\d+)$")
                Dim col As Integer = 0
                For Each c As Char In m.Groups(1).Value
                    col = col * 26 + Asc(c) - 64
                Next
                Dim r As Integer = CInt(m.Groups(2).Value) - 1
                Dim cell As New Range
                If r < Rows.Count AndAlso col <= Rows(r).Length Then cell.Value = Rows(r)(col - 1)
                Return cell
            End Get
        End Property
    End Class

    Public Class Range
        Public Property Value As Object

        Public ReadOnly Property Text As String
            Get
                Return If(Value Is Nothing, "", Value.ToString())
            End Get
        End Property
    End Class

End Namespace
