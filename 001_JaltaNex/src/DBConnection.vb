Imports Devart.Data.PostgreSql
''' <summary>
''' The project's database access on PostgreSQL. The connection string comes from the setting
''' JALTANEX_CONNECTION, which points at this machine by default. Values of new SQL go in the last
''' optional argument and are bound to $1, $2 ... in order.
''' </summary>
Public Class DBConnection
    Dim _Conn As PgSqlConnection

    Public Sub New()
        _Conn = New PgSqlConnection(If(Environment.GetEnvironmentVariable("JALTANEX_CONNECTION"), "Host=127.0.0.1;Port=5432;Database=jaltanex;Username=jaltanex;Password=jaltanex"))
        _Conn.Open()
    End Sub

    Public ReadOnly Property Conn() As PgSqlConnection
        Get
            Return _Conn
        End Get
    End Property

    ''' <summary>
    ''' A transaction is begun on Conn when bTransBegin is set and none is passed in.
    ''' </summary>
    Private Function NewCommand(ByVal strQuery As String, ByVal objConnection As PgSqlConnection, ByRef objTransaction As PgSqlTransaction, ByVal bTransBegin As Boolean, ByVal Parameters As Object()) As PgSqlCommand
        If bTransBegin And objTransaction Is Nothing Then objTransaction = objConnection.BeginTransaction()
        Dim objCommand As New PgSqlCommand(strQuery, If(objTransaction?.Connection, objConnection), objTransaction)
        If Parameters IsNot Nothing Then
            For Each objValue As Object In Parameters
                objCommand.AddParameter(objValue)
            Next
        End If
        Return objCommand
    End Function

    Public Function ReturnDataTable(ByVal strQuery As String, Optional ByVal objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False, Optional ByVal Parameters As Object() = Nothing) As DataTable
        Dim dt As New DataTable
        Using objCommand As PgSqlCommand = NewCommand(strQuery, _Conn, objTransaction, bTransBegin, Parameters)
            Call New PgSqlDataAdapter(objCommand).Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The first row, or Nothing when there is none.
    ''' </summary>
    Public Function ReturnRecord(ByVal strQuery As String, Optional ByVal objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False, Optional ByVal Parameters As Object() = Nothing) As DataRow
        Dim dt As DataTable = ReturnDataTable(strQuery, objTransaction, bTransBegin, Parameters)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' The first cell converted to the type; 0, False or "" when there is no row or it is null.
    ''' </summary>
    Public Function ReturnData(ByVal strQuery As String, ByVal ReturnType As Type, Optional ByRef objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False, Optional ByVal Parameters As Object() = Nothing) As Object
        If bTransBegin And objTransaction Is Nothing Then objTransaction = _Conn.BeginTransaction()
        Dim objRow As DataRow = ReturnRecord(strQuery, objTransaction, False, Parameters)
        Return CheckNull(If(objRow Is Nothing, Nothing, objRow(0)), ReturnType)
    End Function

    Public Function ExecuteQuery(ByVal strQuery As String, ByVal objConnection As PgSqlConnection, ByVal objTransaction As PgSqlTransaction, ByVal bTransBegin As Boolean, Optional ByVal Parameters As Object() = Nothing) As Integer
        Using objCommand As PgSqlCommand = NewCommand(strQuery, objConnection, objTransaction, bTransBegin, Parameters)
            Return objCommand.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' A PostgreSQL date literal such as '2024-04-10', or '2024-04-10 14:30:00' with the time.
    ''' </summary>
    Public Function FormatMyDate(ByVal dat As Date, ByVal bQuote As Boolean, Optional ByVal bWithTime As Boolean = False) As String
        Dim strDate As String = Format(dat, IIf(bWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"))
        Return IIf(bQuote, "'" & strDate & "'", strDate)
    End Function

    ''' <summary>
    ''' The value converted to the type; a null gives 0, False or "" (Nothing with bNullAsNothing).
    ''' </summary>
    Public Function CheckNull(ByVal objValue As Object, ByVal ValueType As Type, Optional ByVal bNullAsNothing As Boolean = False) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) Then
            If bNullAsNothing Then Return Nothing
            If ValueType Is GetType(String) Then Return ""
            Return Activator.CreateInstance(ValueType)
        End If
        Return CTypeDynamic(objValue, ValueType)
    End Function

    Public Function GetERPSettingValue(ByVal SettingID As Integer) As Object
        Return ReturnData("SELECT settingvalue FROM comn_erpsettings WHERE settingid=$1", GetType(String), Nothing, False, {SettingID})
    End Function
End Class
