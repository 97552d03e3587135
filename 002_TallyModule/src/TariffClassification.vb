''' <summary>
''' Holds the fields of a tariff classification master and turns them into an XML request that a
''' Tally object sends. String setters run each value through _TM.ConvXML when it is assigned, so
''' whichever Tally object sits in _TM at that moment does the conversion, and getters return the
''' converted text unchanged. The three-argument constructor installs its Tally before setting the
''' name, while the two-argument one relies on the instance built by the field initializer.
''' Replacing ObjTally later does not re-convert values already stored. CreateXML wraps the master
''' between _TM.StartXML and _TM.EndXML, writing optional elements only for properties that were
''' assigned. Create sends that text together with MasterId, and Action and MasterId together decide
''' whether the request names an existing master.
''' </summary>
Public Class TariffClassification
    Private _HSN As String = Nothing
    Private _ScheduleNo As String = Nothing
    Private _ScheduleSNO As String = Nothing
    Private _UsedFor As TariffUsedFor = TariffUsedFor.Excise
    Private _CommodityCode As String = Nothing
    Private _Notes As String = Nothing
    Private _TariffName As String = Nothing

    Private _Alias As New List(Of String)

    Private _TM As Tally = New Tally("Demo Company", "127.0.0.1:9000")
    Private _MasterId As Integer = 0
    Private _ActionType As TallyAction = TallyAction.Create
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

    Public Property ObjTally() As Tally
        Get
            Return _TM
        End Get
        Set(ByVal value As Tally)
            _TM = value
        End Set
    End Property

    Public Property ScheduleNo() As String
        Get
            Return _ScheduleNo
        End Get
        Set(ByVal value As String)
            _ScheduleNo = _TM.ConvXML(value)
        End Set
    End Property

    Public Property UsedFor() As TariffUsedFor
        Get
            Return _UsedFor
        End Get
        Set(ByVal value As TariffUsedFor)
            _UsedFor = value
        End Set
    End Property

    Public Property HSN() As String
        Get
            Return _HSN
        End Get
        Set(ByVal value As String)
            _HSN = _TM.ConvXML(value)
        End Set
    End Property

    Public Property Schedule_SNO() As String
        Get
            Return _ScheduleSNO
        End Get
        Set(ByVal value As String)
            _ScheduleSNO = _TM.ConvXML(value)
        End Set
    End Property

    Public Property CommodityCode() As String
        Get
            Return _CommodityCode
        End Get
        Set(value As String)
            _CommodityCode = _TM.ConvXML(value)
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            _Notes = _TM.ConvXML(value)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _TariffName
        End Get
        Set(value As String)
            _TariffName = _TM.ConvXML(value)
        End Set
    End Property

    Public Property Addl_Name() As List(Of String)
        Get
            Return _Alias
        End Get
        Set(value As List(Of String))
            _Alias = value
        End Set
    End Property

    Public Sub New(ByVal TariffName As String, ByVal Used_For As TariffUsedFor)
        Name = TariffName
        UsedFor = Used_For
    End Sub
    Public Sub New(ByVal TM As Tally, ByVal TariffName As String, ByVal Used_For As TariffUsedFor)
        _TM = TM
        Me.Name = TariffName
        UsedFor = Used_For
    End Sub
    Public Sub Create()
        _TM.SendToTally(CreateXML(_TM.CompanyName), _TM._Dest_Address, True, _MasterId)
    End Sub

    Public Function CreateXML(ByVal BookName As String) As String

        Dim Event_string As String = ""

        Event_string = _TM.StartXML(BookName, ReportType.All_Masters)
        Event_string = Event_string & "<TARIFFCLASSIFICATION  "


        If _ActionType = TallyAction.Alter Or _ActionType = TallyAction.Delete Then
            Event_string = Event_string & " TagName=""MasterId""  TagValue=""" & _MasterId & """"
        End If

        Event_string = Event_string & " ACTION=""" & _ActionType.ToString & """ NAME=""" & _TariffName & """ RESERVEDNAME="""">" & vbCrLf

        Event_string = Event_string & "<LANGUAGENAME.LIST>" & vbCrLf
        Event_string = Event_string & "<NAME.LIST>" & vbCrLf
        Event_string = Event_string & "<NAME>" & _TariffName & "</NAME> " & vbCrLf
        Dim itm As String
        If Addl_Name IsNot Nothing Then
            For Each itm In Addl_Name
                Event_string = Event_string & "<NAME>" & _TM.ConvXML(itm) & "</NAME> " & vbCrLf
            Next
        End If
        Event_string = Event_string & "</NAME.LIST>" & vbCrLf
        Event_string = Event_string & "</LANGUAGENAME.LIST>" & vbCrLf

        Event_string = Event_string & "<USEDFOR>" & _UsedFor.ToString() & "</USEDFOR>" & vbCrLf

        If HSN IsNot Nothing Then
            Event_string = Event_string & "<HSN>" & _HSN & "</HSN>" & vbCrLf
        End If
        If Notes IsNot Nothing Then
            Event_string = Event_string & "<NOTE>" & _Notes & "</NOTE>" & vbCrLf
        End If

        If ScheduleNo IsNot Nothing Then
            Event_string = Event_string & "<SCHEDULENUMBER>" & _ScheduleNo & "</SCHEDULENUMBER>" & vbCrLf
        End If

        If Schedule_SNO IsNot Nothing Then
            Event_string = Event_string & "<SCHEDULESERIALNUMBER>" & _ScheduleSNO & "</SCHEDULESERIALNUMBER>" & vbCrLf
        End If

        If CommodityCode IsNot Nothing Then
            Event_string = Event_string & "<VATCOMMODITYCODE>" & _CommodityCode & "</VATCOMMODITYCODE>" & vbCrLf
        End If

        Event_string = Event_string & "</TARIFFCLASSIFICATION>" & vbCrLf

        Event_string = Event_string & _TM.EndXML

        Return Event_string

    End Function

End Class
