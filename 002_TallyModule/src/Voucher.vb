Imports System.Collections.Generic
Imports System.Linq
Public MustInherit Class VoucherBase

#Region " Member Variables "

    Protected Friend _TM As New Tally

    Protected Friend _IsExciseOpening As YesNo = YesNo.No
    Protected Friend _VoucherNo As String = Nothing
    Protected Friend _VoucherType As VoucherType
    Protected Friend _PartyLedgerName As String
    Protected Friend _VoucherName As String = Nothing
    ''' <summary>
    ''' A Date set to Nothing holds the type's default value, and VchBaseXML formats this field into
    ''' DATE without checking it, so an unset voucher date is still written.
    ''' </summary>
    Protected Friend _VoucherDate As Date = Nothing
    ''' <summary>
    ''' Kept as a yyyyMMdd string; while it is Nothing, VchBaseXML writes the voucher date into
    ''' EFFECTIVEDATE instead.
    ''' </summary>
    Protected Friend _EffectiveDate As String = Nothing
    Protected Friend _BillDate As Date = Nothing
    Protected Friend _DebitEntry As New List(Of Debit)
    Protected Friend _CreditEntry As New List(Of Credit)
    Protected Friend _IsInvoice As YesNo
    Protected Friend _PartyName As String

    Protected _VoucherId As Integer = 0
    Protected _ActionType As TallyAction = TallyAction.Create
    Protected _Narration As String
    ''' <summary>
    ''' Collects the fragments returned by _TM.CreateUDF_Case; it starts as "" so that += can append
    ''' to it from the first AddUDF call.
    ''' </summary>
    Protected Friend _UDF As String = ""
    ''' <summary>
    ''' For an enum, Nothing is its zero value; the VchType setter copies a type into this field
    ''' only while it still holds that value.
    ''' </summary>
    Protected _Original_VchType As VoucherType = Nothing
    Protected Friend _NatureOfSale As String
    Protected Friend _ClassName As String
    Protected Friend _IsCancelled As YesNo = YesNo.No
    Protected Friend _ExciseUnit As String = Nothing
    Protected _ISGSTOVERRIDDEN As YesNo = YesNo.No
    Protected Friend _CForm As CSTForm
    ''' <summary>
    ''' Written raw into the VOUCHER opening tag for Alter, Delete and Cancel, so it must already be
    ''' valid attribute text.
    ''' </summary>
    Friend _VoucherAlterationTag As String = ""
    ''' <summary>
    ''' Kept as a yyyyMMdd string; while it is Nothing, no REFERENCEDATE tag is written.
    ''' </summary>
    Dim _ReferenceDate As String = Nothing
    Protected Friend _Reference As String
    Protected Friend _HASDiscount As YesNo = YesNo.Yes
    Protected Friend _VoucherView As VchView = VchView.Invoice_Voucher_View
    ''' <summary>
    ''' All three default to Nothing; String.Format renders Nothing as empty text, so their tags are
    ''' still emitted, empty.
    ''' </summary>
    Private _StateName, _PartyGSTINNo, _ConsigneeGSTIN As String

    Private _ConsigneePANNo As String = String.Empty

    ''' <summary>
    ''' While this is Not_Applicable, STATENAME is taken from the free-text _StateName instead of
    ''' from this enum.
    ''' </summary>
    Private _state As State = State.Not_Applicable

    Protected Friend _UserForGodownTransfer As YesNo = YesNo.No

    Private _PostedBy As String = Nothing
    Private _CostCenterName As String = String.Empty
    Private _IsCostCenterEnable As YesNo = YesNo.No
    Private _ResidenceCountry As String = String.Empty
    ''' <summary>
    ''' The export fields below default to ""; VchBaseXML skips each tag whose field is "". Their
    ''' setters store raw text, and most are escaped only when written.
    ''' </summary>
    Private _PlaceOfSupply As String = ""
    Protected _Address As New List(Of String)
    Private _BasicBuyerAddress As New List(Of String)
    Private _BasicOrderTerms As String = ""
    Private _FinalDestination As String = ""
    Private _PortOfLoading As String = ""
    Private _PortOfDischarge As String = ""
    Private _ShippedBy As String = ""
    Private _EICheckPost As String = ""
    Private _BasicPlaceOfReceipt As String = ""
    Private _ShipVesselNo As String = ""
    Private _ShipDocumentNo As String = ""
    Private _BillOfEntryNo As String = ""
    Private _BillOfEntryDate As String = ""
    Private _PortCode As String = ""
    Private _DestinationCountry As String = ""
    ''' <summary>
    ''' Each entry can produce an INVOICEDELNOTES.LIST block; entries with neither value are
    ''' skipped.
    ''' </summary>
    Private _InvoiceDelNotes As New List(Of DelNoteDetails)


#End Region

#Region " Properties - Public "

    ''' <summary>
    ''' Stored escaped and returned unescaped, so a value read back matches the one set, while
    ''' VchBaseXML writes the escaped form.
    ''' </summary>
    Public Property ExciseUnit() As String
        Get
            Return _TM.ReverseConvXML(_ExciseUnit)
        End Get
        Set(ByVal value As String)
            _ExciseUnit = _TM.ConvXML(value)
        End Set
    End Property
    ''' <summary>
    ''' Written as its enum name inside ISGSTOVERRIDDEN on every call to VchBaseXML.
    ''' </summary>
    Public Property IsGSTOverRidden() As YesNo
        Get
            Return _ISGSTOVERRIDDEN
        End Get
        Set(value As YesNo)
            _ISGSTOVERRIDDEN = value
        End Set
    End Property
    Public Property CForm() As CSTForm
        Get
            Return _CForm
        End Get
        Set(ByVal value As CSTForm)
            _CForm = value
        End Set
    End Property
    ''' <summary>
    ''' Stored raw, with no escaping; VchBaseXML inserts it into the opening tag only for
    ''' alteration-type actions.
    ''' </summary>
    Public Property AlterationTag() As String
        Get
            Return _VoucherAlterationTag
        End Get
        Set(value As String)
            _VoucherAlterationTag = value
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set, but unlike ExciseUnit the getter returns the stored escaped text.
    ''' </summary>
    Public Property ClassName() As String
        Get
            Return _ClassName
        End Get
        Set(ByVal value As String)
            _ClassName = _TM.ConvXML(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns the default Date while nothing has been set. Otherwise it parses the stored yyyyMMdd
    ''' text with the invariant culture, so the result does not depend on the machine's locale.
    ''' </summary>
    Public Property ReferenceDate() As Date
        Get
            If _ReferenceDate Is Nothing Then
                Return Nothing
            Else
                Return Date.ParseExact(_ReferenceDate, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            End If
        End Get
        Set(ByVal value As Date)
            ' Any assignment, even of the default Date, stores a string, and from then on
            ' REFERENCEDATE is written.
            _ReferenceDate = Format(value, "yyyyMMdd")
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set; VchBaseXML writes it inside REFERENCE with a leading space and no line
    ''' break.
    ''' </summary>
    Public Property Reference() As String
        Get
            Return _Reference
        End Get
        Set(ByVal value As String)
            _Reference = _TM.ConvXML(value)
        End Set
    End Property
    Public Property HasDiscount() As YesNo
        Get
            Return _HASDiscount
        End Get
        Set(ByVal value As YesNo)
            _HASDiscount = value
        End Set
    End Property
    Public Property VoucherView() As VchView
        Get
            Return _VoucherView
        End Get
        Set(ByVal value As VchView)
            _VoucherView = value
        End Set
    End Property
    ''' <summary>
    ''' Stored raw and escaped only when written, and used only while BillingState is
    ''' Not_Applicable.
    ''' </summary>
    Public Property StateName() As String
        Get
            Return _StateName
        End Get
        Set(ByVal value As String)
            _StateName = value
        End Set
    End Property
    Public Property PartyGSTINNo() As String
        Get
            Return _PartyGSTINNo
        End Get
        Set(ByVal value As String)
            _PartyGSTINNo = value
        End Set
    End Property
    Public Property ConsigneeGSTINNo() As String
        Get
            Return _ConsigneeGSTIN
        End Get
        Set(value As String)
            _ConsigneeGSTIN = value
        End Set
    End Property
    Public Property ConsigneePANNo() As String
        Get
            Return _ConsigneePANNo
        End Get
        Set(value As String)
            _ConsigneePANNo = value
        End Set
    End Property
    Public Property BillingState() As State
        Get
            Return _state
        End Get
        Set(ByVal value As State)
            _state = value
        End Set
    End Property
    Public Property IsExciseOpening() As YesNo
        Get
            Return _IsExciseOpening
        End Get
        Set(ByVal value As YesNo)
            _IsExciseOpening = value
        End Set
    End Property
    ''' <summary>
    ''' A value that _TM.IsNotEmpty rejects is stored as Nothing, so VOUCHERNUMBER is left out.
    ''' Accepted values stay raw and are escaped when written.
    ''' </summary>
    Public Property VoucherNumber() As String
        Get
            Return _VoucherNo
        End Get
        Set(ByVal value As String)
            If _TM.IsNotEmpty(value) Then
                _VoucherNo = value
            Else
                _VoucherNo = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' The first type assigned also becomes the original type. A call to VoucherType_Original made
    ''' beforehand with a non-zero type is kept, because the copy only happens while the original
    ''' still holds the enum's zero value.
    ''' </summary>
    Public Property VchType() As VoucherType
        Get
            Return _VoucherType
        End Get
        Set(ByVal value As VoucherType)
            _VoucherType = value
            If _Original_VchType = Nothing Then
                _Original_VchType = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the original type outright, with no check; calling it after VchType overwrites the
    ''' value VchType copied.
    ''' </summary>
    Public WriteOnly Property VoucherType_Original() As VoucherType
        Set(ByVal value As VoucherType)
            _Original_VchType = value
        End Set
    End Property
    ''' <summary>
    ''' YesNo.None is folded into No. Inside VchBaseXML the parameter of the same name shadows this
    ''' property, so ISINVOICE comes from that parameter.
    ''' </summary>
    Public Property IsInvoice() As YesNo
        Get
            Return _IsInvoice
        End Get
        Set(ByVal value As YesNo)
            If value = YesNo.None Then
                _IsInvoice = YesNo.No
            Else
                _IsInvoice = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' DateValue drops any time-of-day part. When _TM.IsNotEmpty rejects the value, the field is
    ''' reset to the default Date.
    ''' </summary>
    Public Property VoucherDate() As Date
        Get
            Return DateValue(_VoucherDate)
        End Get
        Set(ByVal value As Date)
            If _TM.IsNotEmpty(value) Then
                _VoucherDate = value
            Else
                _VoucherDate = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing is ignored, so _TM is never left as Nothing by this property.
    ''' </summary>
    Public Property ObjTally() As Tally
        Get
            Return _TM
        End Get
        Set(ByVal value As Tally)
            If value IsNot Nothing Then
                _TM = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored escaped and returned unescaped. An empty value becomes Nothing, which leaves
    ''' NARRATION out of the XML.
    ''' </summary>
    Public Property Narration() As String
        Get
            Return _TM.ReverseConvXML(_Narration)
        End Get
        Set(ByVal value As String)
            If _TM.IsNotEmpty(value) Then
                _Narration = _TM.ConvXML(value)
            Else
                _Narration = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter tests the date's string form with IsNotEmpty and stores yyyyMMdd; the getter
    ''' parses that text back with the invariant culture, or returns the default Date when nothing
    ''' is stored.
    ''' </summary>
    Public Property EffectiveDate() As Date
        Get
            Return If(_EffectiveDate Is Nothing, Nothing, Date.ParseExact(_EffectiveDate, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        End Get
        Set(ByVal value As Date)
            If _TM.IsNotEmpty(value.ToString) Then
                _EffectiveDate = Format(value, "yyyyMMdd")
            Else
                _EffectiveDate = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' A value above zero adds the MasterId TagName/TagValue attributes for Alter, Delete and
    ''' Cancel; zero leaves them out.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _VoucherId
        End Get
        Set(ByVal value As Integer)
            _VoucherId = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the ACTION attribute and whether the alteration attributes are written. Cancel also
    ''' marks the instance as cancelled when VchBaseXML runs.
    ''' </summary>
    Public Property Action() As TallyAction
        Get
            Return _ActionType
        End Get
        Set(ByVal value As TallyAction)
            _ActionType = value
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set and written unchanged into PARTYLEDGERNAME when it is not Nothing.
    ''' </summary>
    Public Property PartyLedgerName() As String
        Get
            Return _PartyLedgerName
        End Get
        Set(ByVal value As String)
            _PartyLedgerName = _TM.ConvXML(value)
        End Set
    End Property
    Public Property VoucherName() As String
        Get
            Return _VoucherName
        End Get
        Set(ByVal value As String)
            _VoucherName = _TM.ConvXML(value)
        End Set
    End Property
    ''' <summary>
    ''' Stored raw; VchBaseXML escapes it into ENTEREDBY only when it is not Nothing.
    ''' </summary>
    Public Property PostedBy() As String
        Get
            Return _PostedBy
        End Get
        Set(ByVal value As String)
            _PostedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set; COSTCENTRENAME is written on every call, empty when this is empty.
    ''' </summary>
    Public Property CostCenterName As String
        Get
            Return _CostCenterName
        End Get
        Set(value As String)
            _CostCenterName = _TM.ConvXML(value)
        End Set
    End Property
    Public Property EnableCostCenter As YesNo
        Get
            Return _IsCostCenterEnable
        End Get
        Set(value As YesNo)
            _IsCostCenterEnable = value
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set; COUNTRYOFRESIDENCE is written only when this is neither Nothing nor empty.
    ''' </summary>
    Public Property Country As String
        Get
            Return _ResidenceCountry
        End Get
        Set(value As String)
            _ResidenceCountry = _TM.ConvXML(value)
        End Set
    End Property
    ''' <summary>
    ''' Escaped on set; PLACEOFSUPPLY is written only when this is non-empty and _TM._TallyVersion
    ''' is at least 3.
    ''' </summary>
    Public Property PlaceOfSupply As String
        Get
            Return _PlaceOfSupply
        End Get
        Set(value As String)
            _PlaceOfSupply = _TM.ConvXML(value)
        End Set
    End Property
    ''' <summary>
    ''' Nothing is ignored. The getter returns the stored list itself, so lines added to it through
    ''' the getter appear in later XML, each escaped as it is written.
    ''' </summary>
    Public Property Address() As List(Of String)
        Get
            Return _Address
        End Get
        Set(ByVal value As List(Of String))
            If value IsNot Nothing Then
                _Address = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Accepts Nothing as well; VchBaseXML skips the buyer address block when the list is Nothing
    ''' or empty.
    ''' </summary>
    Public Property BasicBuyerAddress() As List(Of String)
        Get
            Return _BasicBuyerAddress
        End Get
        Set(ByVal value As List(Of String))
            _BasicBuyerAddress = value
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, written escaped as a single BASICORDERTERMS inside its own list element.
    ''' </summary>
    Public Property BasicOrderTerms() As String
        Get
            Return _BasicOrderTerms
        End Get
        Set(ByVal value As String)
            _BasicOrderTerms = value
        End Set
    End Property
    Public Property FinalDestination() As String
        Get
            Return _FinalDestination
        End Get
        Set(ByVal value As String)
            _FinalDestination = value
        End Set
    End Property
    Public Property PortOfLoading() As String
        Get
            Return _PortOfLoading
        End Get
        Set(ByVal value As String)
            _PortOfLoading = value
        End Set
    End Property
    Public Property PortOfDischarge() As String
        Get
            Return _PortOfDischarge
        End Get
        Set(ByVal value As String)
            _PortOfDischarge = value
        End Set
    End Property
    Public Property ShippedBy() As String
        Get
            Return _ShippedBy
        End Get
        Set(ByVal value As String)
            _ShippedBy = value
        End Set
    End Property
    Public Property EICheckPost As String
        Get
            Return _EICheckPost
        End Get
        Set(value As String)
            _EICheckPost = value
        End Set
    End Property
    Public Property BasicPlaceOfReceipt() As String
        Get
            Return _BasicPlaceOfReceipt
        End Get
        Set(ByVal value As String)
            _BasicPlaceOfReceipt = value
        End Set
    End Property
    Public Property ShipVesselNo() As String
        Get
            Return _ShipVesselNo
        End Get
        Set(ByVal value As String)
            _ShipVesselNo = value
        End Set
    End Property
    Public Property ShipDodumentNo() As String
        Get
            Return _ShipDocumentNo
        End Get
        Set(ByVal value As String)
            _ShipDocumentNo = value
        End Set
    End Property
    Public Property BillOfEntryNo As String
        Get
            Return _BillOfEntryNo
        End Get
        Set(value As String)
            _BillOfEntryNo = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other export fields, this text is written without escaping or date formatting,
    ''' exactly as given.
    ''' </summary>
    Public Property BillOfEntryDate As String
        Get
            Return _BillOfEntryDate
        End Get
        Set(value As String)
            _BillOfEntryDate = value
        End Set
    End Property
    Public Property PortCode As String
        Get
            Return _PortCode
        End Get
        Set(value As String)
            _PortCode = value
        End Set
    End Property
    Public Property DestinationCountry As String
        Get
            Return _DestinationCountry
        End Get
        Set(value As String)
            _DestinationCountry = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts Nothing; VchBaseXML then writes no delivery-note blocks.
    ''' </summary>
    Public Property InvoiceDelNotes() As List(Of DelNoteDetails)
        Get
            Return _InvoiceDelNotes
        End Get
        Set(ByVal value As List(Of DelNoteDetails))
            _InvoiceDelNotes = value
        End Set
    End Property

#End Region

#Region " Properties - Protected Friend "

    ' Builds the base voucher XML that the voucher classes extend.
    Protected Friend Function VchBaseXML(Optional ByVal IsInvoice As YesNo = YesNo.Yes, Optional ByVal Party_Address As String = "", Optional ByVal _IsOptional As Boolean = False) As String

        ' The XML is built by repeated string concatenation and returned without the closing
        ' VOUCHER tag.
        Dim _XmlString As String = ""
        ' Turns the enum name into a type name by replacing underscores with spaces; a member
        ' named A_B becomes "A B".
        Dim _VchType As String = Replace(_VoucherType.ToString, "_", " ")

        '====
        ' Starting Voucher XML Specific Tags
        '====
        _XmlString = "<VOUCHER  "
        ' For Other, the custom VoucherName is used both in the VCHTYPE attribute and in
        ' VOUCHERTYPENAME.
        If _VoucherType = VoucherType.Other Then
            _VchType = _VoucherName
            _XmlString = _XmlString & " VCHTYPE=" & Chr(34) & _VchType & Chr(34) 'If Custom Voucher with Single Entry Then ADD in VchType and VchName.
        Else
            ' ReferenceTo - VchType converted to Name.
            _XmlString = _XmlString & " VCHTYPE=" & Chr(34) & _VchType & Chr(34)
        End If

        'required In VouchersAlterationOnly
        If _ActionType = TallyAction.Alter Or _ActionType = TallyAction.Delete Or _ActionType = TallyAction.Cancel Then
            ' This attribute uses the dd-MMM-yyyy format, while the DATE tag further down uses
            ' yyyyMMdd.
            _XmlString = _XmlString & " Date=" & Chr(34) & Format(_VoucherDate, "dd-MMM-yyyy") & Chr(34)

            ' With no positive Id, only the date and the raw alteration tag go along with the
            ' action.
            If _VoucherId > 0 Then
                _XmlString = _XmlString & " TagName=" & Chr(34) & "MasterId" & Chr(34) & "  TagValue=" & Chr(34) & _VoucherId & Chr(34)
            End If

            ' A space is added even when the tag is the empty default.
            _XmlString = _XmlString & " " & _VoucherAlterationTag

            ' The cancelled flag is set on the instance, and VchBaseXML never clears it, so later
            ' calls on the same instance also take the cancelled path.
            If _ActionType = TallyAction.Cancel Then
                _IsCancelled = YesNo.Yes
            End If
        End If

        ' ACTION is the enum name; the ">" closes the opening tag.
        _XmlString = _XmlString & " ACTION=" & Chr(34) & _ActionType.ToString() & Chr(34) & ">" & vbCrLf
        ' The caller's Party_Address text is inserted raw straight after the opening tag, and only
        ' for vouchers that are not cancelled.
        If _IsCancelled = YesNo.No Then _XmlString = _XmlString & Party_Address

        '====
        ' Adding Basic Voucher Master Tags
        '====
        _XmlString = _XmlString & "<VOUCHERTYPENAME>" & _VchType & "</VOUCHERTYPENAME>" & vbCrLf

        ' VoucherNumber stores raw text, so it is escaped here.
        If _VoucherNo IsNot Nothing Then
            _XmlString = _XmlString & "<VOUCHERNUMBER>" & _TM.ConvXML(Me._VoucherNo) & "</VOUCHERNUMBER>" & vbCrLf
        End If

        _XmlString = _XmlString & "<DATE>" & Format(Me._VoucherDate, "yyyyMMdd") & "</DATE>" & vbCrLf

        If _Narration IsNot Nothing Then
            ' Narration is already escaped by its setter, so it is written as stored.
            _XmlString = _XmlString & "<NARRATION>" & Me._Narration & "</NARRATION>" & vbCrLf
        End If


        ' A cancelled voucher ends here, after the type, number, date and narration, with
        ' ISCANCELLED added and the VOUCHER element still open.
        If _IsCancelled = YesNo.Yes Then
            _XmlString = _XmlString & "<ISCANCELLED>" & _IsCancelled.ToString & "</ISCANCELLED>" & vbCrLf
            Return _XmlString
        End If


        ' No line break follows this tag, unlike most of the others.
        If _ReferenceDate IsNot Nothing Then _XmlString = _XmlString & String.Format("<REFERENCEDATE>{0}</REFERENCEDATE>", _ReferenceDate)

        If _EffectiveDate IsNot Nothing Then
            _XmlString = _XmlString & "<EFFECTIVEDATE>" & Me._EffectiveDate & "</EFFECTIVEDATE>" & vbCrLf
        Else
            _XmlString = _XmlString & "<EFFECTIVEDATE>" & Format(Me._VoucherDate, "yyyyMMdd") & "</EFFECTIVEDATE>" & vbCrLf
        End If
        ' Written with a leading space and no trailing line break.
        If _Reference IsNot Nothing Then _XmlString = _XmlString & " <REFERENCE>" & Me._Reference & "</REFERENCE>"

        If _ClassName IsNot Nothing Then
            _XmlString = _XmlString & "<CLASSNAME>" & Me._ClassName & "</CLASSNAME>" & vbCrLf
        End If

        If _NatureOfSale IsNot Nothing Then
            _XmlString = _XmlString & "<NATUREOFSALES>" & Me._NatureOfSale & "</NATUREOFSALES>" & vbCrLf
        End If

        If _ExciseUnit IsNot Nothing Then
            _XmlString = _XmlString & "<EXCISEUNITNAME>" & Me._ExciseUnit & "</EXCISEUNITNAME>" & vbCrLf
        End If

        If _PostedBy IsNot Nothing Then _XmlString = _XmlString & "<ENTEREDBY>" & _TM.ConvXML(_PostedBy) & "</ENTEREDBY>" & vbCrLf
        If Not String.IsNullOrEmpty(_ResidenceCountry) Then
            _XmlString = _XmlString & String.Format("<COUNTRYOFRESIDENCE>{0}</COUNTRYOFRESIDENCE>" + vbCrLf, _ResidenceCountry)
        End If

        ' And evaluates both operands, so _TM._TallyVersion is read even when the place of supply
        ' is empty.
        If Not _PlaceOfSupply = "" And _TM._TallyVersion >= 3 Then
            _XmlString = _XmlString & String.Format("<PLACEOFSUPPLY>{0}</PLACEOFSUPPLY>" + vbCrLf, _PlaceOfSupply)
        End If
        ' These flags are fixed, except ISOPTIONAL, which follows the _IsOptional parameter.
        _XmlString = _XmlString & "<FORJOBCOSTING>No</FORJOBCOSTING>" & vbCrLf
        If _IsOptional Then
            _XmlString = _XmlString & "<ISOPTIONAL>Yes</ISOPTIONAL>" & vbCrLf
        Else
            _XmlString = _XmlString & "<ISOPTIONAL>No</ISOPTIONAL>" & vbCrLf
        End If
        _XmlString = _XmlString & "<USEFORINTEREST>No</USEFORINTEREST>" & vbCrLf
        _XmlString = _XmlString & "<USEFORGAINLOSS>No</USEFORGAINLOSS>" & vbCrLf
        _XmlString = _XmlString & "<USEFORGODOWNTRANSFER>" & _UserForGodownTransfer.ToString & "</USEFORGODOWNTRANSFER>" & vbCrLf
        _XmlString = _XmlString & "<USEFORCOMPOUND>No</USEFORCOMPOUND>" & vbCrLf

        ' Only None leaves EXCISEOPENING out; Yes and No are written as their names.
        If _IsExciseOpening <> YesNo.None Then
            _XmlString = _XmlString & "<EXCISEOPENING>" & Me._IsExciseOpening.ToString & "</EXCISEOPENING>" & vbCrLf
        End If

        _XmlString = _XmlString & "<USEFORFINALPRODUCTION>No</USEFORFINALPRODUCTION>" & vbCrLf
        _XmlString = _XmlString & "<HASCASHFLOW>Yes</HASCASHFLOW>" & vbCrLf
        ' This writes the method's IsInvoice parameter, which defaults to Yes, not the stored
        ' property.
        _XmlString = _XmlString & "<ISINVOICE>" & IsInvoice.ToString & "</ISINVOICE>" & vbCrLf
        _XmlString = _XmlString & "<MFGJOURNAL>No</MFGJOURNAL>" & vbCrLf
        _XmlString = _XmlString & "<HASDISCOUNTS>" & _HASDiscount.ToString & "</HASDISCOUNTS>" & vbCrLf
        _XmlString = _XmlString & "<ASPAYSLIP>No</ASPAYSLIP>" & vbCrLf
        _XmlString = _XmlString & String.Format("<ISCOSTCENTRE>{0}</ISCOSTCENTRE>" + vbCrLf, _IsCostCenterEnable.ToString)

        ' A member of State with no equivalent (Not_Applicable) falls back to the free-text
        ' StateName, which is escaped here. Any other member is written from its enum name:
        ' "__" becomes "&amp;" and "_" becomes a space. The double underscore must be replaced
        ' first, or it would turn into two spaces. For example, a member named A__B_C is
        ' written as "A&amp;B C".
        If _state = State.Not_Applicable Then
            _XmlString = _XmlString & String.Format("<STATENAME>{0}</STATENAME>" + vbCrLf, _TM.ConvXML(_StateName))
        Else
            _XmlString = _XmlString & String.Format("<STATENAME>{0}</STATENAME>" + vbCrLf, _state.ToString.Replace("__", "&amp;").Replace("_", " "))
        End If

        ' These tags are written on every call; fields that are Nothing or empty produce empty
        ' tags. CONSIGNEEGSTIN is followed by no line break.
        _XmlString = _XmlString & String.Format("<CONSIGNEEPINNUMBER>{0}</CONSIGNEEPINNUMBER>" + vbCrLf, _ConsigneePANNo)
        _XmlString = _XmlString & String.Format("<COSTCENTRENAME>{0}</COSTCENTRENAME>" + vbCrLf, _CostCenterName)
        _XmlString = _XmlString & String.Format("<PARTYGSTIN>{0}</PARTYGSTIN>" + vbCrLf, _PartyGSTINNo)
        _XmlString = _XmlString & String.Format("<CONSIGNEEGSTIN>{0}</CONSIGNEEGSTIN>", _ConsigneeGSTIN)
        _XmlString = _XmlString & String.Format("<ISGSTOVERRIDDEN>{0}</ISGSTOVERRIDDEN>" + vbCrLf, _ISGSTOVERRIDDEN.ToString)


        ' PartyLedgerName is already escaped by its setter.
        If _PartyLedgerName IsNot Nothing Then
            _XmlString = _XmlString & "<PARTYLEDGERNAME>" & _PartyLedgerName & "</PARTYLEDGERNAME>" & vbCrLf
        End If

        '====
        ' Address
        '====
        If _Address IsNot Nothing AndAlso _Address.Count > 0 Then
            ' One ADDRESS element per list line, each escaped, inside a String-typed list; an
            ' empty list writes nothing.
            _XmlString = _XmlString & "<ADDRESS.LIST TYPE=" & Chr(34) & "String" & Chr(34) & ">" & vbCrLf
            For Each _Addr As String In _Address
                _XmlString = _XmlString & "<ADDRESS>" & _TM.ConvXML(_Addr) & "</ADDRESS>" & vbCrLf
            Next
            _XmlString = _XmlString & "</ADDRESS.LIST>" & vbCrLf
        End If

        If _BasicBuyerAddress IsNot Nothing AndAlso _BasicBuyerAddress.Count > 0 Then
            _XmlString = _XmlString & "<BASICBUYERADDRESS.LIST TYPE=" & Chr(34) & "String" & Chr(34) & ">" & vbCrLf
            For Each _Addr As String In _BasicBuyerAddress
                _XmlString = _XmlString & "<BASICBUYERADDRESS>" & _TM.ConvXML(_Addr) & "</BASICBUYERADDRESS>" & vbCrLf
            Next
            _XmlString = _XmlString & "</BASICBUYERADDRESS.LIST>" & vbCrLf
        End If
        '====

        If _BasicOrderTerms <> "" Then
            _XmlString = _XmlString & "<BASICORDERTERMS.LIST TYPE=" & Chr(34) & "String" & Chr(34) & ">" & vbCrLf
            _XmlString = _XmlString & "<BASICORDERTERMS>" & _TM.ConvXML(_BasicOrderTerms) & "</BASICORDERTERMS>" & vbCrLf
            _XmlString = _XmlString & "</BASICORDERTERMS.LIST>" & vbCrLf
        End If

        ' Each export field below is skipped when it equals "" and escaped when written, except
        ' BillOfEntryDate, which is written raw.
        If _FinalDestination <> "" Then
            _XmlString = _XmlString & "<BASICFINALDESTINATION>" & _TM.ConvXML(_FinalDestination) & "</BASICFINALDESTINATION>" & vbCrLf
        End If

        If _PortOfLoading <> "" Then
            _XmlString = _XmlString & "<BASICPORTOFLOADING>" & _TM.ConvXML(_PortOfLoading) & "</BASICPORTOFLOADING>" & vbCrLf
        End If

        If _PortOfDischarge <> "" Then
            _XmlString = _XmlString & "<BASICPORTOFDISCHARGE>" & _TM.ConvXML(_PortOfDischarge) & "</BASICPORTOFDISCHARGE>" & vbCrLf
        End If

        If _ShippedBy <> "" Then
            _XmlString = _XmlString & "<BASICSHIPPEDBY>" & _TM.ConvXML(_ShippedBy) & "</BASICSHIPPEDBY>" & vbCrLf
        End If
        If _EICheckPost <> "" Then
            _XmlString = _XmlString & "<EICHECKPOST>" & _TM.ConvXML(_EICheckPost) & "</EICHECKPOST>" & vbCrLf
        End If
        If _BasicPlaceOfReceipt <> "" Then
            _XmlString = _XmlString & "<BASICPLACEOFRECEIPT>" & _TM.ConvXML(_BasicPlaceOfReceipt) & "</BASICPLACEOFRECEIPT>" & vbCrLf
        End If

        If _ShipVesselNo <> "" Then
            _XmlString = _XmlString & "<BASICSHIPVESSELNO>" & _TM.ConvXML(_ShipVesselNo) & "</BASICSHIPVESSELNO>" & vbCrLf
        End If

        If _ShipDocumentNo <> "" Then
            _XmlString = _XmlString & "<BASICSHIPDOCUMENTNO>" & _TM.ConvXML(_ShipDocumentNo) & "</BASICSHIPDOCUMENTNO>" & vbCrLf
        End If

        If _BillOfEntryNo <> "" Then _XmlString = _XmlString & "<BILLOFENTRYNO>" & _TM.ConvXML(_BillOfEntryNo) & "</BILLOFENTRYNO>" & vbCrLf

        If _BillOfEntryDate <> "" Then _XmlString = _XmlString & "<BILLOFENTRYDATE>" & _BillOfEntryDate & "</BILLOFENTRYDATE>" & vbCrLf

        If _PortCode <> "" Then _XmlString = _XmlString & "<PORTCODE>" & _TM.ConvXML(_PortCode) & "</PORTCODE>" & vbCrLf

        If _DestinationCountry <> "" Then _XmlString = _XmlString & "<BASICDESTINATIONCOUNTRY>" & _TM.ConvXML(_DestinationCountry) & "</BASICDESTINATIONCOUNTRY>" & vbCrLf

        ' In VB, Nothing = "" is True, so a Nothing value counts as empty. An entry with both
        ' values empty is skipped; an entry with one value gets a block holding only that tag.
        ' ShippingDate is written without escaping.
        If _InvoiceDelNotes IsNot Nothing AndAlso _InvoiceDelNotes.Count > 0 Then
            Dim objInvDelNote As DelNoteDetails
            For Each objInvDelNote In _InvoiceDelNotes
                If objInvDelNote.ShippingDate = "" And objInvDelNote.ShipDeliveryNote = "" Then Continue For
                _XmlString = _XmlString & "<INVOICEDELNOTES.LIST>" & vbCrLf
                If Not objInvDelNote.ShippingDate = "" Then _XmlString = _XmlString & "<BASICSHIPPINGDATE>" & objInvDelNote.ShippingDate & "</BASICSHIPPINGDATE>" & vbCrLf

                If Not objInvDelNote.ShipDeliveryNote = "" Then _XmlString = _XmlString & "<BASICSHIPDELIVERYNOTE>" & _TM.ConvXML(objInvDelNote.ShipDeliveryNote) & "</BASICSHIPDELIVERYNOTE>" & vbCrLf
                _XmlString = _XmlString & "</INVOICEDELNOTES.LIST>" & vbCrLf
            Next
        End If

        ' The text stops after the header and list tags; the VOUCHER element is left open.
        Return _XmlString
    End Function
    ''' <summary>
    ''' This and the three helpers below only pass on what _TM reports, so they reflect the latest
    ''' operation of that Tally instance, whichever object ran it.
    ''' </summary>
    Public Function GetLastResponse() As String
        Return _TM.GetLastResponse
    End Function
    Public Function GetLastXML() As String
        Return _TM.GetLastXML
    End Function
    Public Function GetResult() As TallyResult
        Return _TM.GetResult
    End Function
    Public Function GetErrorDetail() As String
        Return _TM.GetErrorDetail
    End Function

#End Region

#Region "UDF"

    ''' <summary>
    ''' Each call appends another fragment to _UDF, so repeated names are added again rather than
    ''' replaced; VchBaseXML does not write _UDF.
    ''' </summary>
    Public Sub AddUDF(UDFName As String, DType As String, Value As String)
        _UDF += _TM.CreateUDF_Case(UDFName, DType, Value)
    End Sub

    ''' <summary>
    ''' Same as the single-value overload, but hands a list of values to CreateUDF_Case.
    ''' </summary>
    Public Sub AddUDF(UDFName As String, DType As String, Values As List(Of String))
        _UDF += _TM.CreateUDF_Case(UDFName, DType, Values)
    End Sub


#End Region

End Class

#Region "CSTForm Class"
''' <summary>
''' The whole fragment is built once in the constructor and never changes; CreateXML returns that
''' same text on every call.
''' </summary>
Public Class CSTForm
    Dim XMLQuery As String = ""
    ''' <summary>
    ''' Issue-side constructor. A None form type leaves out its tag, a Nothing number leaves out its
    ''' tag, and enum names have underscores replaced by spaces.
    ''' </summary>
    Public Sub New(FormIssueType As CSTFormType, IssueNumber As Integer?, FormRecvType As CSTFormType, IssueSeriesNum As Integer?)
        If FormIssueType <> CSTFormType.None Then
            XMLQuery &= "<CSTFORMISSUETYPE>" & Replace(FormIssueType.ToString, "_", " ") & "</CSTFORMISSUETYPE>" & vbCrLf
        End If
        If IssueNumber.HasValue Then
            XMLQuery &= "<CSTFORMISSUENUMBER>" & IssueNumber & "</CSTFORMISSUENUMBER>" & vbCrLf
        End If
        If FormRecvType <> CSTFormType.None Then
            XMLQuery &= "<CSTFORMRECVTYPE>" & Replace(FormRecvType.ToString, "_", " ") & "</CSTFORMRECVTYPE>" & vbCrLf
        End If
        If IssueSeriesNum.HasValue Then
            XMLQuery &= "<CSTFORMISSUESERIESNUM>" & IssueSeriesNum & "</CSTFORMISSUESERIESNUM>" & vbCrLf
        End If
    End Sub
    ''' <summary>
    ''' Receipt-side constructor. It always writes an empty CSTFORMISSUETYPE, writes the date as
    ''' yyyyMMdd, and omits the number and series tags only when they are Nothing. An empty string
    ''' still gives an empty tag, and the values are not escaped.
    ''' </summary>
    Public Sub New(FormRecvType As CSTFormType, RecvDate As Date?, RecvNum As String, RecvSeriesNum As String)
        If RecvDate.HasValue Then
            XMLQuery &= "<CSTFORMRECVDATE>" & Format(RecvDate, "yyyyMMdd") & "</CSTFORMRECVDATE>" & vbCrLf
        End If
        XMLQuery &= "<CSTFORMISSUETYPE/>" & vbCrLf
        If FormRecvType <> CSTFormType.None Then
            XMLQuery &= "<CSTFORMRECVTYPE>" & Replace(FormRecvType.ToString, "_", " ") & "</CSTFORMRECVTYPE>" & vbCrLf
        End If
        If RecvNum IsNot Nothing Then
            XMLQuery &= "<CSTFORMRECVNUMBER>" & RecvNum & "</CSTFORMRECVNUMBER>" & vbCrLf
        End If
        If RecvSeriesNum IsNot Nothing Then
            XMLQuery &= "<CSTFORMRECVSERIESNUM>" & RecvSeriesNum & "</CSTFORMRECVSERIESNUM>" & vbCrLf
        End If
    End Sub
    Public Function CreateXML() As String
        Return XMLQuery
    End Function
End Class
#End Region
