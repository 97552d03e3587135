Imports Npgsql
''' <summary>
''' STAND-IN for the commercial PostgreSQL provider that the project imports (no registry serves
''' it): only the connection, transaction and command that DBConnection uses, each handing on to
''' the Npgsql package.
''' </summary>
Public Class PgSqlConnection
    Friend ReadOnly Inner As NpgsqlConnection

    Public Sub New(ByVal ConnectionString As String)
        Inner = New NpgsqlConnection(ConnectionString)
    End Sub

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Function BeginTransaction() As PgSqlTransaction
        Return New PgSqlTransaction(Me, Inner.BeginTransaction())
    End Function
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
    Friend ReadOnly Inner As NpgsqlCommand

    Public Sub New(ByVal CommandText As String, ByVal Connection As PgSqlConnection, Optional ByVal Transaction As PgSqlTransaction = Nothing)
        Inner = New NpgsqlCommand(CommandText, Connection.Inner, Transaction?.Inner)
    End Sub

    Public Sub AddParameter(ByVal Value As Object)
        Inner.Parameters.Add(New NpgsqlParameter With {.Value = If(Value, DBNull.Value)})
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

''' <summary>
''' Fills a table from the command's rows; a date comes as a Date, as the replaced provider gives it.
''' </summary>
Public Class PgSqlDataAdapter
    Dim _Command As PgSqlCommand

    Public Sub New(ByVal SelectCommand As PgSqlCommand)
        _Command = SelectCommand
    End Sub

    Public Function Fill(ByVal dt As DataTable) As Integer
        Using objReader As NpgsqlDataReader = _Command.Inner.ExecuteReader()
            For i As Integer = 0 To objReader.FieldCount - 1
                Dim sName As String = objReader.GetName(i)
                If dt.Columns.Contains(sName) Then sName = sName & i
                dt.Columns.Add(sName, If(objReader.GetFieldType(i) Is GetType(DateOnly), GetType(Date), objReader.GetFieldType(i)))
            Next
            Dim objValues(objReader.FieldCount - 1) As Object
            While objReader.Read()
                For i As Integer = 0 To objReader.FieldCount - 1
                    If objReader.IsDBNull(i) Then
                        objValues(i) = DBNull.Value
                    ElseIf dt.Columns(i).DataType Is GetType(Date) Then
                        objValues(i) = objReader.GetDateTime(i)
                    Else
                        objValues(i) = objReader.GetValue(i)
                    End If
                Next
                dt.Rows.Add(objValues)
            End While
        End Using
        dt.AcceptChanges()
        Return dt.Rows.Count
    End Function
End Class
