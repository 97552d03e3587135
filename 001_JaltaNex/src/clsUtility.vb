''' <summary>
''' The base of the portal's document classes. ShowExceptionERP keeps the message that stopped an
''' import, so the caller can read why.
''' </summary>
Public Class clsUtility
    Dim _ExceptionMessage As String = ""

    Public ReadOnly Property ExceptionMessage() As String
        Get
            Return _ExceptionMessage
        End Get
    End Property

    Public Sub ShowExceptionERP(ByVal Message As String)
        _ExceptionMessage = Message
    End Sub
End Class
