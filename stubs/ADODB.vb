' Stand-in for ADODB (no COM here): the Connection, Recordset, Fields, Field and Command
' that FunctionBAS and fNode use, handing on to System.Data.SqlClient.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Public Property CommandTimeout As Integer
        Public Property ConnectionTimeout As Integer
        Friend Sql As SqlConnection

        Public Sub Open()
            'The OLE DB provider key means nothing to SqlClient
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            b.Remove("Provider")
            Sql = New SqlConnection(b.ConnectionString)
            Sql.Open()
        End Sub

        Public Sub Close()
            Sql.Close()
        End Sub
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Field
        Friend Owner As Recordset
        Friend Index As Integer

        Public ReadOnly Property Name As String
            Get
                Return Owner.Table.Columns(Index).ColumnName
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return Owner.Table.Rows(Owner.Position)(Index)
            End Get
        End Property
    End Class

    Public Class Fields
        Friend Owner As Recordset

        Public ReadOnly Property Count As Integer
            Get
                Return Owner.Table.Columns.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then Index = Owner.Table.Columns(CStr(Index)).Ordinal
                Return New Field With {.Owner = Owner, .Index = CInt(Index)}
            End Get
        End Property
    End Class

    Public Class Recordset
        Public Property ActiveConnection As Connection
        Public Property CursorType As CursorTypeEnum
        Public Property LockType As LockTypeEnum
        Friend Table As DataTable
        Friend Position As Integer

        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As Object = Nothing, Optional LockType As Object = Nothing, Optional Options As Integer = -1)
            Dim t As New DataTable
            Using cmd As New SqlCommand(CStr(Source), Me.ActiveConnection.Sql)
                cmd.CommandTimeout = Me.ActiveConnection.CommandTimeout
                Using a As New SqlDataAdapter(cmd)
                    a.Fill(t)
                End Using
            End Using
            Table = t
            Position = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields With {.Owner = Me}
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub Close()
            Table = Nothing
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandTimeout As Integer
        Public Property CommandText As String

        Public Sub Execute()
            Using cmd As New SqlCommand(CommandText, ActiveConnection.Sql)
                cmd.CommandTimeout = CommandTimeout
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Cancel()
        End Sub
    End Class

End Namespace
