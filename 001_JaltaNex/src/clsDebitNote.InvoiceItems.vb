' Holds the line-level data for a debit note and derives each line's money values. The debit note
' class gains an enumeration of invoice kinds. InvoiceItem keeps quantities, rates, discount,
' freight and tax figures, and computes its gross, discount and net amounts each time they are
' read. Reading ItemAmount first backs a pre-tax Rate out of RateInclusiveTax when the line is
' tax-inclusive, then uses ItemGrossAmount and DiscountAmount, so quantity, rates, tax percentage
' and discount must all be set before it is read. InvoiceGSTItem carries one line's GST rates,
' amounts and totals, each rounded to two places when read, while InvoiceOtherTax and DNBNBatchNo
' are plain name-and-value holders.
Partial Public Class clsDebitNote
    Inherits clsUtility
    Implements IERP_Sales

    ''' <summary>
    ''' The members carry explicit values that are not consecutive, so any stored or compared code
    ''' must use these numbers rather than the members' order.
    ''' </summary>
    Public Enum InvoiceTypes
        SI = 0
        SIWSO = 7
    End Enum
End Class


''' <summary>
''' A mutable line record. Most properties store and return their field as set. ItemGrossAmount,
''' ItemGrossAmountInclusiveTax, ItemAmount and DiscountAmount are computed from other members on
''' every read, and several money values are rounded to two places only when read.
''' </summary>
Public Class InvoiceItem

    Protected _ItemName As String = ""
    Protected _ItemID As Integer = 0
    Protected _BaseQty As Double = 0
    Protected _AltQty As Double = 0
    Protected _PackQty As Double = 0
    Protected _CostPrice As Double = 0
    Protected _Rate As Double = 0
    Protected _DiscountPer As Double = 0
    Protected _CVDorExcise As Double = 0
    Protected _EduCessOnCVD As Double = 0
    Protected _HEduCessOnCVD As Double = 0
    Protected _ADC As Double = 0
    Protected _CustomDuty As Double = 0
    Protected _DutyPerUnit As Double = 0
    Protected _CSTRate As Double = 0
    Protected _DiscountAmount As Double = 0
    Protected _ExportRate As Double = 0
    Protected _ExportGrossAmount As Double = 0
    Protected _ExportDiscountAmount As Double = 0
    Protected _ExportAmount As Double = 0
    Protected _VATRate As Double = 0
    Protected _CSTAmount As Double = 0
    Protected _VATCSTAssessableValue As Double = 0
    Protected _ExcisableAmount As Double = 0
    Protected _VATAmount As Double = 0
    Protected _ExciseAmount As Double = 0
    Protected _DeliveryNoteDetalID As Integer = 0
    Protected _SalesInvoiceDetailID As Integer = 0
    Protected dtItem As New DataTable

    Protected _ItemCategory As Integer = 0
    ''' <summary>
    ''' Declared Decimal while the GSTasseablevalue property exposes Double, so every set and get
    ''' converts between the two types.
    ''' </summary>
    Protected _GSTasseablevalue As Decimal = 0
    Protected _hsnclassificationid As Integer = 0
    Protected _GSTTaxRate As Double = 0
    Protected _IsInclusiveOfTax As Boolean = False
    ''' <summary>
    ''' The sole input to the tax-inclusive path: ItemAmount derives Rate from it, and
    ''' ItemGrossAmountInclusiveTax multiplies it by BaseQty.
    ''' </summary>
    Private _RateInclusiveTax As Double
    ''' <summary>
    ''' These three fields only cache the last value their matching getter computed, and no other
    ''' code here writes them, so each is out of date until its property is read again.
    ''' </summary>
    Protected _ItemAmount As Double = 0
    Protected _ItemGrossAmount As Double = 0
    Protected _ItemGrossAmountInclusiveTax As Double = 0
#Region "Properties"

    Public Property ItemName() As String
        Get
            Return _ItemName
        End Get
        Set(ByVal value As String)
            _ItemName = value
        End Set
    End Property
    Public Property ItemID() As Integer
        Get
            Return _ItemID
        End Get
        Set(ByVal value As Integer)
            _ItemID = value
        End Set
    End Property
    Public Property BaseQty() As Double
        Get
            Return _BaseQty
        End Get
        Set(ByVal value As Double)
            _BaseQty = value
        End Set
    End Property
    Public Property AltQty() As Double
        Get
            Return _AltQty
        End Get
        Set(ByVal value As Double)
            _AltQty = value
        End Set
    End Property
    Public Property PackQty() As Double
        Get
            Return _PackQty
        End Get
        Set(ByVal value As Double)
            _PackQty = value
        End Set
    End Property

    Public Property CostPrice() As Double
        Get
            Return _CostPrice
        End Get
        Set(ByVal value As Double)
            _CostPrice = value
        End Set
    End Property

    ''' <summary>
    ''' Has an effect only inside ItemAmount, and only together with a nonzero TaxPercentage.
    ''' </summary>
    Public Property IsInclusiveOfTax() As Boolean
        Get
            Return _IsInclusiveOfTax
        End Get
        Set(ByVal value As Boolean)
            _IsInclusiveOfTax = value
        End Set
    End Property

    ''' <summary>
    ''' On a tax-inclusive line, reading ItemAmount overwrites this value, so whatever the caller
    ''' set is replaced by the rate derived from RateInclusiveTax.
    ''' </summary>
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = value
        End Set
    End Property

    Public Property RateInclusiveTax() As Double
        Get
            Return _RateInclusiveTax
        End Get
        Set(ByVal value As Double)
            _RateInclusiveTax = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Object but backed by a Double field, so assigned values are converted to Double on
    ''' set. The getter returns a boxed Double, which makes comparisons such as DiscountPer &lt;&gt;
    ''' 0 in this class resolve late.
    ''' </summary>
    Public Property DiscountPer() As Object
        Get
            Return _DiscountPer
        End Get
        Set(ByVal value As Object)
            _DiscountPer = value
        End Set
    End Property

    ''' <summary>
    ''' Net line amount: gross less discount, less freight, rounded to two places. Reading it can
    ''' also change Rate, which in turn changes what ItemGrossAmount and DiscountAmount return
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property ItemAmount() As Double
        Get
            Dim itemamt As Double = 0
            ' Tax-inclusive lines rewrite Rate as a side effect of this read. For example,
            ' TaxPercentage 18 and RateInclusiveTax 100 give 100*100/118 = 84.7457..., which
            ' rounds to 84.75. A zero TaxPercentage skips this step and leaves Rate as the caller
            ' set it.
            If IsInclusiveOfTax AndAlso Not TaxPercentage = 0 Then
                Rate = RateInclusiveTax * 100 / (100 + TaxPercentage)
                Rate = Math.Round(Rate, 2, MidpointRounding.AwayFromZero)
            End If
            ' A percentage discount wins over a fixed one: when both are set, only DiscountPer is
            ' applied. Example: Rate 100 and BaseQty 5 give a gross of 500, and DiscountPer 10
            ' then gives 500 - 50 = 450.
            If DiscountPer <> 0 Then
                itemamt = Math.Round(ItemGrossAmount - ((ItemGrossAmount * DiscountPer) / 100), 2, MidpointRounding.AwayFromZero)
            ElseIf Not DiscountAmount = 0 Then
                itemamt = ItemGrossAmount - DiscountAmount
            Else
                itemamt = ItemGrossAmount
            End If

            ' Freight is subtracted, not added, and the value read here is already rounded by its
            ' getter. Continuing the example, 450 with ItemFreightAmount 20 gives 430.
            If Not ItemFreightAmount = 0 Then
                itemamt = itemamt - ItemFreightAmount
            End If
            ' The final figure is rounded away from zero to two places and also cached in
            ' _ItemAmount.
            Me._ItemAmount = Math.Round(itemamt, 2, MidpointRounding.AwayFromZero)
            Return Me._ItemAmount
        End Get
    End Property

    Public Property CVDOrExcise() As Double
        Get
            Return _CVDorExcise
        End Get
        Set(ByVal value As Double)
            _CVDorExcise = value
        End Set
    End Property

    Public Property EduCessOnCVD() As Double
        Get
            Return _EduCessOnCVD
        End Get
        Set(ByVal value As Double)
            _EduCessOnCVD = value
        End Set
    End Property

    Public Property HEduCessOnCVD() As Double
        Get
            Return _HEduCessOnCVD
        End Get
        Set(ByVal value As Double)
            _HEduCessOnCVD = value
        End Set
    End Property

    Public Property ADC() As Double
        Get
            Return _ADC
        End Get
        Set(ByVal value As Double)
            _ADC = value
        End Set
    End Property

    Public Property CustomDuty() As Double
        Get
            Return _CustomDuty
        End Get
        Set(ByVal value As Double)
            _CustomDuty = value
        End Set
    End Property

    Public Property DutyPerUnit() As Double
        Get
            Return _DutyPerUnit
        End Get
        Set(ByVal value As Double)
            _DutyPerUnit = value
        End Set
    End Property

    Public Property CSTRate() As Double
        Get
            Return _CSTRate
        End Get
        Set(ByVal value As Double)
            _CSTRate = value
        End Set
    End Property

    ''' <summary>
    ''' Unrounded Rate times BaseQty, taken before any discount. Because ItemAmount may rewrite
    ''' Rate, reading this first on a tax-inclusive line returns a value based on the earlier Rate.
    ''' </summary>
    Public ReadOnly Property ItemGrossAmount() As Double
        Get
            _ItemGrossAmount = Me.Rate * Me.BaseQty
            Return _ItemGrossAmount
        End Get
    End Property

    ''' <summary>
    ''' Uses RateInclusiveTax directly and ignores discount and freight. For example,
    ''' RateInclusiveTax 118 and BaseQty 5 give 590.
    ''' </summary>
    Public ReadOnly Property ItemGrossAmountInclusiveTax() As Double
        Get
            _ItemGrossAmountInclusiveTax = Me.RateInclusiveTax * Me.BaseQty
            Return _ItemGrossAmountInclusiveTax
        End Get
    End Property

    ''' <summary>
    ''' When DiscountPer is nonzero, the getter ignores any stored amount and returns that
    ''' percentage of ItemGrossAmount, e.g. 10 percent of 500 is 50.00. The setter still writes
    ''' _DiscountAmount, which is returned again once DiscountPer goes back to zero.
    ''' </summary>
    Public Property DiscountAmount() As Double
        Get
            If Not _DiscountPer = 0 Then

                Return Math.Round((Me.ItemGrossAmount * Me.DiscountPer) / 100, 2, MidpointRounding.AwayFromZero)
            Else
                Return Math.Round(_DiscountAmount, 2, MidpointRounding.AwayFromZero)
            End If
        End Get
        Set(ByVal value As Double)
            _DiscountAmount = value
        End Set
    End Property

    Public Property ExportRate() As Double
        Get
            Return _ExportRate
        End Get
        Set(ByVal value As Double)
            _ExportRate = value
        End Set
    End Property

    Public Property ExportGrossAmount() As Double
        Get
            Return _ExportGrossAmount
        End Get
        Set(ByVal value As Double)
            _ExportGrossAmount = value
        End Set
    End Property

    Public Property ExportDiscountAmount() As Double
        Get
            Return _ExportDiscountAmount
        End Get
        Set(ByVal value As Double)
            _ExportDiscountAmount = value
        End Set
    End Property

    Public Property ExportAmount() As Double
        Get
            Return _ExportAmount
        End Get
        Set(ByVal value As Double)
            _ExportAmount = value
        End Set
    End Property

    Public Property VATRAte() As Double
        Get
            Return _VATRate
        End Get
        Set(ByVal value As Double)
            _VATRate = value
        End Set
    End Property

    ''' <summary>
    ''' CSTAmount, VATCSTAssessableValue, VATAmount and ItemFreightAmount keep the full value in
    ''' their field and round only on read. For example, 2.125 is stored as is and read back as
    ''' 2.13.
    ''' </summary>
    Public Property CSTAmount() As Double
        Get
            Return Math.Round(_CSTAmount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Double)
            _CSTAmount = value
        End Set
    End Property

    Public Property VATCSTAssessableValue() As Double
        Get
            Return Math.Round(_VATCSTAssessableValue, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Double)
            _VATCSTAssessableValue = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the VAT and CST amounts, ExcisableAmount and ExciseAmount are returned exactly as
    ''' stored, with no rounding.
    ''' </summary>
    Public Property ExcisableAmount() As Double
        Get
            Return _ExcisableAmount
        End Get
        Set(ByVal value As Double)
            _ExcisableAmount = value
        End Set
    End Property

    Public Property VATAmount() As Double
        Get
            Return Math.Round(_VATAmount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Double)
            _VATAmount = value
        End Set
    End Property

    Public Property ExciseAmount() As Double
        Get
            Return _ExciseAmount
        End Get
        Set(ByVal value As Double)
            _ExciseAmount = value
        End Set
    End Property

    Public Property DeliveryNoteDetailID() As Integer
        Get
            Return _DeliveryNoteDetalID
        End Get
        Set(ByVal value As Integer)
            _DeliveryNoteDetalID = value
        End Set
    End Property

    Public Property SalesInvoiceDetailID() As Integer
        Get
            Return _SalesInvoiceDetailID
        End Get
        Set(ByVal value As Integer)
            _SalesInvoiceDetailID = value
        End Set
    End Property

    Protected _InwardChallanDetailID As Integer = 0
    Public Property InwardChallanDetailID() As Integer
        Get
            Return _InwardChallanDetailID
        End Get
        Set(ByVal value As Integer)
            _InwardChallanDetailID = value
        End Set
    End Property

    Public Property ItemCategory() As Integer
        Get
            Return _ItemCategory
        End Get
        Set(ByVal value As Integer)
            _ItemCategory = value
        End Set
    End Property

    ''' <summary>
    ''' ItemAmount treats this as a percentage, and only a nonzero value makes it derive Rate from
    ''' RateInclusiveTax.
    ''' </summary>
    Protected _TaxPercentage As Double
    Public Property TaxPercentage() As Double
        Get
            Return _TaxPercentage
        End Get
        Set(ByVal value As Double)
            _TaxPercentage = value
        End Set
    End Property

    Protected _Conversion As Double = 0
    Public Property Conversion() As Double
        Get
            Return _Conversion
        End Get
        Set(ByVal value As Double)
            _Conversion = value
        End Set
    End Property

    Protected _Denominator As Double = 0
    Public Property Denominator() As Double
        Get
            Return _Denominator
        End Get
        Set(ByVal value As Double)
            _Denominator = value
        End Set
    End Property

    ''' <summary>
    ''' Stored unrounded. ItemAmount subtracts the rounded value that the property returns.
    ''' </summary>
    Protected _ItemFreightAmount As Double
    Public Property ItemFreightAmount() As Double
        Get
            Return Math.Round(_ItemFreightAmount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Double)
            _ItemFreightAmount = value
        End Set
    End Property

    Protected _IsParty As Boolean = False
    ''' <summary>
    ''' When any item of the note has this set, ValidateMasters reads the freight amounts from the
    ''' item attribute.
    ''' </summary>
    Public Property IsParty() As Boolean
        Get
            Return _IsParty
        End Get
        Set(ByVal value As Boolean)
            _IsParty = value
        End Set
    End Property

    Protected _ChargesTypeId As Integer = 0
    ''' <summary>
    ''' 1 marks a freight line.
    ''' </summary>
    Public Property ChargesTypeId() As Integer
        Get
            Return _ChargesTypeId
        End Get
        Set(ByVal value As Integer)
            _ChargesTypeId = value
        End Set
    End Property

    Protected _BalanceAmount As Double = 0
    Public Property BalanceAmount() As Double
        Get
            Return _BalanceAmount
        End Get
        Set(ByVal value As Double)
            _BalanceAmount = value
        End Set
    End Property

    Protected _ItemFreightFromItemAttribute As Boolean
    Public Property ItemFreightFromItemAttribute() As Boolean
        Get
            Return _ItemFreightFromItemAttribute
        End Get
        Set(ByVal value As Boolean)
            _ItemFreightFromItemAttribute = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The setter converts the Double into the Decimal field and the getter converts it back, so
    ''' every value passes through Decimal on its way in and out.
    ''' </summary>
    Public Property GSTasseablevalue As Double
        Get
            Return Convert.ToDouble(_GSTasseablevalue)
        End Get
        Set(ByVal value As Double)
            _GSTasseablevalue = value
        End Set
    End Property


    Public Property GSTTaxRate As Double
        Get
            Return _GSTTaxRate
        End Get
        Set(ByVal value As Double)
            _GSTTaxRate = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Double but stored as Integer. The setter's CInt rounds halves to the nearest even
    ''' number, so 2.5 is kept as 2 and 3.5 as 4, and the getter always returns a whole number.
    ''' </summary>
    Public Property hsnclassificationid As Double
        Get
            Return _hsnclassificationid
        End Get
        Set(ByVal value As Double)
            _hsnclassificationid = CInt(value)
        End Set
    End Property


