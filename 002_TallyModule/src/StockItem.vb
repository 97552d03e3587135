' Builds the XML for one stock item master and sends it through a Tally object, with GSTRate and
' GSTRateList producing the GST part nested inside it. StockItem keeps its text fields in the
' ConvXML form from the Tally object and reads them back through ReverseConvXML. As Name, Parent
' and ObjTally are set, it registers or clears numbered errors on that same Tally object. Create,
' SendToMultiAddress and SendToMultiCompany each stop when the Tally object reports an error;
' otherwise they call CreateXML and hand the text to SendToTally. CreateXML copies the Tally
' version into GSTRate, which copies it into each GSTRateList it writes, so that one value decides
' which tag names and duty-head labels appear.
Imports System.Text
''' <summary>
''' Derives from Component so it can be placed in a container; the container and a fresh Tally are
''' made only on the parameterless path through InitializeComponent.
''' </summary>
Public Class StockItem
    Inherits System.ComponentModel.Component
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Indexed by error code: slot n holds the text registered under code n, for n from 1 to 3.
    ''' </summary>
    Private _ErrorMsg(3) As String
    ''' <summary>
    ''' Labels written as COSTINGMETHOD; CreateXML indexes this array by the numeric value of
    ''' _CostMethod, so each CostingMethod member that gets written must have a value from 1 to 9
    ''' matching the label in its slot.
    ''' </summary>
    Private _ArrCostMethod(9) As String
    ''' <summary>
    ''' Labels written as VALUATIONMETHOD, indexed the same way by the numeric value of
    ''' _ValuationMethod, so written members must have values from 1 to 4.
    ''' </summary>
    Private _ArrValueMethod(4) As String

    ''' <summary>
    ''' Holds the ConvXML form of the text; CreateXML writes it without further conversion, while
    ''' the getter undoes it with ReverseConvXML.
    ''' </summary>
    Private _ItemName As String
    Private _ParentName As String
    ''' <summary>
    ''' The alias and part-number lists hold raw text; each entry is passed through ConvXML only
    ''' when CreateXML writes it.
    ''' </summary>
    Private _Alias As List(Of String) = New List(Of String)
    Private _PartNo As List(Of String) = New List(Of String)

    Private _MeasurementUnit As String = Nothing
    Private _Description As String = Nothing
    Private _Remarks As String = Nothing
    Private _AlternateUnit As String = Nothing
    ''' <summary>
    ''' Decimal fields initialised to Nothing start at zero, and CreateXML treats zero as not set
    ''' and leaves out their tags.
    ''' </summary>
    Private _Denominator As Decimal = Nothing
    Private _Conversion As Decimal = Nothing
    Private _OpeningStock As Decimal = Nothing
    Private _Rate As Decimal = Nothing
    Private _CostMethod As CostingMethod = CostingMethod.Not_Applicable
    Private _ValuationMethod As ValuationMethod = ValuationMethod.Not_Applicable

    'VAT 
    Private _RateOfVAT As Decimal = Nothing
    Private _RateOfMRP As Decimal = Nothing
    Private _MRPInclusiveOfTax As YesNo = YesNo.None

    Private _TariffClassification As String = Nothing
    Private _RateOfDuty As Decimal = Nothing
    Private _CommodityCode As String = Nothing

    ''' <summary>
    ''' Tally object that holds the error list, company name, destination and version, and does all
    ''' XML conversion and sending for this item.
    ''' </summary>
    Private _TM As Tally
    ''' <summary>
    ''' Every entry is written once inside each godown block, so with an empty godown list the
    ''' excise details are not written at all.
    ''' </summary>
    Private _ExciseDetail As List(Of ItemExciseDetail) = New List(Of ItemExciseDetail)
    Private XMLExcise As String = Nothing
    ''' <summary>
    ''' One EXCISEITEMGODOWN.LIST block is written per name in this list.
    ''' </summary>
    Private _GodownName As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Written as TagValue only when Action is Alter or Delete, and passed to SendToTally on every
    ''' send.
    ''' </summary>
    Private _MasterId As Integer = 0
    Private _ActionType As TallyAction = TallyAction.Create
    ''' <summary>
    ''' CreateXML appends this object's Create output on every call, even when no GST property was
    ''' set.
    ''' </summary>
    Private _GSTRate As GSTRate = New GSTRate
    Private _GSTTypeOfSupply As GSTTYPEOFSUPPLY = GSTTYPEOFSUPPLY.GOODS

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Chaining to the parameterless constructor creates the component container and a new
        ' Tally and registers the default errors before this item joins the container.
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' This is the only constructor path that runs InitializeComponent; the others leave
        ' components as Nothing.
        MyBase.New()

        InitializeComponent()
        ' Must follow InitializeComponent, because it registers errors on the Tally object created
        ' there.
        InitializeErrors()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components is Nothing for items built through the Tally or company constructors, so
            ' this check lets Dispose run for them too.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        _TM = New Tally()
    End Sub
    ''' <summary>
    ''' Stored in ConvXML form and returned as stored, without ReverseConvXML; CreateXML writes it
    ''' as BASICTARIFFTYPE when it is not Nothing.
    ''' </summary>
    Public Property TariffClassification() As String
        Get
            TariffClassification = _TariffClassification
        End Get
        Set(ByVal value As String)
            _TariffClassification = _TM.ConvXML(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns and replaces the list itself; each name is converted only when CreateXML writes its
    ''' godown block.
    ''' </summary>
    Public Property Godown() As List(Of String)
        Get
            Godown = _GodownName
        End Get
        Set(ByVal value As List(Of String))
            _GodownName = value


        End Set
    End Property

    ''' <summary>
    ''' Uses the given Tally, so the item's errors, destination and version come from it and are
    ''' shared with any other item given the same object; a Nothing argument gets a new Tally
    ''' instead.
    ''' </summary>
    Public Sub New(ByVal TM As Tally)
        MyBase.New()

        If TM IsNot Nothing Then
            _TM = TM
        Else
            _TM = New Tally
        End If
        'define all the error messages
        InitializeErrors()

    End Sub

    ''' <summary>
    ''' Builds its own Tally and sets the company name and destination on it before the errors are
    ''' registered there.
    ''' </summary>
    Public Sub New(ByVal sCompany_Name As String, ByVal IP_Port As String, ByVal Version As Integer)
        MyBase.New()

        _TM = New Tally
        With _TM
            .CompanyName = sCompany_Name
            .Tally_Destination = IP_Port

        End With
        'define all the error messages

        InitializeErrors()
    End Sub
    ''' <summary>
    ''' Registers codes 1 and 2 so a new item cannot be sent until Name and Parent get non-empty
    ''' values, then fills the label arrays that CreateXML indexes by enum value.
    ''' </summary>
    Private Sub InitializeErrors()
        _ErrorMsg(1) = "Item name is empty."
        _ErrorMsg(2) = "Parent name is empty."
        _ErrorMsg(3) = "Tally object is not initialize"

        'add all the errors
        _TM.AddErrorToList(1, _ErrorMsg(1))
        ' Codes 1 and 2 are registered at construction; code 3 only when ObjTally is set to
        ' Nothing.
        _TM.AddErrorToList(2, _ErrorMsg(2))

        ' Slot order matters: the numeric value of _CostMethod picks the slot, so a member whose
        ' value is 3 writes FIFO.
        _ArrCostMethod(1) = "At Zero Cost"
        _ArrCostMethod(2) = "Avg. Cost"
        _ArrCostMethod(3) = "FIFO"
        _ArrCostMethod(4) = "FIFO Perpetual"
        _ArrCostMethod(5) = "Last Purchase Cost"
        _ArrCostMethod(6) = "LIFO Annual"
        _ArrCostMethod(7) = "LIFO Perpetual"
        _ArrCostMethod(8) = "Monthly Avg. Cost"
        _ArrCostMethod(9) = "Std. Cost"

        ' The same rule holds for valuation: a ValuationMethod member whose value is 2 writes Avg.
        ' Price.
        _ArrValueMethod(1) = "At Zero Price"
        _ArrValueMethod(2) = "Avg. Price"
        _ArrValueMethod(3) = "Last Sale Price"
        _ArrValueMethod(4) = "Std. Price"

    End Sub

    ''' <summary>
    ''' Set or get the master id. It is maintained by tally and generally used for modification.
    ''' </summary>
    ''' <value>Master id is always integer value</value>

    Public Property MasterId() As Integer
        Get
            MasterId = Me._MasterId
        End Get
        Set(ByVal value As Integer)
            Me._MasterId = value
        End Set
    End Property


    ''' <summary>
    ''' Optional. Default is create. It is required only when you want to alter and delete.
    ''' </summary>
    ''' <value>It is TallyAction enumeration value.</value>

    Public Property Action() As TallyAction
        Get
            Action = _ActionType
        End Get
        Set(ByVal value As TallyAction)
            _ActionType = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the list itself, so entries added by AttachExciseDetail or by the caller are the
    ''' ones CreateXML writes.
    ''' </summary>
    Public Property ExciseDetail() As List(Of ItemExciseDetail)
        Get
            ExciseDetail = Me._ExciseDetail
        End Get
        Set(ByVal value As List(Of ItemExciseDetail))
            Me._ExciseDetail = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get the name of item
    ''' </summary>
    ''' <value>It is Type of String and maximum length is 120 characters</value>

    Public Property Name() As String
        Get
            Name = _TM.ReverseConvXML(_ItemName)
        End Get
        Set(ByVal Value As String)
            ' An empty value keeps the previous name and registers error 1 again; e.g. setting ""
            ' and then "Pen" first blocks sending, then stores Pen in converted form and clears
            ' the error.
            If _TM.IsNotEmpty(Value) Then
                _ItemName = _TM.ConvXML(Value)
                _TM.RemoveErrorFromList(1)
            Else
                _TM.AddErrorToList(1, _ErrorMsg(1))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the group name. 
    ''' </summary>
    ''' <value>It is Type of String and maximum length is 120 characters</value>
    Public Property Parent() As String
        Get
            Parent = _TM.ReverseConvXML(_ParentName)
        End Get
        Set(ByVal Value As String)
            ' Same pattern as Name with error code 2: a non-empty group name clears the error,
            ' while an empty one registers it again and keeps the previous value.
            If _TM.IsNotEmpty(Value) Then
                _ParentName = _TM.ConvXML(Value)
                _TM.RemoveErrorFromList(2)
            Else
                _TM.AddErrorToList(2, _ErrorMsg(2))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the part number
    ''' </summary>
    ''' <value>It is List of String Type</value>
    Public Property PartNo() As List(Of String)
        Get
            PartNo = _PartNo
        End Get
        Set(ByVal Value As List(Of String))
            _PartNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or get the measurement unit like nos.
    ''' </summary>
    ''' <value>It is Type of String and maximum length is 120 characters</value>
    Public Property MeasurementUnit() As String

        Get
            MeasurementUnit = _TM.ReverseConvXML(_MeasurementUnit)
        End Get
        Set(ByVal Value As String)
            ' Empty text stores Nothing, which makes CreateXML skip BASEUNITS and, with it, the
            ' whole alternate-unit group.
            If Not _TM Is Nothing Then
                If _TM.IsNotEmpty(Value) Then
                    _MeasurementUnit = _TM.ConvXML(Value)
                Else
                    _MeasurementUnit = Nothing
                End If
            Else
                _MeasurementUnit = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get some description.
    ''' </summary>
    ''' <value>It is Type of String</value>
    Public Property Description() As String
        Get
            Description = _TM.ReverseConvXML(_Description)
        End Get
        Set(ByVal Value As String)
            ' Empty text stores Nothing, so CreateXML leaves out the DESCRIPTION tag.
            If Not _TM Is Nothing Then
                If _TM.IsNotEmpty(Value) Then
                    _Description = _TM.ConvXML(Value)
                Else
                    _Description = Nothing
                End If
            Else
                _Description = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get some remarks.
    ''' </summary>
    ''' <value>It is Type of String</value>
    Public Property Remarks() As String
        Get
            Remarks = _TM.ReverseConvXML(_Remarks)
        End Get
        Set(ByVal Value As String)
            ' Empty text stores Nothing, so CreateXML leaves out NARRATION, the tag that Remarks
            ' is written under.
            If Not _TM Is Nothing Then
                If _TM.IsNotEmpty(Value) Then
                    _Remarks = _TM.ConvXML(Value)
                Else
                    _Remarks = Nothing
                End If
            Else
                _Remarks = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Set or get the alternate unit.
    ''' </summary>
    ''' <value>It is Type of String and maximum length is 120 characters</value>
    Public Property AlternateUnit() As String

        Get
            AlternateUnit = _TM.ReverseConvXML(_AlternateUnit)
        End Get
        Set(ByVal Value As String)
            ' The alternate unit is written only together with BASEUNITS, and only when
            ' Denominator and Conversion are both non-zero.
            If Not _TM Is Nothing Then
                If _TM.IsNotEmpty(Value) Then
                    _AlternateUnit = _TM.ConvXML(Value)
                Else
                    _AlternateUnit = Nothing
                End If
            Else
                _AlternateUnit = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Set or get the conversion factor.
    ''' </summary>
    ''' <value>It is numeric value. </value>
    Public Property Conversion() As Decimal

        Get
            Conversion = _Conversion
        End Get
        Set(ByVal Value As Decimal)
            ' With a Tally present the value is stored as given; zero drops the whole
            ' alternate-unit group from the XML.
            If Not _TM Is Nothing Then
                _Conversion = Value
            Else
                _Conversion = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the denominator.
    ''' </summary>
    ''' <value>It is numeric value. </value>
    Public Property Denominator() As Decimal

        Get
            Denominator = _Denominator
        End Get
        Set(ByVal value As Decimal)
            If Not _TM Is Nothing Then
                _Denominator = value
            Else
                _Denominator = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the quantity of opening stock.
    ''' </summary>
    ''' <value>It is numeric value. </value>
    Public Property OpeningStock() As Decimal

        Get
            OpeningStock = _OpeningStock
        End Get
        Set(ByVal Value As Decimal)
            If Not _TM Is Nothing Then
                _OpeningStock = Value
            Else
                _OpeningStock = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Set or get the rate of opening stock value.
    ''' </summary>
    ''' <value>It is numeric value. </value>
    Public Property Rate() As Decimal
        Get
            Rate = _Rate
        End Get
        Set(ByVal Value As Decimal)
            If Not _TM Is Nothing Then
                _Rate = Value
            Else
                _Rate = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declare the costing method
    ''' </summary>
    ''' <value>It is CostingMethod Enumeration value.</value>
    Public Property ItemCostingMethod() As CostingMethod
        Get
            ItemCostingMethod = _CostMethod
        End Get
        Set(ByVal Value As CostingMethod)
            ' Not_Applicable leaves out COSTINGMETHOD; any other member is looked up in
            ' _ArrCostMethod by its numeric value.
            If Not _TM Is Nothing Then
                _CostMethod = Value
            Else
                _CostMethod = CostingMethod.Not_Applicable
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declare the valuation method
    ''' </summary>
    ''' <value>It is value method enumeration Type </value>
    Public Property ItemValuationMethod() As ValuationMethod
        Get
            ItemValuationMethod = _ValuationMethod
        End Get
        Set(ByVal Value As ValuationMethod)
            If Not _TM Is Nothing Then
                _ValuationMethod = Value
            Else
                _ValuationMethod = ValuationMethod.Not_Applicable
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the list of alias name.
    ''' </summary>
    ''' <value>It is List of String Type and each alias name maximum length is 120 characters.</value>
    Public Property ItemAlias() As List(Of String)
        Get
            ItemAlias = _Alias
        End Get
        Set(ByVal Value As List(Of String))
            ' Replaces the list itself; CreateXML writes each entry as an extra NAME after the
            ' item name and skips aliases when the list is Nothing.
            If Not _TM Is Nothing Then
                _Alias = Value
            Else
                _Alias = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or get the Tally Object
    ''' </summary>
    ''' <value>It is Tally Object value</value>
    Public Property ObjTally() As Tally
        Get
            ObjTally = _TM
        End Get
        Set(ByVal Value As Tally)
            ' A new Tally replaces the current one and clears error 3 on it; Nothing keeps the
            ' current Tally and registers error 3 there, which stops later sends.
            If Not Value Is Nothing Then
                _TM = Value
                _TM.RemoveErrorFromList(3)
            Else
                _TM.AddErrorToList(3, _ErrorMsg(3))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the same GSTRate object that CreateXML writes, so changes made through the getter
    ''' take effect without setting it back.
    ''' </summary>
    Public Property GSTRates() As GSTRate
        Get
            Return _GSTRate
        End Get
        Set(ByVal value As GSTRate)
            _GSTRate = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the enum member name inside GSTTYPEOFSUPPLY, e.g. GOODS.
    ''' </summary>
    Public Property GSTSupplyType() As GSTTYPEOFSUPPLY
        Get
            Return _GSTTypeOfSupply
        End Get
        Set(ByVal value As GSTTYPEOFSUPPLY)
            _GSTTypeOfSupply = value
        End Set
    End Property

    ''' <summary>
    ''' Create the XML and send to the tally destination
    ''' </summary>
    Public Sub Create()

        ' ContainsError checks the Tally object's registered errors; when it reports one, nothing
        ' is built or sent.
        If _TM.ContainsError("StockItem properties contains error") Then
            Exit Sub
        End If

        ' Builds the XML for the Tally object's own company and sends it to that object's
        ' destination along with the master id.
        _TM.SendToTally(Me.CreateXML(_TM.CompanyName), _TM._Dest_Address, True, Me._MasterId, True, True, False)
    End Sub

    ''' <summary>
    ''' Builds the XML once and sends the same text to each non-empty destination in turn; empty
    ''' entries are skipped, and an array with no elements sends nothing.
    ''' </summary>
    Public Sub SendToMultiAddress(ByVal TallyDestination() As String)
        If _TM.ContainsError("StockItem properties contain error.") Then
            Exit Sub
        End If


        Dim sMXML As String
        sMXML = CreateXML(_TM.CompanyName)

        Dim i As Integer
        For i = 0 To UBound(TallyDestination)
            If _TM.IsNotEmpty(TallyDestination(i)) Then
                _TM.SendToTally(sMXML, TallyDestination(i), True, Me._MasterId, True, True, False)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Builds the XML once for the Tally object's company, then makes one copy per non-empty book
    ''' name and sends each copy to the single Tally destination.
    ''' </summary>
    Public Sub SendToMultiCompany(ByVal sBookName() As String)
        If _TM.ContainsError("StockItem properties contain error.") Then
            Exit Sub
        End If

        Dim sMXML As String
        Dim sXML As String
        sMXML = CreateXML(_TM.CompanyName)

        Dim i As Integer
        For i = 0 To UBound(sBookName)
            If _TM.IsNotEmpty(sBookName(i)) Then
                ' Every occurrence of the company name in the text becomes the ConvXML form of the
                ' book name; e.g. books {"A", "", "C"} send two documents, one naming A and one
                ' naming C.
                sXML = Replace(sMXML, _TM.CompanyName, _TM.ConvXML(sBookName(i)))
                _TM.SendToTally(sXML, _TM.Tally_Destination, True, Me._MasterId, True, True, False)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Create the xml and return that generated xml
    ''' </summary>
    ''' <param name="BookName">Destination Company name</param>
    ''' <returns>It will return string value</returns>
    Public Function CreateXML(ByVal BookName As String) As String


        ' Pieces are appended in a fixed order: the StartXML header, the STOCKITEM opening tag,
        ' names, part numbers, parent, optional text, units, tax and excise values, costing and
        ' valuation, opening stock, godown blocks, GST, and the EndXML closing text.
        Dim sXML As String
        sXML = _TM.StartXML(BookName, ReportType.All_Masters)

        sXML = sXML & "<STOCKITEM  "
        ' For Alter and Delete the item is addressed by master id; e.g. Alter with MasterId 42
        ' opens as STOCKITEM TagName="MasterId" TagValue="42" ACTION="Alter".
        If _ActionType = TallyAction.Alter Or _ActionType = TallyAction.Delete Then
            sXML = sXML & " TagName=""MasterId""  TagValue=""" & _MasterId & """"
        End If


        ' ACTION carries the enum member name, and NAME uses the item name already in converted
        ' form.
        sXML = sXML & " ACTION=""" & _ActionType.ToString & """ NAME=""" & _ItemName & """ RESERVEDNAME="""">" & vbCrLf


        'Language names
        sXML = sXML & "<LANGUAGENAME.LIST>" & vbCrLf
        sXML = sXML & "<NAME.LIST>" & vbCrLf
        ' The item name always comes first in NAME.LIST, followed by each alias.
        sXML = sXML & "<NAME>" & _ItemName & "</NAME> " & vbCrLf 'default name is item_name

        'for alias name
        If Not _Alias Is Nothing Then
            For Each aliasItem As String In _Alias
                sXML = sXML & "<NAME>" & _TM.ConvXML(aliasItem) & "</NAME> " & vbCrLf 'for each alias name 
            Next aliasItem
        End If
        sXML = sXML & "</NAME.LIST>" & vbCrLf
        sXML = sXML & "</LANGUAGENAME.LIST>" & vbCrLf

        ' Part numbers are collected first so the ADDITIONALNAME.LIST wrapper is written only when
        ' at least one exists.
        Dim partNoXML As String
        partNoXML = ""
        For Each item As String In _PartNo
            partNoXML = partNoXML & "<ADDITIONALNAME>" & _TM.ConvXML(item) & "</ADDITIONALNAME>" & vbCrLf
        Next item

        If partNoXML <> "" Then sXML = sXML & "<ADDITIONALNAME.LIST>" & vbCrLf & partNoXML & "</ADDITIONALNAME.LIST>" & vbCrLf

        sXML = sXML & "<PARENT>" & _ParentName & "</PARENT>" & vbCrLf


        If Not _Description Is Nothing Then sXML = sXML & "<DESCRIPTION>" & _Description & "</DESCRIPTION> " & vbCrLf
        If Not _Remarks Is Nothing Then sXML = sXML & "<NARRATION>" & _Remarks & "</NARRATION>" & vbCrLf

        If Not _MeasurementUnit Is Nothing Then
            sXML = sXML & "<BASEUNITS>" & _MeasurementUnit & "</BASEUNITS>" & vbCrLf


            ' All three conditions are needed: e.g. alternate unit Box with Denominator 12 and
            ' Conversion 1 writes the three tags, while Denominator 0 drops all of them.
            If _TM.IsNotEmpty(_AlternateUnit) And Me._Denominator <> 0 And Me._Conversion <> 0 Then
                sXML = sXML & "<ADDITIONALUNITS>" & _AlternateUnit & "</ADDITIONALUNITS>" & vbCrLf
                sXML = sXML & "<DENOMINATOR>" & _Denominator & "</DENOMINATOR>" & vbCrLf
                sXML = sXML & "<CONVERSION>" & _Conversion & "</CONVERSION>" & vbCrLf
            End If
        End If

        ' These values start at zero or None and are written only when they differ from that.
        If (Not _RateOfVAT = 0) Then sXML = sXML & "<RATEOFVAT> " & _RateOfVAT & "</RATEOFVAT>" & vbCrLf
        If (Not _RateOfMRP = 0) Then sXML = sXML & "<RATEOFMRP> " & _RateOfMRP & "</RATEOFMRP>" & vbCrLf
        If (Not _MRPInclusiveOfTax = YesNo.None) Then sXML = sXML & "<ISMRPINCLOFTAX>" & _MRPInclusiveOfTax.ToString & "</ISMRPINCLOFTAX>" & vbCrLf

        If Not _TariffClassification Is Nothing Then sXML = sXML & "<BASICTARIFFTYPE>" & _TariffClassification & "</BASICTARIFFTYPE>" & vbCrLf
        If Not _RateOfDuty = 0 Then sXML = sXML & "<BASICRATEOFEXCISE> " & _RateOfDuty & "</BASICRATEOFEXCISE>" & vbCrLf

        ' The numeric value of the enum selects the label from the arrays filled in
        ' InitializeErrors.
        If (_CostMethod <> CostingMethod.Not_Applicable) Then sXML = sXML & "<COSTINGMETHOD>" & _ArrCostMethod(_CostMethod) & "</COSTINGMETHOD>" & vbCrLf
        If (_ValuationMethod <> ValuationMethod.Not_Applicable) Then sXML = sXML & "<VALUATIONMETHOD>" & _ArrValueMethod(_ValuationMethod) & "</VALUATIONMETHOD>" & vbCrLf

        ' OPENINGBALANCE and OPENINGRATE are tested separately, so a non-zero rate is written even
        ' when the quantity is zero.
        If (_OpeningStock <> 0) Then sXML = sXML & "<OPENINGBALANCE>" & _OpeningStock & "</OPENINGBALANCE>" & vbCrLf
        If (_Rate <> 0) Then sXML = sXML & "<OPENINGRATE>" & _Rate & "</OPENINGRATE>" & vbCrLf
        Dim godownName As String

        ' Each godown gets its own block with fixed allocation, unit and denominator tags, and the
        ' full set of excise details repeated inside it.
        For Each godownName In _GodownName
            sXML = sXML & "<EXCISEITEMGODOWN.LIST>" & vbCrLf
            sXML = sXML & "<EXCISEALLOCTYPE>Default</EXCISEALLOCTYPE>" & vbCrLf
            sXML = sXML & "<EXCISEGODOWNNAME>" & _TM.ConvXML(godownName) & "</EXCISEGODOWNNAME>" & vbCrLf
            sXML = sXML & "<EXCISEREPUNITSSTR>U</EXCISEREPUNITSSTR>" & vbCrLf
            sXML = sXML & "<EXCISEREPDENOMINATOR> 1</EXCISEREPDENOMINATOR>" & vbCrLf
            sXML = sXML & "<EXCISEBOM.LIST>       </EXCISEBOM.LIST>" & vbCrLf
            If _ExciseDetail.Count > 0 Then
                Dim item As ItemExciseDetail
                For Each item In _ExciseDetail
                    sXML = sXML + item.Create

                Next

            End If
            sXML = sXML & "<EXCISEMRPRATES.LIST>       </EXCISEMRPRATES.LIST>" & vbCrLf
            sXML = sXML & "</EXCISEITEMGODOWN.LIST>" & vbCrLf
        Next godownName
        ' GST Configuration
        sXML &= String.Format("<GSTTYPEOFSUPPLY>{0}</GSTTYPEOFSUPPLY>" & vbCrLf, _GSTTypeOfSupply.ToString)
        ' Copied just before Create so GSTRate and, through it, each GSTRateList choose their tags
        ' by the Tally object's version.
        _GSTRate.TallyVersion = Me._TM._TallyVersion
        sXML &= _GSTRate.Create()
        sXML = sXML & "</STOCKITEM>" & vbCrLf & _TM.EndXML

        CreateXML = sXML
    End Function

    ''' <summary>
    ''' Return the response of last operation.
    ''' </summary>
    ''' <returns>This will return string value</returns>
    Public Function GetLastResponse() As String
        GetLastResponse = _TM.GetLastResponse
    End Function

    ''' <summary>
    ''' Return last generated or uploading XML string
    ''' </summary>
    ''' <returns>This will return string value</returns>
    Public Function GetLastXML() As String
        GetLastXML = _TM.GetLastXML
    End Function


    ''' <summary>
    ''' Return the results. Like error, lineerror, exception, create, alter, ignored, combined, combinedf
    ''' </summary>
    ''' <returns>It will return TallyResult enumeration value,which is found by last operation of publishing</returns>
    Public Function GetResult() As TallyResult
        GetResult = _TM.GetResult
    End Function


    Public Function GetErrorDetail() As String
        GetErrorDetail = _TM.GetErrorDetail
    End Function

    ''' <summary>
    ''' Builds one excise entry and appends it; Basic Excise Duty and the countervailing duty type
    ''' are calculated on assessable value, every other duty type on duty value, and Rate defaults
    ''' to 0.
    ''' </summary>
    Public Sub AttachExciseDetail(ByVal DutyType As Excise_Classification, ByVal ApplicableFrom As Date, Optional ByVal Rate As Decimal = 0)
        Dim objItemExcise As New ItemExciseDetail

        With objItemExcise
            .ApplicableFrom = ApplicableFrom
            If DutyType = Excise_Classification.Basic_Excise_Duty Or DutyType = Excise_Classification.Countervailing_Duty_0CVD00 Then
                .MethodOfCalc = Tax_Calc_Method.On_Assessable_Value
            Else
                .MethodOfCalc = Tax_Calc_Method.On_Duty_Value
            End If
            .TypeOfDuty = DutyType
            .Rate = Rate
        End With
        _ExciseDetail.Add(objItemExcise)

    End Sub

