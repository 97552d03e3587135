Imports Npgsql
''' <summary>
''' STAND-IN for the commercial PostgreSQL provider that the project imports (no registry serves
''' it): only the connection, transaction and command that DBConnection uses, each handing on to
''' the Npgsql package.
''' </summary>
Public Class PgSqlConnection
    Implements IDisposable
    Friend ReadOnly Inner As NpgsqlConnection

    Public Sub New(ByVal ConnectionString As String)
        Inner = New NpgsqlConnection(ConnectionString)
    End Sub

    Public ReadOnly Property State() As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Function BeginTransaction() As PgSqlTransaction
        Return New PgSqlTransaction(Me, Inner.BeginTransaction())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class PgSqlTransaction
    Friend ReadOnly Inner As NpgsqlTransaction
    Dim _Connection As PgSqlConnection

    Friend Sub New(ByVal Connection As PgSqlConnection, ByVal Transaction As NpgsqlTransaction)
        _Connection = Connection
        Inner = Transaction
    End Sub

    Public ReadOnly Property Connection() As PgSqlConnection
        Get
            Return _Connection
        End Get
    End Property

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Rollback()
        Inner.Rollback()
    End Sub
End Class

''' <summary>
''' Values are bound to $1, $2 ... in the order they are added.
''' </summary>
Public Class PgSqlCommand
    Implements IDisposable
    Dim _Command As NpgsqlCommand

    Public Sub New(ByVal CommandText As String, ByVal Connection As PgSqlConnection, Optional ByVal Transaction As PgSqlTransaction = Nothing)
        _Command = New NpgsqlCommand(CommandText, Connection.Inner, Transaction?.Inner)
    End Sub

    Public Sub AddParameter(ByVal Value As Object)
        _Command.Parameters.Add(New NpgsqlParameter With {.Value = If(Value, DBNull.Value)})
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return _Command.ExecuteNonQuery()
    End Function

    Public Function ExecuteReader() As IDataReader
        Return _Command.ExecuteReader()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Command.Dispose()
    End Sub
End Class
