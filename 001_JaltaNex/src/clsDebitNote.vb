' Holds one sales note in memory: header values, items, GST items, other taxes and free-form field
' values, each set from outside through properties or the Add methods. Assigning Connection loads
' the column layouts of the delivery-note and invoice tables as empty DataTables, plus every
' crmapping row, so Connection must be set before any member that queries through _Connection.
' ImportSale is the main entry: it calls ValidateMasters, loads the active taxes of type 2 into
' dtTaxes_VAT, and then returns whatever CalculateTax gives for TaxTemplateID. GetItemCostPrice
' and UpdateLastConsumptionDate build SQL text from BranchID and their arguments, and can run
' inside a transaction the caller passes in.
Imports Devart.Data.PostgreSql
Imports InterfacePortal


Partial Public Class clsDebitNote : Inherits clsUtility : Implements IERP_Sales
    ''' <summary>
    ''' Starts as an empty table; the Connection setter replaces it with a zero-row table that has
    ''' the columns of sale_deliverynote, and the fields below it are replaced in the same way.
    ''' </summary>
    Dim dtDNDB As New DataTable

    Dim dtDNDetailDB As New DataTable
    Dim dtDNOtherDetailDB As New DataTable
    Dim dtInvoiceDB As New DataTable
    Dim dtInvoiceDetailDB As New DataTable
    Dim dtInvoiceGSTDetailDB As New DataTable
    Dim dtInvoiceTaxDB As New DataTable
    Dim dtInvoiceOFDB As New DataTable
    Dim dtDNBatchDetailDB As New DataTable
    ''' <summary>
    ''' Unlike the other cached tables, this one is loaded by the Connection setter with every row
    ''' of crmapping, not just the column layout.
    ''' </summary>
    Dim dtSIMapping As New DataTable
    ''' <summary>
    ''' Public so a caller can share one transaction with this object; GetItemCostPrice has a ByRef
    ''' parameter of the same name, which hides this field inside that method.
    ''' </summary>
    Public objTransaction As PgSqlTransaction

    Dim strGenerateSeriesQuery As String = ""

    ''' <summary>
    ''' Stays Nothing until ImportSale fills it, and each ImportSale call replaces it with a freshly
    ''' queried table.
    ''' </summary>
    Dim dtTaxes_VAT As DataTable
    Dim IsGSTCalculationOnShippingSite As Boolean = False
    Dim DtBatchStock As New DataTable
    Dim IsAutoBatchConsumeSI As Boolean = False
    Dim FrmOrVoucherTypeid As Integer = 0
    Dim iSeriesID As Integer = 0
    Dim _InvoiceNo As String
    ''' <summary>
    ''' Setting the number also rebuilds InvNo, so the two never drift apart; for example, setting
    ''' "DN-5" makes InvNo "Invoice No:DN-5 ", trailing space included.
    ''' </summary>
    Public Property InvoiceNo() As String
        Get
            Return _InvoiceNo
        End Get
        Set(ByVal value As String)
            _InvoiceNo = value
            InvNo = "Invoice No:" & Me.InvoiceNo & " "
        End Set
    End Property
    Dim _InvoiceDate As Date
    Public Property InvoiceDate() As Date
        Get
            Return _InvoiceDate
        End Get
        Set(ByVal value As Date)
            _InvoiceDate = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to SI when the caller never assigns a type.
    ''' </summary>
    Dim _InvoiceType As InvoiceTypes = InvoiceTypes.SI
    Public Property InvoiceType() As InvoiceTypes
        Get
            Return _InvoiceType
        End Get
        Set(ByVal value As InvoiceTypes)
            _InvoiceType = value
        End Set
    End Property

    ''' <summary>
    ''' The defaults of CurrencyID, CurrencyName and ExchangeRate are independent; changing one of
    ''' them does not update the other two.
    ''' </summary>
    Dim _CurrencyID As Integer = 1
    Public Property CurrencyID() As Integer
        Get
            Return _CurrencyID
        End Get
        Set(ByVal value As Integer)
            _CurrencyID = value
        End Set
    End Property

    Dim _CurrencyName As String = "INR"
    Public Property CurrencyName() As String
        Get
            Return _CurrencyName
        End Get
        Set(ByVal value As String)
            _CurrencyName = value
        End Set
    End Property

    Dim _ExchangeRate As Double = 1
    Public Property ExchangeRate() As Double
        Get
            Return _ExchangeRate
        End Get
        Set(ByVal value As Double)
            _ExchangeRate = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing value means no removal date was given; the issue date and both times below follow
    ''' the same rule.
    ''' </summary>
    Dim _GoodsRemovalDate As Nullable(Of Date)
    Public Property GoodsRemovalDate() As Nullable(Of Date)
        Get
            Return _GoodsRemovalDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _GoodsRemovalDate = value
        End Set
    End Property
    Dim _GoodsIssueDate As Nullable(Of Date)
    Public Property GoodsIssueDate() As Nullable(Of Date)
        Get
            Return _GoodsIssueDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _GoodsIssueDate = value
        End Set
    End Property

    Dim _PartyID As Integer
    Public Property PartyID() As Integer
        Get
            Return _PartyID
        End Get
        Set(ByVal value As Integer)
            _PartyID = value
        End Set
    End Property

    Dim _PartyName As String
    Public Property PartyName() As String
        Get
            Return _PartyName
        End Get
        Set(ByVal value As String)
            _PartyName = value
        End Set
    End Property

    Dim _BillingAddress As String = ""
    Public Property BillingAddress() As String
        Get
            Return _BillingAddress
        End Get
        Set(ByVal value As String)
            _BillingAddress = value
        End Set
    End Property

    Dim _ShippingAddress As String = ""
    Public Property ShippingAddress() As String
        Get
            Return _ShippingAddress
        End Get
        Set(ByVal value As String)
            _ShippingAddress = value
        End Set
    End Property

    Dim _SupplierID As Integer = 0
    Public Property SupplierID() As Integer
        Get
            Return _SupplierID
        End Get
        Set(ByVal value As Integer)
            _SupplierID = value
        End Set
    End Property

    Dim _SupplierName As String = ""
    Public Property SupplierName() As String
        Get
            Return _SupplierName
        End Get
        Set(ByVal value As String)
            _SupplierName = value
        End Set
    End Property


    Dim _GrossTotal As Double = 0
    ''' <summary>
    ''' Recomputed on every read as the sum of ItemAmount over the items added through
    ''' AddInvoiceItem; the backing field only keeps the last result. An empty list gives 0, and
    ''' items of 100 and 250.5 give 350.5.
    ''' </summary>
    Public ReadOnly Property GrossTotal() As Double
        Get
            _GrossTotal = _InvoiceItemList.Sum(Function(p) p.ItemAmount)
            Return _GrossTotal
        End Get
    End Property

    Dim _NetTotal As Double = 0
    ''' <summary>
    ''' Not derived from the items, unlike GrossTotal; it holds only what was last assigned.
    ''' </summary>
    Public Property NetTotal() As Double
        Get
            Return _NetTotal
        End Get
        Set(ByVal value As Double)
            _NetTotal = value
        End Set
    End Property

    Dim _BranchID As Integer = 0
    Public Property BranchID() As Integer
        Get
            Return _BranchID
        End Get
        Set(ByVal value As Integer)
            _BranchID = value
        End Set
    End Property

    Dim _BranchName As String = ""
    Public Property BranchName() As String
        Get
            Return _BranchName
        End Get
        Set(ByVal value As String)
            _BranchName = value
        End Set
    End Property
    Dim _IsTradingInvoice As Boolean = False
    Public Property IsTradingInvoice() As Boolean
        Get
            Return _IsTradingInvoice
        End Get
        Set(ByVal value As Boolean)
            _IsTradingInvoice = value
        End Set
    End Property


    Dim _TaxTemplateID As Integer = 0
    Public Property TaxTemplateID() As Integer
        Get
            Return _TaxTemplateID
        End Get
        Set(ByVal value As Integer)
            _TaxTemplateID = value
        End Set
    End Property

    Dim _TaxTemplateName As String = ""
    Public Property TaxTemplateName() As String
        Get
            Return _TaxTemplateName
        End Get
        Set(ByVal value As String)
            _TaxTemplateName = value
        End Set
    End Property

    Dim _GoodsRemovalTime As Nullable(Of TimeSpan)
    Public Property GoodsRemovalTime() As Nullable(Of TimeSpan)
        Get
            Return _GoodsRemovalTime
        End Get
        Set(ByVal value As Nullable(Of TimeSpan))
            _GoodsRemovalTime = value
        End Set
    End Property
    Dim _GoodsIssueTime As Nullable(Of TimeSpan)
    Public Property GoodsIssueTime() As Nullable(Of TimeSpan)
        Get
            Return _GoodsIssueTime
        End Get
        Set(ByVal value As Nullable(Of TimeSpan))
            _GoodsIssueTime = value
        End Set
    End Property

    Dim _ExportGrossTotal As Double = 0
    Public Property ExportGrossTotal() As Double
        Get
            Return _ExportGrossTotal
        End Get
        Set(ByVal value As Double)
            _ExportGrossTotal = value
        End Set
    End Property

    Dim _ExportNetTotal As Double = 0
    Public Property ExportNetTotal() As Double
        Get
            Return _ExportNetTotal
        End Get
        Set(ByVal value As Double)
            _ExportNetTotal = value
        End Set
    End Property

    Dim _IsExportInvoice As Boolean = False
    Public Property IsExportInvoice() As Boolean
        Get
            Return _IsExportInvoice
        End Get
        Set(ByVal value As Boolean)
            _IsExportInvoice = value
        End Set
    End Property

    Dim _Narration As String = ""
    Public Property Narration() As String
        Get
            Return _Narration
        End Get
        Set(ByVal value As String)
            _Narration = value
        End Set
    End Property

    Dim _CustomerPONo As String = ""
    Public Property CustomerPONo() As String
        Get
            Return _CustomerPONo
        End Get
        Set(ByVal value As String)
            _CustomerPONo = value
        End Set
    End Property

    Dim _CustomerPODate As Date
    ''' <summary>
    ''' A plain Date, not Nullable, so an unset PO date reads as Date's minimum value rather than
    ''' Nothing.
    ''' </summary>
    Public Property CustomerPODate() As Date
        Get
            Return _CustomerPODate
        End Get
        Set(ByVal value As Date)
            _CustomerPODate = value
        End Set
    End Property

    Dim _BillingName As String = ""
    Public Property BillingName() As String
        Get
            Return _BillingName
        End Get
        Set(ByVal value As String)
            _BillingName = value
        End Set
    End Property

    Dim _ShippingName As String = ""
    Public Property ShippingName() As String
        Get
            Return _ShippingName
        End Get
        Set(ByVal value As String)
            _ShippingName = value
        End Set
    End Property

    ' Stores info of ARE1 No.
    Dim _ARE1_No As String = ""
    Public Property ARE1No() As String
        Get
            Return _ARE1_No
        End Get
        Set(ByVal value As String)
            _ARE1_No = value
        End Set
    End Property


    Dim _StoreName As String = ""
    Public Property StoreName() As String
        Get
            Return _StoreName
        End Get
        Set(ByVal value As String)
            _StoreName = value
        End Set
    End Property

    Dim _StoreID As Integer = 0
    Public Property StoreID() As Integer
        Get
            Return _StoreID
        End Get
        Set(ByVal value As Integer)
            _StoreID = value
        End Set
    End Property

    Dim _ClientID As Integer = 0
    Public Property ClientID() As Integer
        Get
            Return _ClientID
        End Get
        Set(ByVal value As Integer)
            _ClientID = value
        End Set
    End Property


    Protected _PartyWiseUniqueNo As String
    ''' <summary>
    ''' The protected backing fields from here on can also be reached directly by derived classes,
    ''' without going through the property.
    ''' </summary>
    Public Property PartyWiseUniqueNo() As String
        Get
            Return _PartyWiseUniqueNo
        End Get
        Set(ByVal value As String)
            _PartyWiseUniqueNo = value
        End Set
    End Property


    Protected _IsInclusiveOfTax As Boolean = False
    Public Property IsInclusiveOfTax() As Boolean
        Get
            Return _IsInclusiveOfTax
        End Get
        Set(ByVal value As Boolean)
            _IsInclusiveOfTax = value
        End Set
    End Property


    Protected _SalesVoucherType As String
    Public Property SalesVoucherType() As String
        Get
            Return _SalesVoucherType
        End Get
        Set(ByVal value As String)
            _SalesVoucherType = value
        End Set
    End Property


    Dim _IsInvoiceNoManual As Boolean = False
    Public Property IsInvoiceNoManual() As Boolean
        Get
            Return _IsInvoiceNoManual
        End Get
        Set(ByVal value As Boolean)
            _IsInvoiceNoManual = value
        End Set
    End Property
    ''' <summary>
    ''' Has no property, so only this class and classes derived from it can read or change it.
    ''' </summary>
    Protected _SalesVoucherTypeID As Integer = 340
    Protected _UserID As Integer
    Public Property UserID() As Integer
        Get
            Return _UserID
        End Get
        Set(ByVal value As Integer)
            _UserID = value
        End Set
    End Property
    Protected _InvoicedBy As Integer
    Public Property InvoicedBy() As Integer
        Get
            Return _InvoicedBy
        End Get
        Set(ByVal value As Integer)
            _InvoicedBy = value
        End Set
    End Property
    Protected _SiteName As String
    Public Property SiteName() As String
        Get
            Return _SiteName
        End Get
        Set(ByVal value As String)
            _SiteName = value
        End Set
    End Property
    Private _Connection As DBConnection


    ''' <summary>
    ''' Assigning a connection runs ten queries at once, so the value must not be Nothing; assigning
    ''' again reloads and replaces every cached table.
    ''' </summary>
    Public Property Connection() As DBConnection
        Get
            Return _Connection
        End Get
        Set(ByVal value As DBConnection)
            _Connection = value

            ' The "limit 0" queries return no rows, only the columns, giving empty tables whose
            ' layout matches the database tables.
            Me.dtDNDB = _Connection.ReturnDataTable("select * from sale_deliverynote limit 0", Nothing, False, Nothing)
            Me.dtDNDetailDB = _Connection.ReturnDataTable("select * from sale_deliverynotedetail limit 0", Nothing, False, Nothing)
            Me.dtDNOtherDetailDB = _Connection.ReturnDataTable("select * from sale_dlnfielddetail limit 0", Nothing, False, Nothing)
            Me.dtDNBatchDetailDB = _Connection.ReturnDataTable("select * from sale_deliverynotebatchdetail limit 0", Nothing, False, Nothing)

            Me.dtInvoiceDB = _Connection.ReturnDataTable("select * from sale_salesinvoice limit 0", Nothing, False, Nothing)
            Me.dtInvoiceDetailDB = _Connection.ReturnDataTable("select * from sale_salesinvoicedetail limit 0", Nothing, False, Nothing)
            Me.dtInvoiceGSTDetailDB = _Connection.ReturnDataTable("select * from sale_sigstdetail limit 0", Nothing, False, Nothing)
            Me.dtInvoiceOFDB = _Connection.ReturnDataTable("select * from sale_sifielddetail limit 0", Nothing, False, Nothing)
            Me.dtInvoiceTaxDB = _Connection.ReturnDataTable("select * from sale_sitaxdetail limit 0", Nothing, False, Nothing)

            ' Loaded without a limit, so every row of crmapping is held in memory for the life of
            ' this object.
            Me.dtSIMapping = _Connection.ReturnDataTable("select * from crmapping", Nothing, False, Nothing)
        End Set
    End Property

    ' For Save DN Data Without Serial
    Protected _SaveDNDataWithoutSerial_Setting As Boolean
    Public Property SaveDNDataWithoutSerial_Setting() As Boolean
        Get
            Return _SaveDNDataWithoutSerial_Setting
        End Get
        Set(ByVal value As Boolean)
            _SaveDNDataWithoutSerial_Setting = value
        End Set
    End Property
    ' For save and view
    Protected _AttachAWBNo As Boolean = False
    Public Property AttachAWBNo() As Boolean
        Get
            Return _AttachAWBNo

        End Get
        Set(ByVal value As Boolean)
            _AttachAWBNo = value
        End Set
    End Property
    Dim _PrintAWBNo As Boolean
    Public Property PrintAWBNo() As Boolean
        Get
            Return _PrintAWBNo
        End Get
        Set(ByVal value As Boolean)
            _PrintAWBNo = value
        End Set
    End Property
    Dim _InvoiceItemListGST As New List(Of InvoiceGSTItem)

    ''' <summary>
    ''' Appends without checking for duplicates and returns the same object, so the caller can keep
    ''' setting values on it after adding it.
    ''' </summary>
    Public Function AddInvoiceGSTItem(ByVal invItem As InvoiceGSTItem) As InvoiceGSTItem
        _InvoiceItemListGST.Add(invItem)
        Return invItem
    End Function

    Dim _PartyGSTTypeId As Integer = 0
    Public Property PartyGSTTypeId() As Integer
        Get
            Return _PartyGSTTypeId
        End Get
        Set(ByVal value As Integer)
            _PartyGSTTypeId = value
        End Set
    End Property

    Dim _BillingCountryId As Integer = 0
    Public Property BillingCountryId() As Integer
        Get
            Return _BillingCountryId
        End Get
        Set(ByVal value As Integer)
            _BillingCountryId = value
        End Set
    End Property

    Dim _BillingStateId As Integer = 0
    Public Property BillingStateId() As Integer
        Get
            Return _BillingStateId
        End Get
        Set(ByVal value As Integer)
            _BillingStateId = value
        End Set
    End Property

    Dim _ShippingStateName As String = ""
    Public Property ShippingStateName() As String
        Get
            Return _ShippingStateName
        End Get
        Set(ByVal value As String)
            _ShippingStateName = value
        End Set
    End Property

    Dim _ShippingCountryId As Integer = 0
    Public Property ShippingCountryId() As Integer
        Get
            Return _ShippingCountryId
        End Get
        Set(ByVal value As Integer)
            _ShippingCountryId = value
        End Set
    End Property

    Dim _ShippingStateId As Integer = 0
    Public Property ShippingStateId() As Integer
        Get
            Return _ShippingStateId
        End Get
        Set(ByVal value As Integer)
            _ShippingStateId = value
        End Set
    End Property

    Dim _BranchStateId As Integer = 0
    Public Property BranchStateId() As Integer
        Get
            Return _BranchStateId
        End Get
        Set(ByVal value As Integer)
            _BranchStateId = value
        End Set
    End Property

    Dim _SelectedPartyStateID As Integer = 0
    Public Property SelectedPartyStateID() As Integer
        Get
            Return _SelectedPartyStateID
        End Get
        Set(ByVal value As Integer)
            _SelectedPartyStateID = value
        End Set
    End Property

    Dim _PartyGSTINno As String = ""
    Public Property PartyGSTINno() As String
        Get
            Return _PartyGSTINno
        End Get
        Set(ByVal value As String)
            _PartyGSTINno = value
        End Set
    End Property

    ''' <summary>
    ''' Items added here are the rows that GrossTotal sums.
    ''' </summary>
    Dim _InvoiceItemList As New List(Of InvoiceItem)
    Dim _InvoiceOtherTaxList As New List(Of InvoiceOtherTax)
    ''' <summary>
    ''' Appends without checking for duplicates; the same instance is returned, so later changes to
    ''' it also change what GrossTotal reads.
    ''' </summary>
    Public Function AddInvoiceItem(ByVal invItem As InvoiceItem) As InvoiceItem
        _InvoiceItemList.Add(invItem)
        Return invItem
    End Function

    Public Function AddInvoiceOtherTax(ByVal invItem As InvoiceOtherTax) As InvoiceOtherTax
        _InvoiceOtherTaxList.Add(invItem)
        Return invItem
    End Function


    ''' <summary>
    ''' The two field tables are created with the same three columns and always receive the same
    ''' rows through AddOtherDetail; only the invoice copy is exposed, through GetOtherDetailList.
    ''' </summary>
    Dim _OtherFieldList As New DataTable

    Dim _OtherFieldListInvoice As New DataTable

    ''' <summary>
    ''' Gives both field tables their fieldid, fieldname and fieldvalue columns; AcceptChanges
    ''' leaves them with no pending changes.
    ''' </summary>
    Public Sub New()
        With _OtherFieldList
            .Columns.Add("fieldid", GetType(Integer))
            .Columns.Add("fieldname", GetType(String))
            .Columns.Add("fieldvalue", GetType(String))
            .AcceptChanges()
        End With
        With _OtherFieldListInvoice
            .Columns.Add("fieldid", GetType(Integer))
            .Columns.Add("fieldname", GetType(String))
            .Columns.Add("fieldvalue", GetType(String))
            .AcceptChanges()
        End With
    End Sub

    Public Sub AddOtherDetail(ByVal fieldName As String, ByVal fieldValue As String)
        ' The fieldid is always 0 here, and a repeated fieldName adds a second row instead of
        ' replacing the first.
        _OtherFieldList.Rows.Add(0, fieldName, fieldValue)
        ' Accepting after each add marks the new row Unchanged, so nothing reads these rows as
        ' Added.
        _OtherFieldList.AcceptChanges()
        _OtherFieldListInvoice.Rows.Add(0, fieldName, fieldValue)
        _OtherFieldListInvoice.AcceptChanges()
    End Sub
    Public ReadOnly Property GetOtherDetailList() As DataTable
        Get
            Return _OtherFieldListInvoice
        End Get
    End Property
    Dim dtCurrency As DataTable = Nothing
    Dim dtTax As DataTable = Nothing
    Dim dtCustomer As DataTable = Nothing
    Dim dtItems As DataTable = Nothing
    Dim dtBranch As DataTable = Nothing
    ''' <summary>
    ''' Empty until the InvoiceNo setter builds the "Invoice No:" prefix from the number.
    ''' </summary>
    Dim InvNo As String = ""
    Dim _IsGSTApplicable As Boolean = False
    Dim IndiaCountryId As Integer = 0


    Dim IsAllowGSTImpactonTransactions As Integer = 0
    Dim IsCalculationBasedOnGSTAssesable As Boolean = False
    Dim DtItemGSTRate As New DataTable
    Dim DtCheckGSTItemOnRate As New DataTable

    ''' <summary>
    ''' The objTransaction and bTransBegin arguments are passed unchanged to ReturnData; the class
    ''' field of the same name is not used here.
    ''' </summary>
    Public Function GetItemCostPrice(ByVal item_id As Integer, ByVal store_id As Integer, ByVal dat As Date, ByVal method_id As String,
            ByVal qty As Double, Optional ByVal bisstage As Boolean = False, Optional ByVal Batchcard_id As Integer = 0, Optional ByRef objTransaction As PgSqlTransaction = Nothing, Optional ByVal bTransBegin As Boolean = False) As Decimal
        ' A method_id of exactly "NULL" is sent as the quoted '3'; any other text is placed in the
        ' SQL as given. For example, item 12, store 4 and method "NULL" give
        ' "fun_stock_evaluation(12,4,<BranchID>,<date>, '3',...". COALESCE turns a null rate into
        ' 0.0.
        Dim strQSet As String = "SELECT COALESCE(rate,0.0) AS rate FROM fun_stock_evaluation(" & item_id & "," & store_id & "," & BranchID & "," & Me._Connection.FormatMyDate(dat, True, False) & ", " & IIf(method_id = "NULL", "'3'", method_id) & "," & qty & "," & bisstage & "," & Batchcard_id & ")"

        Return _Connection.ReturnData(strQSet, GetType(Decimal), objTransaction, bTransBegin, Nothing)

    End Function

    ''' <summary>
    ''' This function updates the lastdateofconsumption for items based on store or stage.
    ''' </summary>
    Public Function UpdateLastConsumptionDate(ByVal IsStore As Boolean, ByVal StoreOrStageID As Integer, ByVal ItemID As Integer, ByVal LastDate As Date, Optional ByVal ObjTransaction As PgSqlTransaction = Nothing) As Boolean
        ' The return value reports failure, not success: True means an exception was caught, and
        ' False means the insert or update ran.
        Dim IsError As Boolean = False
        Dim strQuery As String
        Dim DRStockLastDate As DataRow
        ' Defaults to the store table and column; the stage pair replaces them only when IsStore
        ' is False.
        Dim strTableName As String = "stor_itemlastconsumptiondate", strFieldName As String = "storeid"

        Try
            If IsStore = False Then
                strTableName = "stag_itemlastconsumptiondate"
                strFieldName = "stageid"
            End If

            ' Looks for the one row for this branch, store or stage, and item, which decides
            ' between inserting and updating.
            strQuery = "select * from " & strTableName & " where branchid=" & BranchID & " and " & strFieldName & "=" & StoreOrStageID & " and itemid=" & ItemID & ""
            DRStockLastDate = _Connection.ReturnRecord(strQuery, ObjTransaction, False)

            ' No row yet, so the first consumption date is inserted as given.
            If DRStockLastDate Is Nothing Then
                strQuery = "Insert into " & strTableName & " (branchid," & strFieldName & ",itemid,lastdate)" & vbCrLf
                strQuery += "values (" & BranchID & "," & StoreOrStageID & "," & ItemID & "," & _Connection.FormatMyDate(LastDate, True, False) & ")"
                _Connection.ExecuteQuery(strQuery, _Connection.Conn, ObjTransaction, False)
            Else
                ' The update changes the row only when the stored date is earlier than LastDate,
                ' so the recorded date never moves back. For example, a stored date of the 10th
                ' with a LastDate of the 5th leaves the row unchanged, without any error.
                strQuery = "Update " & strTableName & " set lastdate=" & _Connection.FormatMyDate(LastDate, True, False) & vbCrLf
                strQuery += "where branchid=" & BranchID & " and " & strFieldName & "=" & StoreOrStageID & vbCrLf
                strQuery += "and itemid=" & ItemID & " and lastdate<" & _Connection.FormatMyDate(LastDate, True, False) & ""
                _Connection.ExecuteQuery(strQuery, _Connection.Conn, ObjTransaction, False)
            End If

        Catch ex As Exception
            IsError = True
        End Try

        Return IsError
    End Function

    ''' <summary>
    ''' Imports the note: resolves the masters, then works out the taxes of the template. Returns
    ''' the tax rows, with NetTotal and the items' VAT/CST values set, or Nothing after a
    ''' ShowExceptionERP message.
    ''' </summary>
    Public Function ImportSale() As DataTable Implements IERP_Sales.ImportSale
        ' When the masters fail to validate, no taxes are loaded and dtTaxes_VAT keeps its
        ' previous value.
        If ValidateMasters() = False Then
            Return Nothing
        End If
        ' The tax type 2 is bound to $1 through the parameter array, only active taxes with a
        ' positive taxid are kept, and taxname is returned in lower case.
        dtTaxes_VAT = _Connection.ReturnDataTable("SELECT taxid, rate, lower(taxname) AS taxname FROM acc_taxmaster WHERE taxtypeid=$1 AND taxid>0 AND isactive=true", Nothing, False, {2})
        ' The result of CalculateTax is returned as is, so Nothing from it reaches the caller
        ' unchanged.
        Return CalculateTax(TaxTemplateID)
    End Function

End Class
