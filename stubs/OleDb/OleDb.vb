' Stand-in for SQL Server's OLE DB provider: the few System.Data.OleDb members the site calls,
' handed on to SQLite through Mono.Data.Sqlite. "?" parameters bind by position, as in OLE DB.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ConnectionString As String)
            ' The real OleDbConnection reads the Provider keyword to choose an OLE DB provider;
            ' here it is removed and the rest of the string goes straight to SQLite.
            Connection = New SqliteConnection(Regex.Replace(ConnectionString, "Provider=[^;]*;?", "", RegexOptions.IgnoreCase))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Command As SqliteCommand

        Public Sub New(SQL As String, Connection As OleDbConnection)
            Command = New SqliteCommand(SQL, Connection.Connection)
        End Sub

        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                ' Each read returns a new wrapper over the same SQLite parameters, unlike the real
                ' command, which keeps one collection.
                Return New OleDbParameterCollection(Command)
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly Command As SqliteCommand

        Friend Sub New(Command As SqliteCommand)
            Me.Command = Command
        End Sub

        ' The name is left off: SQLite then binds the parameter to the next "?".
        Public Sub AddWithValue(ParameterName As String, Value As Object)
            Command.Parameters.Add(New SqliteParameter With {.Value = Value})
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(Reader As SqliteDataReader)
            Me.Reader = Reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Reader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(Name As String) As Object
            Get
                Return Reader(Name)
            End Get
        End Property

        Public Function GetName(Ordinal As Integer) As String
            Return Reader.GetName(Ordinal)
        End Function

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
