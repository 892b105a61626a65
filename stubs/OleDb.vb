' Stand-in for the OLE DB provider, which Mono lacks: it hands on to Mono.Data.Sqlite.
' The connection string's Data Source is the SQLite file; values bind by position to the
' "?" markers, their names ignored, as OLE DB does.
Imports Mono.Data.Sqlite

Namespace OleDbStandIn
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Conn As SqliteConnection

        Public Sub New(ConnString As String)
            Conn = New SqliteConnection(ConnString)
        End Sub

        Public Sub Open()
            Conn.Open()
        End Sub

        ''' <summary>Inside a TransactionScope the connection stays open with its transaction, as a
        ''' pooled provider connection does: Mono's enlistment fails on a closed connection.</summary>
        Public Sub Close()
            If Transactions.Transaction.Current Is Nothing Then Conn.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public Property CommandType As CommandType
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Using cmd As New SqliteCommand(CommandText, Connection.Conn)
                For Each Value In Parameters
                    cmd.Parameters.Add(New SqliteParameter With {.Value = Value})
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)
        Public Sub AddWithValue(Name As String, Value As Object)
            Add(Value)
        End Sub
    End Class
End Namespace
