' Answer builds each reply while holding a lock on the store, and every object it creates takes
' the next id from one counter. The reply carries the counts that Tally.ReadResponse reads, with
' ERRORS equal to the number of LINEERROR elements. So a single rejected object makes the whole
' reply read as LineError, or as CombinedF when anything was also created, altered, deleted or
' cancelled.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
''' <summary>
''' STAND-IN for the accounting server's XML import over HTTP (a whole host program, not rebuilt
''' here). It listens on 127.0.0.1 (port from the first argument, default 9000), reads each posted
''' ENVELOPE and answers with a RESPONSE worked out from it: each object of TALLYMESSAGE is created,
''' altered, deleted or cancelled in an in-memory store kept per company, and a malformed message,
''' an object with no name, a Create of a name it holds or an Alter/Delete/Cancel of one it does
''' not hold is answered with a LINEERROR.
''' </summary>
Public Class TallyServer
    Private ReadOnly _Objects As New Dictionary(Of String, Integer)
    Private _LastId As Integer = 0

    Public Shared Sub Main(ByVal args() As String)
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 9000)
        Start(iPort)
        Console.WriteLine("Stand-in accounting server listening on http://127.0.0.1:" & iPort & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts a server with a store of its own and serves it on a background thread.
    ''' </summary>
    Public Shared Function Start(ByVal Port As Integer) As HttpListener
        Dim objServer As New TallyServer
        Dim objListener As New HttpListener
        objListener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        objListener.Start()
        Dim objThread As New Thread(Sub() objServer.Serve(objListener)) With {.IsBackground = True}
        objThread.Start()
        Return objListener
    End Function

    Private Sub Serve(ByVal objListener As HttpListener)
        While objListener.IsListening
            Dim objContext As HttpListenerContext
            Try
                objContext = objListener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim sBody As String = New StreamReader(objContext.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim bAnswer() As Byte = Encoding.UTF8.GetBytes(Answer(sBody))
            objContext.Response.ContentType = "text/xml; charset=utf-8"
            objContext.Response.OutputStream.Write(bAnswer, 0, bAnswer.Length)
            objContext.Response.Close()
        End While
    End Sub

    Public Function Answer(ByVal sEnvelope As String) As String
        Dim iCreated, iAltered, iDeleted, iCancelled, iLastMId, iLastVchId As Integer
        Dim objErrors As New List(Of String)
        Dim objDoc As New XmlDocument
        SyncLock _Objects
            Try
                objDoc.LoadXml(sEnvelope)
            Catch ex As XmlException
                objErrors.Add("Malformed XML: " & ex.Message)
            End Try
            Dim objMessage As XmlNode = objDoc.SelectSingleNode("//TALLYMESSAGE")
            If objErrors.Count = 0 And objMessage Is Nothing Then objErrors.Add("No TALLYMESSAGE in the envelope.")
            Dim sCompany As String = If(objDoc.SelectSingleNode("//SVCURRENTCOMPANY")?.InnerText, "")
            If objMessage IsNot Nothing Then
                For Each objItem As XmlElement In objMessage.ChildNodes.OfType(Of XmlElement)()
                    Dim sType As String = objItem.Name
                    Dim sAction As String = If(objItem.GetAttribute("ACTION"), "").ToLower
                    Dim sName As String = objItem.GetAttribute("NAME")
                    If sType = "VOUCHER" Then sName = If(objItem.SelectSingleNode("VOUCHERNUMBER")?.InnerText, "")
                    Dim iId As Integer = If(objItem.GetAttribute("TagName") = "MasterId", Val(objItem.GetAttribute("TagValue")), 0)
                    Dim sPrefix As String = sCompany.ToLower & "|" & sType & "|"
                    Dim sKey As String = Nothing
                    If iId > 0 Then
                        sKey = _Objects.Where(Function(p) p.Value = iId And p.Key.StartsWith(sPrefix)).Select(Function(p) p.Key).FirstOrDefault
                    ElseIf _Objects.ContainsKey(sPrefix & sName.ToLower) Then
                        sKey = sPrefix & sName.ToLower
                    End If
                    If sName.Trim = "" And (sAction = "create" Or iId = 0) Then
                        objErrors.Add(sType & ": the object has no name.")
                    ElseIf sAction = "create" Then
                        If _Objects.ContainsKey(sPrefix & sName.ToLower) Then
                            objErrors.Add(sType & " '" & sName & "' already exists.")
                        Else
                            _LastId += 1
                            _Objects(sPrefix & sName.ToLower) = _LastId
                            iCreated += 1
                            If sType = "VOUCHER" Then iLastVchId = _LastId Else iLastMId = _LastId
                        End If
                    ElseIf sKey Is Nothing Then
                        objErrors.Add(sType & " '" & If(iId > 0, "id " & iId, sName) & "' does not exist.")
                    ElseIf sAction = "alter" Then
                        Dim iOldId As Integer = _Objects(sKey)
                        _Objects.Remove(sKey)
                        _Objects(sPrefix & If(sName.Trim = "", sKey.Substring(sPrefix.Length), sName.ToLower)) = iOldId
                        iAltered += 1
                    ElseIf sAction = "delete" Then
                        _Objects.Remove(sKey)
                        iDeleted += 1
                    ElseIf sAction = "cancel" Then
                        iCancelled += 1
                    Else
                        objErrors.Add(sType & ": unknown action '" & sAction & "'.")
                    End If
                Next
            End If
        End SyncLock
        Dim sXML As New StringBuilder("<RESPONSE>")
        sXML.Append("<CREATED>" & iCreated & "</CREATED><ALTERED>" & iAltered & "</ALTERED><DELETED>" & iDeleted & "</DELETED>")
        sXML.Append("<LASTVCHID>" & iLastVchId & "</LASTVCHID><LASTMID>" & iLastMId & "</LASTMID><COMBINED>0</COMBINED><IGNORED>0</IGNORED>")
        sXML.Append("<ERRORS>" & objErrors.Count & "</ERRORS><CANCELLED>" & iCancelled & "</CANCELLED>")
        For Each sError As String In objErrors
            sXML.Append("<LINEERROR>" & System.Security.SecurityElement.Escape(sError) & "</LINEERROR>")
        Next
        Return sXML.Append("</RESPONSE>").ToString
    End Function
End Class
