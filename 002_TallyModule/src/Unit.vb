' Holds a simple measurement unit and sends it to Tally as an XML master request through a Tally
' object in _TM, which may be shared with other objects. The constructors that take a Tally or
' connection details register two "empty" errors on that Tally up front. The UnitName and
' ShortName setters clear those errors only when they receive a non-empty value, so an object
' whose names were never set still carries them. String setters store text converted by
' _TM.ConvXML, and getters hand it back through _TM.ReverseConvXML. SendXMLQuery builds the
' request and sends it only when _TM.ContainsError reports no error. The GetLastResponse,
' GetLastXML, GetResult and GetErrorDetail functions then read the outcome back from the same
' Tally.
Partial Public Class Unit
    Inherits System.ComponentModel.Component

    Dim _UnitName As String
    Dim _ShortName As String
    Dim _NoOfDecimalPlaces As Integer = 0
    ''' <summary>
    ''' Holds indexes 0 to 2, and only 1 and 2 are filled: each matches the error code registered
    ''' for it on _TM, with 1 for the unit name and 2 for the short name.
    ''' </summary>
    Dim _ErrorMsg(2) As String
    Dim _TM As Tally

    Dim _MasterId As Integer = 0
    Dim _ActionType As TallyAction = TallyAction.Create
    Dim _ApplicableFrom As String
    Private _UQCCode As String = ""
    Public Property MasterId() As Integer
        Get
            Return _MasterId
        End Get
        Set(ByVal value As Integer)
            _MasterId = value
        End Set
    End Property


    Public Property Action() As TallyAction
        Get
            Return _ActionType
        End Get
        Set(ByVal value As TallyAction)
            _ActionType = value
        End Set
    End Property
    ''' <summary>
    ''' This constructor leaves _TM as Nothing and registers no errors, so ObjTally must be assigned
    ''' before any property or method that goes through _TM is used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal TM As Tally)
        ' Passing Nothing falls back to a new default Tally, so _TM is never Nothing after this
        ' constructor.
        If TM IsNot Nothing Then
            _TM = TM
        Else
            _TM = New Tally
        End If
        InitializeErrors()
    End Sub

    Public Sub New(ByVal sCompany_Name As String, ByVal IP_Port As String, ByVal Version As String)
        _TM = New Tally
        With _TM
            .CompanyName = sCompany_Name
            .Tally_Destination = IP_Port
        End With
        InitializeErrors()
    End Sub

    ''' <summary>
    ''' Registering both errors here is what blocks sending a unit whose names were never assigned;
    ''' the setters remove each error only when a valid value arrives.
    ''' </summary>
    Private Sub InitializeErrors()
        _ErrorMsg(1) = "Measurement unit is empty."
        _ErrorMsg(2) = "Short name of unit is empty."
        _TM.AddErrorToList(1, _ErrorMsg(1))
        _TM.AddErrorToList(2, _ErrorMsg(2))
    End Sub

    Public Property UnitName() As String
        Get
            Return _TM.ReverseConvXML(_UnitName)
        End Get
        Set(ByVal Unit As String)
            ' On an empty value the previously stored name is kept, but error 1 is added again, so
            ' the later send is skipped.
            If _TM.IsNotEmpty(Unit) Then
                _UnitName = _TM.ConvXML(Unit)
                _TM.RemoveErrorFromList(1)
            Else
                _TM.AddErrorToList(1, _ErrorMsg(1))
            End If
        End Set
    End Property

    Public Property ShortName() As String
        Get
            Return _TM.ReverseConvXML(_ShortName)
        End Get
        Set(ByVal ShortName As String)
            If _TM.IsNotEmpty(ShortName) Then
                _ShortName = _TM.ConvXML(ShortName)
                _TM.RemoveErrorFromList(2)
            Else
                _TM.AddErrorToList(2, _ErrorMsg(2))
            End If
        End Set
    End Property

    Public Property ApplicableFrom() As Date
        Get
            ' The date is stored as a yyyyMMdd string and parsed back with the invariant culture;
            ' reading it before any assignment throws, because the field is still Nothing.
            Return Date.ParseExact(_ApplicableFrom, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(value As Date)
            _ApplicableFrom = Format(value, "yyyyMMdd")
        End Set
    End Property

    Public Property UQCCode() As String
        Get
            Return _TM.ReverseConvXML(_UQCCode)
        End Get
        Set(value As String)
            _UQCCode = _TM.ConvXML(value)
        End Set
    End Property

    Public Property DecimalPlaces() As Short
        Get
            Return _NoOfDecimalPlaces
        End Get
        Set(ByVal DecimalPlaces As Short)
            _NoOfDecimalPlaces = DecimalPlaces
        End Set
    End Property

    Public Property ObjTally() As Tally
        Get
            Return _TM
        End Get
        Set(ByVal value As Tally)
            _TM = value
        End Set
    End Property

    Public Sub Create()
        SendXMLQuery()
    End Sub
    ''' <summary>
    ''' The Integer argument narrows implicitly to Short in the DecimalPlaces setter, so a value
    ''' outside the Short range raises an overflow exception before anything is sent.
    ''' </summary>
    Public Sub Create(ByVal UnitName As String, ByVal ShortName As String, Optional ByVal DecimalPlaces As Integer = 0)
        Me.UnitName = UnitName
        Me.ShortName = ShortName
        Me.DecimalPlaces = DecimalPlaces
        SendXMLQuery()
    End Sub

    Private Sub SendXMLQuery()

        Dim Event_string As String = ""

        Event_string = Event_string & _TM.StartXML(ReportType.All_Masters)

        Event_string = Event_string & "<UNIT "

        ' Only Alter and Delete carry the MasterId tag, so the existing unit is identified by its
        ' id, while Create requests omit it.
        If _ActionType = TallyAction.Alter Or _ActionType = TallyAction.Delete Then
            Event_string = Event_string & " TagName=""MasterId""  TagValue=""" & _MasterId & """"
        End If

        ' Both the NAME attribute and the NAME element use the short name; the full unit name
        ' travels separately as ORIGINALNAME.
        Event_string = Event_string & " ACTION=""" & _ActionType.ToString & """ NAME=""" & _ShortName & """ RESERVEDNAME="""">" & vbCrLf
        Event_string = Event_string & "<NAME>" & _ShortName & "</NAME>" & vbCrLf
        Event_string = Event_string & "<ISSIMPLEUNIT>Yes</ISSIMPLEUNIT>" & vbCrLf

        ' Len(Trim(Nothing)) is 0 in VB, so an unset unit name simply drops the ORIGINALNAME
        ' element.
        If Len(Trim(_UnitName)) > 0 Then
            Event_string = Event_string & "<ORIGINALNAME>" & _UnitName & "</ORIGINALNAME>" & vbCrLf
        End If

        ' Trim turns the number into text that is never empty, so this element is always written,
        ' for example 0 gives <DECIMALPLACES>0</DECIMALPLACES>.
        If Len(Trim(DecimalPlaces)) > 0 Then
            Event_string = Event_string & "<DECIMALPLACES>" & DecimalPlaces & "</DECIMALPLACES>" & vbCrLf
        End If
        ' The UQC block is written only when the Tally version is 3 or higher and a UQC code was
        ' set; an unset ApplicableFrom produces an empty APPLICABLEFROM element.
        If _TM._TallyVersion >= 3 And _UQCCode <> "" Then
            Event_string = Event_string & "<REPORTINGUQCDETAILS.LIST>"
            Event_string = Event_string & "<APPLICABLEFROM>" & _ApplicableFrom & "</APPLICABLEFROM>"
            Event_string = Event_string & "<REPORTINGUQCNAME>" & _UQCCode & "</REPORTINGUQCNAME>"
            Event_string = Event_string & "</REPORTINGUQCDETAILS.LIST>"
        End If

        Event_string = Event_string & "</UNIT>" & vbCrLf

        Event_string = Event_string & _TM.EndXML

        ' When ContainsError reports an error, nothing is sent and no exception is raised, so the
        ' caller has to check GetErrorDetail or GetResult afterwards.
        If _TM.ContainsError("Measurement unit property contains error.") Then

        Else
            _TM.SendToTally(Event_string, _TM._Dest_Address, , _MasterId)
        End If

    End Sub

    ''' <summary>
    ''' These forward to the shared _TM, so they describe its most recent exchange, which may belong
    ''' to another object using the same Tally.
    ''' </summary>
    Public Function GetLastResponse() As String
        GetLastResponse = _TM.GetLastResponse
    End Function

    Public Function GetLastXML() As String
        GetLastXML = _TM.GetLastXML
    End Function

    Public Function GetResult() As TallyResult
        GetResult = _TM.GetResult
    End Function

    Public Function GetErrorDetail() As String
        GetErrorDetail = _TM.GetErrorDetail
    End Function

End Class
