Imports System.Net.Http
Imports System.Text
Imports System.Xml
''' <summary>
''' The client that every message goes through: it holds the company, the destination "host:port"
''' and the error list of the object that uses it, builds the import envelope, posts the message
''' over HTTP and keeps the message, the response and the result of the last send.
''' </summary>
Public Class Tally
    Private Shared _Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}

    Dim _CompanyName As String = ""
    ''' <summary>
    ''' The destination "host:port"; Tally_Destination is the same value.
    ''' </summary>
    Public _Dest_Address As String = "127.0.0.1:9000"
    ''' <summary>
    ''' From 3 on, the messages take the GST layout of the newer versions.
    ''' </summary>
    Public _TallyVersion As Decimal = 0

    Dim _ErrorList As New SortedDictionary(Of Integer, String)
    Dim _ErrorDetail As String = ""
    Dim _LastXML As String = ""
    Dim _LastResponse As String = ""
    Dim _LastResult As TallyResult = TallyResult.Ignored

    Public Sub New()
    End Sub

    Public Sub New(ByVal sCompany_Name As String, ByVal IP_Port As String)
        _CompanyName = sCompany_Name
        _Dest_Address = IP_Port
    End Sub

    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal value As String)
            _CompanyName = value
        End Set
    End Property

    Public Property Tally_Destination() As String
        Get
            Return _Dest_Address
        End Get
        Set(ByVal value As String)
            _Dest_Address = value
        End Set
    End Property

#Region "Text"
    ''' <summary>
    ''' Escapes the text for the message. Nothing stays Nothing.
    ''' </summary>
    Public Function ConvXML(ByVal Text As String) As String
        If Text Is Nothing Then Return Nothing
        Return Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

    Public Function ReverseConvXML(ByVal Text As String) As String
        If Text Is Nothing Then Return Nothing
        Return Text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
    End Function

    Public Function IsNotEmpty(ByVal Text As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Text)
    End Function

    Public Function IsNotEmpty(ByVal Value As Date) As Boolean
        Return Value <> Nothing
    End Function
#End Region

#Region "Error list"
    Public Sub AddErrorToList(ByVal ErrorCode As Integer, ByVal ErrorText As String)
        _ErrorList(ErrorCode) = ErrorText
    End Sub

    Public Sub RemoveErrorFromList(ByVal ErrorCode As Integer)
        _ErrorList.Remove(ErrorCode)
    End Sub

    ''' <summary>
    ''' True when errors are listed: the message must not be sent, and GetErrorDetail gives the
    ''' text followed by each listed error.
    ''' </summary>
    Public Function ContainsError(ByVal ErrorText As String) As Boolean
        If _ErrorList.Count = 0 Then Return False
        _ErrorDetail = ErrorText & vbCrLf & String.Join(vbCrLf, _ErrorList.Values)
        _LastResult = TallyResult.Error
        Return True
    End Function
#End Region