End Class


#Region "GST"
''' <summary>
''' Produces the GSTAPPLICABLE flag, a GSTDETAILS.LIST block and, for version 3 and above, an
''' HSNDETAILS.LIST block for StockItem.CreateXML to splice in.
''' </summary>
Public Class GSTRate
    ''' <summary>
    ''' Kept as eight digits, year then month then day; this is both what ApplicableFrom parses and
    ''' what Create writes as APPLICABLEFROM.
    ''' </summary>
    Private _ApplicableFrom As String
    Private _RateBasedOn As GSTCalculateOn = GSTCalculateOn.ON_VALUE
    Private _HSNCode As String = String.Empty
    Private _Taxable As ITEM_TAXABILITY
    Private _StateName As String = "&#4; Any"
    Private _GSTRate As New List(Of GSTRateList)
    Private _GSTSlabRates As New List(Of GSTRateList)

    ''' <summary>
    ''' The default is below the threshold of 3, so until a version is copied in, the older layout
    ''' with HSNCODE inside GSTDETAILS is produced.
    ''' </summary>
    Public TallyVersion As Decimal = -9

    Public Property ApplicableFrom() As Date
        Get
            ' Reading before a value is set passes Nothing to ParseExact, which throws.
            Return Date.ParseExact(Me._ApplicableFrom, "yyyyMMdd", Globalization.CultureInfo.CurrentCulture)
        End Get
        Set(ByVal value As Date)
            Me._ApplicableFrom = Format(value, "yyyyMMdd")
        End Set
    End Property
    Public Property RateBasedOn() As GSTCalculateOn
        Get
            Return Me._RateBasedOn
        End Get
        Set(ByVal value As GSTCalculateOn)
            Me._RateBasedOn = value
        End Set
    End Property

    Public Property HSNCode() As String
        Get
            Return Me._HSNCode
        End Get
        Set(ByVal value As String)
            Me._HSNCode = value
        End Set
    End Property
    Public Property Taxable() As ITEM_TAXABILITY
        Get
            Return Me._Taxable
        End Get
        Set(ByVal value As ITEM_TAXABILITY)
            Me._Taxable = value
        End Set
    End Property

    Public Property StateName() As String
        Get
            Return Me._StateName
        End Get
        Set(ByVal value As String)
            Me._StateName = value
        End Set
    End Property
    Public Property Rate() As List(Of GSTRateList)
        Get
            Return Me._GSTRate
        End Get
        Set(ByVal value As List(Of GSTRateList))
            Me._GSTRate = value
        End Set
    End Property
    Public Property SlabRates() As List(Of GSTRateList)
        Get
            Return Me._GSTSlabRates
        End Get
        Set(ByVal value As List(Of GSTRateList))
            Me._GSTSlabRates = value
        End Set
    End Property
    Public Function Create() As String
        Dim sXML As New StringBuilder
        sXML.Append("<GSTAPPLICABLE>&#4; Applicable</GSTAPPLICABLE>" & vbCrLf)
        sXML.Append("<GSTDETAILS.LIST>" & vbCrLf)
        sXML.Append(String.Format("<APPLICABLEFROM>{0}</APPLICABLEFROM>" & vbCrLf, Me._ApplicableFrom))
        ' Underscores in the member name become spaces, e.g. ON_ITEM_RATE is written as ON ITEM
        ' RATE.
        sXML.Append(String.Format("<CALCULATIONTYPE>{0}</CALCULATIONTYPE>" & vbCrLf, _RateBasedOn.ToString.Replace("_", " ")))

        ' Version 3 and above marks the GST details as given here and moves the HSN code to
        ' HSNDETAILS.LIST at the end; older versions carry it here with empty HSN master tags.
        If TallyVersion >= 3 Then
            sXML.Append("<SRCOFGSTDETAILS>Specify Details Here</SRCOFGSTDETAILS>" & vbCrLf)
        Else
            sXML.Append(String.Format("<HSNCODE>{0}</HSNCODE>" & vbCrLf, _HSNCode))
            sXML.Append("<HSNMASTERNAME></HSNMASTERNAME>" & vbCrLf)
            sXML.Append("<HSN></HSN>" & vbCrLf)
        End If
        sXML.Append(String.Format("<TAXABILITY>{0}</TAXABILITY>" & vbCrLf, Me._Taxable.ToString.Replace("_", " ")))
        ' Reverse charge, non-GST goods and ineligible input credit are always written as No.
        sXML.Append("<ISREVERSECHARGEAPPLICABLE>No</ISREVERSECHARGEAPPLICABLE>" & vbCrLf)
        sXML.Append("<ISNONGSTGOODS>No</ISNONGSTGOODS>" & vbCrLf)
        sXML.Append("<GSTINELIGIBLEITC>No</GSTINELIGIBLEITC>" & vbCrLf)
        sXML.Append("<STATEWISEDETAILS.LIST>" & vbCrLf)
        sXML.Append(String.Format("<STATENAME>{0}</STATENAME>" & vbCrLf, Me._StateName))
        ' Only the first entry of Rate is written, and it receives this object's version first so
        ' its duty-head labels match.
        If _GSTRate.Count > 0 Then
            _GSTRate(0).TallyVersion = Me.TallyVersion
            sXML.Append(_GSTRate(0).Create())
        End If
        ' Slabs are written only for item-rate calculation, one slab per entry of SlabRates.
        If _RateBasedOn = GSTCalculateOn.ON_ITEM_RATE Then
            Dim objRate As GSTRateList
            For Each objRate In _GSTSlabRates
                objRate.TallyVersion = Me.TallyVersion
                sXML.Append(objRate.Slab())
            Next
        End If

        sXML.Append("</STATEWISEDETAILS.LIST>" & vbCrLf)
        sXML.Append("<TEMPGSTDETAILSLABRATES.LIST>       </TEMPGSTDETAILSLABRATES.LIST>" & vbCrLf)
        sXML.Append("</GSTDETAILS.LIST>" & vbCrLf)
        ' For version 3 and above, APPLICABLEFROM is repeated next to the HSN code.
        If TallyVersion >= 3 Then
            sXML.Append("<HSNDETAILS.LIST>" & vbCrLf)
            sXML.Append("<SRCOFHSNDETAILS>Specify Details Here</SRCOFHSNDETAILS>" & vbCrLf)
            sXML.Append(String.Format("<APPLICABLEFROM>{0}</APPLICABLEFROM>" & vbCrLf, Me._ApplicableFrom))
            sXML.Append(String.Format("<HSNCODE>{0}</HSNCODE>" & vbCrLf, Me._HSNCode))
            sXML.Append("</HSNDETAILS.LIST>" & vbCrLf)
        End If

        Return sXML.ToString
    End Function