End Class


''' <summary>
''' Holds one line's GST split. The Decimal fields keep the exact assigned values, and every rate,
''' amount and total getter rounds to two places away from zero, so a stored 12.345 reads back as
''' 12.35. Nothing here computes amounts from rates or checks that they add up to gsttotal or
''' itemtotal.
''' </summary>
Public Class InvoiceGSTItem

    Protected invoiceid As Integer = 0
    Protected _invoicedetailid As Integer = 0
    Protected _gstItemid As Integer = 0
    Protected _igstrate As Decimal = 0
    Protected _cgstrate As Decimal = 0
    Protected _sgstrate As Decimal = 0
    Protected _gstcessrate As Decimal = 0
    Protected _igstamount As Decimal = 0
    Protected _cgstamount As Decimal = 0
    Protected _sgstamount As Decimal = 0
    Protected _gstcessamount As Decimal = 0
    Protected _gst_asseablevalue As Decimal = 0
    Protected _sodetailid As Integer = 0
    Protected _taxtemplateid As Integer = 0
    Protected _taxid As Integer = 0
    Protected _gsttotal As Decimal = 0
    Protected _itemtotal As Decimal = 0

    ''' <summary>
    ''' gstItemid and the id properties below it return exactly what was set, with no rounding.
    ''' </summary>
    Public Property gstItemid() As Integer
        Get
            Return _gstItemid
        End Get
        Set(ByVal value As Integer)
            _gstItemid = value
        End Set
    End Property

    Public Property igstrate() As Decimal
        Get
            Return Math.Round(_igstrate, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _igstrate = value
        End Set
    End Property

    Public Property cgstrate() As Decimal
        Get
            Return Math.Round(_cgstrate, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _cgstrate = value
        End Set
    End Property

    Public Property sgstrate() As Decimal
        Get
            Return Math.Round(_sgstrate, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _sgstrate = value
        End Set
    End Property

    Public Property gstcessrate() As Decimal
        Get
            Return Math.Round(_gstcessrate, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _gstcessrate = value
        End Set
    End Property
    Public Property igstamount() As Decimal
        Get
            Return Math.Round(_igstamount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _igstamount = value
        End Set
    End Property

    Public Property cgstamount() As Decimal
        Get
            Return Math.Round(_cgstamount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _cgstamount = value
        End Set
    End Property

    Public Property sgstamount() As Decimal
        Get
            Return Math.Round(_sgstamount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _sgstamount = value
        End Set
    End Property

    Public Property gstcessamount() As Decimal
        Get
            Return Math.Round(_gstcessamount, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _gstcessamount = value
        End Set
    End Property

    Public Property gst_asseablevalue() As Decimal
        Get
            Return Math.Round(_gst_asseablevalue, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _gst_asseablevalue = value
        End Set
    End Property

    Public Property invoicedetailid() As Integer
        Get
            Return _invoicedetailid
        End Get
        Set(ByVal value As Integer)
            _invoicedetailid = value
        End Set
    End Property

    Public Property sodetailid() As Integer
        Get
            Return _sodetailid
        End Get
        Set(ByVal value As Integer)
            _sodetailid = value
        End Set
    End Property

    Public Property taxtemplateid() As Integer
        Get
            Return _taxtemplateid
        End Get
        Set(ByVal value As Integer)
            _taxtemplateid = value
        End Set
    End Property

    Public Property taxid() As Integer
        Get
            Return _taxid
        End Get
        Set(ByVal value As Integer)
            _taxid = value
        End Set
    End Property

    Public Property gsttotal() As Decimal
        Get
            Return Math.Round(_gsttotal, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _gsttotal = value
        End Set
    End Property

    Public Property itemtotal() As Decimal
        Get
            Return Math.Round(_itemtotal, 2, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal value As Decimal)
            _itemtotal = value
        End Set
    End Property

End Class

''' <summary>
''' Pairs a tax name with its rate, both stored and returned unchanged. Until set, the name is an
''' empty string and the rate is zero.
''' </summary>
Public Class InvoiceOtherTax

    Protected _OtherTaxName As String = ""
    Protected _OtherTaxRate As Double = 0

#Region "Properties"
    Public Property OtherTaxName() As String
        Get
            Return _OtherTaxName
        End Get
        Set(ByVal value As String)
            _OtherTaxName = value
        End Set
    End Property

    Public Property OtherTaxRate() As Double
        Get
            Return _OtherTaxRate
        End Get
        Set(ByVal value As Double)
            _OtherTaxRate = value
        End Set
    End Property
#End Region
End Class

''' <summary>
''' Pairs a batch id with its batch number, which default to 0 and an empty string. Nothing here
''' links the two or validates either value.
''' </summary>
Public Class DNBNBatchNo

    Protected _Batchid As Integer = 0
    Protected _BatchNo As String = ""

#Region "Properties"
    Public Property Batchid() As Integer
        Get
            Return _Batchid
        End Get
        Set(ByVal value As Integer)
            _Batchid = value
        End Set
    End Property

    Public Property BatchNo() As String
        Get
            Return _BatchNo
        End Get
        Set(ByVal value As String)
            _BatchNo = value
        End Set
    End Property
#End Region
End Class