#Region "Envelope"
    Public Function StartXML(ByVal BookName As String, ByVal Report As ReportType) As String
        Dim sXML As String = "<ENVELOPE>" & vbCrLf
        sXML = sXML & "<HEADER>" & vbCrLf & "<TALLYREQUEST>Import Data</TALLYREQUEST>" & vbCrLf & "</HEADER>" & vbCrLf
        sXML = sXML & "<BODY>" & vbCrLf & "<IMPORTDATA>" & vbCrLf & "<REQUESTDESC>" & vbCrLf
        sXML = sXML & "<REPORTNAME>" & Report.ToString.Replace("_", " ") & "</REPORTNAME>" & vbCrLf
        sXML = sXML & "<STATICVARIABLES>" & vbCrLf & "<SVCURRENTCOMPANY>" & ConvXML(BookName) & "</SVCURRENTCOMPANY>" & vbCrLf & "</STATICVARIABLES>" & vbCrLf
        sXML = sXML & "</REQUESTDESC>" & vbCrLf & "<REQUESTDATA>" & vbCrLf
        sXML = sXML & "<TALLYMESSAGE xmlns:UDF=""TallyUDF"">" & vbCrLf
        Return sXML
    End Function

    Public Function StartXML(ByVal Report As ReportType) As String
        Return StartXML(_CompanyName, Report)
    End Function

    Public Function EndXML() As String
        Return "</TALLYMESSAGE>" & vbCrLf & "</REQUESTDATA>" & vbCrLf & "</IMPORTDATA>" & vbCrLf & "</BODY>" & vbCrLf & "</ENVELOPE>" & vbCrLf
    End Function

    ''' <summary>
    ''' A UDF list fragment: the tag is the upper-case name, and each value is escaped.
    ''' </summary>
    Public Function CreateUDF_Case(ByVal UDFName As String, ByVal DType As String, ByVal Value As String) As String
        Return CreateUDF_Case(UDFName, DType, New List(Of String) From {Value})
    End Function

    Public Function CreateUDF_Case(ByVal UDFName As String, ByVal DType As String, ByVal Values As List(Of String)) As String
        Dim sTag As String = "UDF:" & UDFName.ToUpper.Replace(" ", "")
        Dim sXML As String = "<" & sTag & ".LIST DESC=""`" & ConvXML(UDFName) & "`"" ISLIST=""YES"" TYPE=""" & DType & """>" & vbCrLf
        For Each sValue As String In Values
            sXML = sXML & "<" & sTag & " DESC=""`" & ConvXML(UDFName) & "`"">" & ConvXML(sValue) & "</" & sTag & ">" & vbCrLf
        Next
        Return sXML & "</" & sTag & ".LIST>" & vbCrLf
    End Function
#End Region

#Region "Send"
    ''' <summary>
    ''' Posts the message to http://Destination. IsMaster and MasterId name the object in the
    ''' error detail; KeepXML and KeepResponse keep the message and the response for GetLastXML and
    ''' GetLastResponse; with RaiseError a failed post throws instead of being kept as the result.
    ''' </summary>
    Public Sub SendToTally(ByVal XMLString As String, ByVal Destination As String, Optional ByVal IsMaster As Boolean = True, Optional ByVal MasterId As Integer = 0,
                           Optional ByVal KeepXML As Boolean = True, Optional ByVal KeepResponse As Boolean = True, Optional ByVal RaiseError As Boolean = False)
        Dim sResponse As String
        If KeepXML Then _LastXML = XMLString
        Try
            Dim sURL As String = IIf(Destination.StartsWith("http"), Destination, "http://" & Destination)
            Using objContent As New StringContent(XMLString, Encoding.UTF8, "text/xml")
                sResponse = _Client.PostAsync(sURL, objContent).Result.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
            End Using
        Catch ex As Exception
            If RaiseError Then Throw
            _LastResult = TallyResult.Exception
            _ErrorDetail = "Destination " & Destination & ": " & If(ex.InnerException, ex).Message
            If KeepResponse Then _LastResponse = ""
            Exit Sub
        End Try
        If KeepResponse Then _LastResponse = sResponse
        ReadResponse(sResponse, IIf(IsMaster, "Master", "Voucher") & IIf(MasterId > 0, " " & MasterId, ""))
    End Sub

    Private Sub ReadResponse(ByVal sResponse As String, ByVal sObject As String)
        Dim objDoc As New XmlDocument
        Try
            objDoc.LoadXml(sResponse)
        Catch ex As XmlException
            _LastResult = TallyResult.Error
            _ErrorDetail = sObject & ": the response can not be read."
            Exit Sub
        End Try
        Dim iCreated As Integer = Count(objDoc, "CREATED")
        Dim iAltered As Integer = Count(objDoc, "ALTERED") + Count(objDoc, "DELETED") + Count(objDoc, "CANCELLED")
        Dim objLineErrors As XmlNodeList = objDoc.GetElementsByTagName("LINEERROR")
        _ErrorDetail = ""
        For Each objNode As XmlNode In objLineErrors
            _ErrorDetail = _ErrorDetail & sObject & ": " & objNode.InnerText & vbCrLf
        Next
        If objLineErrors.Count > 0 Then
            _LastResult = IIf(iCreated + iAltered > 0, TallyResult.CombinedF, TallyResult.LineError)
        ElseIf Count(objDoc, "ERRORS") > 0 Or Count(objDoc, "EXCEPTIONS") > 0 Then
            _LastResult = TallyResult.Error
            _ErrorDetail = sObject & ": the server reported an error."
        ElseIf iCreated > 0 And iAltered > 0 Then
            _LastResult = TallyResult.Combined
        ElseIf iCreated > 0 Then
            _LastResult = TallyResult.Create
        ElseIf iAltered > 0 Then
            _LastResult = TallyResult.Alter
        Else
            _LastResult = TallyResult.Ignored
        End If
    End Sub

    Private Function Count(ByVal objDoc As XmlDocument, ByVal sTag As String) As Integer
        Dim objNodes As XmlNodeList = objDoc.GetElementsByTagName(sTag)
        If objNodes.Count = 0 Then Return 0
        Return Val(objNodes(0).InnerText)
    End Function

    Public Function GetLastXML() As String
        Return _LastXML
    End Function

    Public Function GetLastResponse() As String
        Return _LastResponse
    End Function

    Public Function GetResult() As TallyResult
        Return _LastResult
    End Function

    Public Function GetErrorDetail() As String
        Return _ErrorDetail
    End Function
#End Region

End Class