End Class

''' <summary>
''' Holds one set of rates and writes them as RATEDETAILS.LIST entries, either as the plain rate set
''' through Create or inside a GSTSLABRATES.LIST through Slab.
''' </summary>
Public Class GSTRateList
    Public IGST As Decimal
    Public CGST As Decimal
    Public SGST As Decimal
    Public Cess As Decimal

    ''' <summary>
    ''' Used only by Slab, as the ITEMRATE of that slab.
    ''' </summary>
    Public ItemRate As Decimal

    ''' <summary>
    ''' GSTRate sets this before each Create or Slab call; the default selects the labels used below
    ''' version 3.
    ''' </summary>
    Public TallyVersion As Decimal = -9
    Public Function Create() As String
        Dim sXML As New StringBuilder
        ' Version 3 and above labels the duties CGST, SGST/UTGST and IGST; older versions use
        ' Central Tax, State Tax and Integrated Tax. Cess is added only when positive, so a zero
        ' cess writes nothing.
        If TallyVersion >= 3 Then
            sXML.Append(Rate("CGST", CGST))
            sXML.Append(Rate("SGST/UTGST", SGST))
            sXML.Append(Rate("IGST", IGST))
            If Cess > 0 Then
                sXML.Append(Rate("Cess", Cess))
            End If
        Else
            sXML.Append(Rate("Central Tax", CGST))
            sXML.Append(Rate("State Tax", SGST))
            sXML.Append(Rate("Integrated Tax", IGST))
            If Cess > 0 Then
                sXML.Append(Rate("Cess", Cess))
            End If
        End If
        Return sXML.ToString
    End Function
    ''' <summary>
    ''' Every entry uses Based on Value as the valuation type; e.g. Rate("IGST", 18) writes a
    ''' RATEDETAILS.LIST with GSTRATEDUTYHEAD IGST and GSTRATE 18.
    ''' </summary>
    Private Function Rate(ByVal TaxType As String, ByVal TaxRate As Decimal) As String
        Dim sXML As New StringBuilder
        sXML.Append("<RATEDETAILS.LIST>" & vbCrLf)
        sXML.Append(String.Format("<GSTRATEDUTYHEAD>{0}</GSTRATEDUTYHEAD>" & vbCrLf, TaxType))
        sXML.Append("<GSTRATEVALUATIONTYPE>Based on Value</GSTRATEVALUATIONTYPE>" & vbCrLf)
        sXML.Append(String.Format("<GSTRATE>{0}</GSTRATE>" & vbCrLf, TaxRate))
        sXML.Append("</RATEDETAILS.LIST>" & vbCrLf)
        Return sXML.ToString
    End Function
    ''' <summary>
    ''' Each slab is marked Taxable and carries ItemRate plus the three duty heads; unlike Create,
    ''' it writes no Cess entry, and it tests the version the other way round with the same result.
    ''' </summary>
    Public Function Slab() As String
        Dim sXML As New StringBuilder
        sXML.Append("<GSTSLABRATES.LIST>" & vbCrLf)
        sXML.Append("<TAXABILITY>Taxable</TAXABILITY>" & vbCrLf)
        sXML.Append(String.Format("<ITEMRATE>{0}</ITEMRATE>" & vbCrLf, ItemRate))
        If TallyVersion < 3 Then
            sXML.Append(Rate("Central Tax", CGST))
            sXML.Append(Rate("State Tax", SGST))
            sXML.Append(Rate("Integrated Tax", IGST))
        Else
            sXML.Append(Rate("CGST", CGST))
            sXML.Append(Rate("SGST/UTGST", SGST))
            sXML.Append(Rate("IGST", IGST))
        End If

        sXML.Append("</GSTSLABRATES.LIST>" & vbCrLf)
        Return sXML.ToString
    End Function
End Class
#End Region
