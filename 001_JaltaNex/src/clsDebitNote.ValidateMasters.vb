' Resolves the names on an imported debit note into database IDs and checks them, returning False
' with a message through ShowExceptionERP at the first failure. ValidateMasters sends one union
' query that returns candidate item, party, store, branch, other field, tax template and voucher
' rows, each tagged by mtype, and then filters that table in memory for each lookup. Party,
' branch, store, tax template and state IDs are looked up only while they are still zero. Item
' rows are then checked, unit-converted and given GST rates. Other field IDs are filled in place,
' and when setting 1056 is on, batch stock is loaded and FillBatchFifo runs last.
Imports Devart.Data.PostgreSql
Partial Public Class clsDebitNote
    Inherits clsUtility
    Implements IERP_Sales


#Region "Error Handling"

#Region "Validate Masters"
    ''' <summary>
    ''' Writes many shared fields of the class (the _...ID fields, item list entries, other field
    ''' rows, _InvoiceItemListGST and DtBatchStock), so a False result can leave some of them
    ''' already filled, for example _PartyID set while the branch lookup failed.
    ''' </summary>
    Private Function ValidateMasters() As Boolean
        Dim IsGstActivated As Boolean
        Dim dtparty As New DataTable
        ' Setting 543 decides at the end of the item loop whether a missing or empty HSN rate
        ' table rejects the item.
        IsGstActivated = CBool(_Connection.ReturnData("SELECT settingvalue FROM comn_erpsettings where settingid =543", GetType(Boolean)))

        ' Read here but used only at the end, where it switches on batch stock loading and
        ' FillBatchFifo.
        IsAutoBatchConsumeSI = _Connection.ReturnData("SELECT settingvalue FROM comn_erpsettings where settingid =1056", GetType(Boolean))


        Dim mItemList, mOtherFields As String


        ' Rows with the same ItemName and ItemID are grouped, so two import rows "Bolt"/0 and
        ' "Bolt"/0 form one group of count 2 and the note is rejected; the message names the
        ' largest item name among the duplicate groups.
        If ClientID = 1072 Then
            Dim mDuplicateItems = _InvoiceItemList.GroupBy(Function(grouping) New With {
                                                              Key .ItemName = grouping.ItemName,
                                                              Key .ItemID = grouping.ItemID}) _
                                                             .Where(Function(group) group.Count > 1).ToList
            If Not mDuplicateItems Is Nothing AndAlso mDuplicateItems.Count > 0 Then
                ShowExceptionERP("Invoice No.- " & InvNo & vbCrLf & " item name " & mDuplicateItems.Max(Function(group) group.Key.ItemName) & vbCrLf & " Duplicate rows found in import file.")
                Return False
            End If
        End If


        ' Both lists start with an empty literal so the SQL IN clauses are never empty; items "A"
        ' and "O'Neil" give "'','A','O''Neil'", which is lowercased when it is placed into the
        ' query.
        mItemList = "''"
        mOtherFields = "''"


        For Each r In _InvoiceItemList
            mItemList = mItemList & ",'" & r.ItemName.Replace("'", "''") & "'"
        Next

        For Each mDr As DataRow In _OtherFieldList.Select("")
            mOtherFields += "," & "'" & mDr("fieldname").ToString.Replace("'", "''") & "'"
        Next
        Dim mSelect As String = ""
        Dim IsParty As Boolean = False
        ' If any item has IsParty set, the query below reads freight amounts by casting the
        ' attribute value name to a number; otherwise it selects 0 for both freight columns.
        IsParty = _Connection.CheckNull(_InvoiceItemList.Any(Function(r) r.IsParty), GetType(Boolean))

        ' Item rows are matched by lowercased name or code and are left-joined to their parent
        ' item, so the pname, pitemcategory, pconversion, pdenominator and pitemfreightamount
        ' columns describe the parent and are used only for client 1067 below.
        mSelect = " select 'item' as mtype,lower(itemcode) as code,itemid as id,lower(itemname) as name,itm.itemcategory,coalesce(itm.conversion,0) as conversion " _
                                     & " ,coalesce(itm.denominator,0) as denominator," & IIf(IsParty, "CAST(iv.valuename as NUMERIC(18,2))", "0") & " as itemfreightamount,coalesce(itm.parentitemid,0) " _
                                     & " as parentitemid ,lower(pitem.name) as pname,pitem.itemcategory as pitemcategory,coalesce(pitem.conversion,0) as pconversion" _
                                     & " ,coalesce(pitem.denominator,0) as pdenominator," & IIf(IsParty, "CAST(pitem.itemfreightamount as NUMERIC(18,2))", "0") & " as pitemfreightamount,0 as stateid " _
                                     & " from stor_itemmaster itm LEFT JOIN stor_itemattributevalue iv ON iv.attributevalueid=itm.attributevalue4 " _
                                     & " LEFT JOIN (select 'item' as mtype,itemid as id,lower(itemname) as name,itemcategory,coalesce(conversion,0) as conversion," _
                                     & " coalesce(denominator,0) as denominator," & IIf(IsParty, "CAST(iv.valuename as NUMERIC(18,2))", "0") & " as itemfreightamount,coalesce(parentitemid,0) as parentitemid " _
                                     & " from stor_itemmaster itm LEFT JOIN stor_itemattributevalue iv ON iv.attributevalueid=itm.attributevalue4 ) pitem " _
                                     & " ON pitem.id=itm.parentitemid where itm.isactive=true and (lower(itm.itemname) in (" & mItemList.ToLower & ") or lower(itm.itemcode) in (" & mItemList.ToLower & ")) "

        ' Every union branch pads the same fifteen columns, and each lowercases its name so the
        ' later in-memory Select calls can compare against lowercased input; non-item rows carry 1
        ' for pconversion and pdenominator, and only party and branch rows carry a real stateid.
        mSelect = mSelect _
                                    & " union all select 'party' as mtype,'' as code,partyid as id,lower(partyname) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,COALESCE(stateid,0) stateid from comn_partymaster where lower(partyname)='" & _PartyName.ToLower.Replace("'", "''") & "' " _
                                    & " union all select 'store' as mtype,'' as code,storeid as id,lower(storename) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,0 as stateid  from stor_storemaster where lower(storename)='" & _StoreName.ToLower.Replace("'", "''") & "' " _
                                & " union all select 'branch' as mtype,'' as code,branchid as id,lower(branchname) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,COALESCE(stateid,0) stateid  from branchmaster where lower(branchname)='" & _BranchName.ToLower.Replace("'", "''") & "' " _
                                & " union all select 'otherfields' as mtype,'' as code,fieldid as id,lower(fieldname) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,0 as stateid  from comn_fieldmaster where lower(fieldname) in(" & mOtherFields.ToLower() & ") and fieldfor in ('SO','DLNWSO') and isdeleted=false and isauthorized=true " _
                                & " union all select 'otherfieldssi' as mtype,'' as code,fieldid as id,lower(fieldname) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,0 as stateid  from comn_fieldmaster where lower(fieldname) in(" & mOtherFields.ToLower() & ") and fieldfor in ('SI') and isdeleted=false and isauthorized=true " _
                                & " union all select 'tt' as mtype,'' as code,taxtemplateid as id,lower(taxtemplatename) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,0 as stateid  from acc_taxtemplate where lower(taxtemplatename) ='" & TaxTemplateName.ToLower.Replace("'", "''") & "' and isauthorized=true and isactive=true" _
                                & " union all select 'vt' as mtype,'' as code,voucherid as id,lower(vouchername) as name,0 as itemcategory,0 as conversion,0 as denominator,0 as itemfreightamount,0 as parentitemid ,'' as pname,0 as pitemcategory,1 as pconversion,1 as pdenominator,0 as pitemfreightamount,0 as stateid  from comn_voucher where lower(vouchername) ='" & SalesVoucherType.ToLower.Replace("'", "''") & "' and isauthorized=true and isactive=true and formid=340"



        Dim mValidateMasters As DataTable = Connection.ReturnDataTable(mSelect)
        Dim DtRows As DataRow()
        Dim DtHSNClassification As DataTable

        ' All parties are loaded with their GST party type (null becomes 0) and are looked up by
        ' _PartyID after the party has been resolved.
        dtparty = Connection.ReturnDataTable("Select partyid, COALESCE(gstpartytype,0) gstpartytype from comn_partymaster")
        ' Lookups run only while an ID is still 0, so an ID that was set before the call skips
        ' this name check entirely.
        If _PartyID = 0 Then
            DtRows = mValidateMasters.Select("mtype='party' and name='" & _PartyName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                ShowExceptionERP(InvNo & "Party: " & _PartyName & " not found in database")
                Return False
            Else
                _PartyID = Convert.ToInt32(DtRows(0)("id"))
            End If
        End If
        If _BranchID = 0 Then
            DtRows = mValidateMasters.Select("mtype='branch' and name='" & _BranchName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                ShowExceptionERP(InvNo & "Branch: [ " & _BranchName & " ] not found in database")
                Return False
            Else
                _BranchID = Convert.ToInt32(DtRows(0)("id"))
            End If
        End If
        If _StoreID = 0 Then
            ' The store is resolved by a direct query limited to the resolved branch and to active
            ' stores, so this step must stay after the branch lookup.
            _StoreID = _Connection.ReturnData("SELECT storeid FROM stor_storemaster WHERE lower(storename)='" & _StoreName.ToLower.Replace("'", "''") & "' AND branchid=" & _BranchID & " AND isactive=TRUE", GetType(Integer))
            If _StoreID = 0 Then
                ShowExceptionERP(InvNo & "Store: [ " & _StoreName & " ] not found in database")
                Return False
            End If
        End If
        ' When the template is not found and its name contains "none", -1 is stored and the note
        ' continues without an error.
        If _TaxTemplateID = 0 Or TaxTemplateID = -1 Then
            DtRows = mValidateMasters.Select("mtype='tt' and name='" & _TaxTemplateName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                If _TaxTemplateName.ToLower.Contains("none") Then   ' For Non Taxable invoice 
                    _TaxTemplateID = -1
                Else
                    ShowExceptionERP(InvNo & "Tax Template: [ " & _TaxTemplateName & " ] not found in database")
                    Return False
                End If
            Else
                _TaxTemplateID = Convert.ToInt32(DtRows(0)("id"))
            End If
        End If
        ' The voucher type is always looked up again; when no authorized active voucher for form
        ' 340 matches, the ID falls back to 340.
        DtRows = mValidateMasters.Select("mtype='vt' and name='" & SalesVoucherType.ToLower.Replace("'", "''") & "'")
        If DtRows.Count = 0 Then
            _SalesVoucherTypeID = 340
        Else
            _SalesVoucherTypeID = Convert.ToInt32(DtRows(0)("id"))
        End If

        ' The branch state comes from the stateid column of the branch row, and a branch whose
        ' state is null (coalesced to 0) is accepted here.
        If _BranchStateId = 0 Then
            DtRows = mValidateMasters.Select("mtype='branch' and name='" & _BranchName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                ShowExceptionERP(InvNo & "Branch State Id: [ " & _BranchName & " ] not found in database")
                Return False
            Else
                _BranchStateId = Convert.ToInt32(DtRows(0)("stateid"))
            End If
        End If
        ' Unlike the branch state, a party whose state is null (coalesced to 0) is rejected.
        If _SelectedPartyStateID = 0 Then
            DtRows = mValidateMasters.Select("mtype='party' and name='" & _PartyName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                ShowExceptionERP(InvNo & "Party State Id: [ " & _PartyName & " ] not found in database")
                Return False
            Else
                _SelectedPartyStateID = Convert.ToInt32(DtRows(0)("stateid"))
                If _SelectedPartyStateID = 0 Then
                    ShowExceptionERP(InvNo & "Party State Id: [ " & _PartyName & " ] not found in database")
                    Return False
                End If
            End If
        End If
        ' The GST party type is stored only when the party row is found, and it drives the
        ' shipping-state rules below and the GST rate choice later.
        If _PartyID > 0 Then
            DtRows = dtparty.Select("partyid = " & _PartyID)
            If DtRows.Count > 0 Then
                _PartyGSTTypeId = Convert.ToInt32(DtRows(0)("gstpartytype"))
            End If

            ' With party type 3 a shipping state name is required; with any type, a non-empty name
            ' must match a state in comn_statemaster; with another type and no name, nothing is
            ' checked.
            If _Connection.CheckNull(_PartyGSTTypeId, GetType(Integer)) = 3 And _Connection.CheckNull(ShippingStateName, GetType(String)) = "" Then
                ShowExceptionERP(InvNo & "Shipping State Name not Found.")
                Return False
            ElseIf _Connection.CheckNull(_PartyGSTTypeId, GetType(Integer)) = 3 And _Connection.CheckNull(ShippingStateName, GetType(String)) <> "" Then
                Dim _objDr As DataRow = _Connection.ReturnRecord("select stateid from comn_statemaster where lower(statename) ='" & _Connection.CheckNull(ShippingStateName, GetType(String)).ToString.ToLower.Replace("'", "''") & "'")
                If Not _objDr Is Nothing Then
                    If _Connection.CheckNull(_objDr("stateid"), GetType(Integer)) = 0 Then
                        ShowExceptionERP(InvNo & "Shipping State Name not Found.")
                        Return False
                    Else
                        _ShippingStateId = _Connection.CheckNull(_objDr("stateid"), GetType(Integer))
                    End If
                Else
                    ShowExceptionERP(InvNo & "Shipping State Name not Found.")
                    Return False
                End If
            ElseIf _Connection.CheckNull(_PartyGSTTypeId, GetType(Integer)) <> 3 And _Connection.CheckNull(ShippingStateName, GetType(String)) <> "" Then
                Dim _objDr As DataRow = _Connection.ReturnRecord("select stateid from comn_statemaster where lower(statename) ='" & _Connection.CheckNull(ShippingStateName, GetType(String)).ToString.ToLower.Replace("'", "''") & "'")
                If Not _objDr Is Nothing Then
                    If _Connection.CheckNull(_objDr("stateid"), GetType(Integer)) = 0 Then
                        ShowExceptionERP(InvNo & "Shipping State Name not Found.")
                        Return False
                    Else
                        _ShippingStateId = _Connection.CheckNull(_objDr("stateid"), GetType(Integer))
                    End If
                Else
                    ShowExceptionERP(InvNo & "Shipping State Name not Found.")
                    Return False
                End If
            End If

        End If
        ' The country ID is taken from the row whose name matches "india" case-insensitively, and
        ' it is compared with the shipping or billing country when CGST and SGST are chosen over
        ' IGST.
        IndiaCountryId = _Connection.ReturnData("select * from comn_countrymaster where countryname ILIKE 'india'", GetType(Integer))

        ' The HSN classification rows are fetched once for the invoice date and are matched per
        ' item by item_id in the loop below.
        DtHSNClassification = Connection.ReturnDataTable("Select * from get_hsnclassificationid(0,'" & Format(InvoiceDate, "dd-MMM-yyyy") & "' )")
        ' CBool(-1) is True, so every GST helper call below receives True for this flag.
        IsAllowGSTImpactonTransactions = -1
        ' Runs only after both the branch and party state IDs are resolved, because it receives
        ' them.
        Get_SetPartySateId(PartyID, _BranchStateId, _SelectedPartyStateID)
        ' The list starts empty on every call, so entries left over from an earlier validation are
        ' dropped.
        _InvoiceItemListGST = New List(Of InvoiceGSTItem)
        ' Every item is checked here, including items that already carry an ItemID; the second
        ' loop below only resolves items whose ItemID is still 0.
        For Each r In _InvoiceItemList
            Dim mItemId As Long = 0
            ' An import name matches either the item name or the item code; when several rows
            ' match, the first one is used.
            DtRows = mValidateMasters.Select("mtype='item' and name='" & r.ItemName.ToLower.Replace("'", "''") & "' or mtype='item' and code='" & r.ItemName.ToLower.Replace("'", "''") & "'")
            If DtRows.Count = 0 Then
                ShowExceptionERP(InvNo & "Item: [ " & r.ItemName & " ] not found in database")
                Return False
            Else
                mItemId = Convert.ToInt32(DtRows(0)("id"))
            End If
            Dim mExciseclassification As Long = 0
            If mItemId > 0 Then
                ' An item whose exciseclassificationid is null or 0 is rejected, so every item
                ' must have an HSN code linked.
                mExciseclassification = _Connection.CheckNull(_Connection.ReturnData("select COALESCE(exciseclassificationid,0)  from stor_itemmaster Where itemid=" & mItemId & "", GetType(Integer)), GetType(Long))
                If mExciseclassification = 0 Then
                    ShowExceptionERP(InvNo & "HSN Code not define for Item: [ " & r.ItemName & " ]")
                    Return False
                End If
            End If
            'check invoice rate and discount value
            If _Connection.CheckNull(r.Rate, GetType(Decimal)) <= 0 Then
                ShowExceptionERP(InvNo & "Rate Should be Greater than 0 for Item: [ " & r.ItemName & " ]")
                Return False
            End If
            ' Negative discounts are rejected as well, so the allowed range is 0 to 100 inclusive.
            If (_Connection.CheckNull(r.DiscountPer, GetType(Decimal)) < 0 Or _Connection.CheckNull(r.DiscountPer, GetType(Decimal)) > 100) Then
                ShowExceptionERP(InvNo & "Discount Percentage CanNot be Greater than 100 for Item: [ " & r.ItemName & " ]")
                Return False
            End If
            ' Items with no row in the classification result keep their existing
            ' hsnclassificationid.
            If Not DtHSNClassification Is Nothing Then
                DtRows = DtHSNClassification.Select("item_id=" & mItemId)
                If DtRows.Count > 0 Then
                    r.hsnclassificationid = Convert.ToInt32(DtRows(0)("hsnclassificationid"))
                End If
            End If

        Next
        ' Setting 1027 must be read before the second item loop, where it chooses the shipping
        ' state over the billing state for the CGST and SGST check.
        IsGSTCalculationOnShippingSite = _Connection.GetERPSettingValue(1027)
        'check site name with party id
        If _SiteName <> "" Then
            Dim _objDr As DataRow = _Connection.ReturnRecord("SELECT * FROM comn_partyaddress WHERE sitename='" & _SiteName.Replace("'", "''") & "' AND partyid=" & _PartyID & " LIMIT 1;")
            If Not _objDr Is Nothing Then
                _ShippingStateId = _objDr("stateid")
                _ShippingAddress = _objDr("address")
                _ShippingCountryId = _objDr("countryid")
            Else
                ShowExceptionERP(InvNo & " Site: [ " & _SiteName & " ] not found.")
                Return False
            End If
        End If
        For Each mInvoiceItem As InvoiceItem In _InvoiceItemList
            If mInvoiceItem.ItemID = 0 Then

                DtRows = mValidateMasters.Select("mtype='item' and name='" & mInvoiceItem.ItemName.ToLower.Replace("'", "''") & "' or mtype='item' and code='" & mInvoiceItem.ItemName.ToLower.Replace("'", "''") & "'")
                If DtRows.Count = 0 Then
                    ShowExceptionERP(InvNo & "Item: [ " & mInvoiceItem.ItemName & " ] not found in database")
                    Return False
                Else
                    ' For client 1067, an item that has a parent is replaced by the parent; with
                    ' conversion 12 and denominator 1, a BaseQty of 24 becomes 2 and a Rate of 5
                    ' becomes 60, so the line value stays 120.
                    If Convert.ToInt32(DtRows(0)("parentitemid")) <> 0 AndAlso ClientID = 1067 Then
                        mInvoiceItem.ItemID = Convert.ToInt32(DtRows(0)("parentitemid"))
                        mInvoiceItem.ItemCategory = Convert.ToInt32(DtRows(0)("pitemcategory"))
                        mInvoiceItem.Conversion = Convert.ToDouble(DtRows(0)("pconversion"))
                        mInvoiceItem.Denominator = Convert.ToDouble(DtRows(0)("pdenominator"))
                        mInvoiceItem.BaseQty = mInvoiceItem.BaseQty * (Convert.ToDouble(DtRows(0)("denominator")) / Convert.ToDouble(DtRows(0)("conversion")))
                        mInvoiceItem.Rate = mInvoiceItem.Rate * (Convert.ToDouble(DtRows(0)("conversion")) / Convert.ToDouble(DtRows(0)("denominator")))
                        If mInvoiceItem.ItemFreightFromItemAttribute Then
                            ' Freight is the parent's per-unit freight times the BaseQty that has
                            ' already been converted, so the conversion above must run first.
                            mInvoiceItem.ItemFreightAmount = _Connection.CheckNull(DtRows(0)("pitemfreightamount"), GetType(Double)) * mInvoiceItem.BaseQty
                        End If
                    Else
                        mInvoiceItem.ItemID = Convert.ToInt32(DtRows(0)("id"))
                        mInvoiceItem.ItemCategory = Convert.ToInt32(DtRows(0)("itemcategory"))
                        mInvoiceItem.Conversion = Convert.ToDouble(DtRows(0)("conversion"))
                        mInvoiceItem.Denominator = Convert.ToDouble(DtRows(0)("denominator"))
                        If mInvoiceItem.ItemFreightFromItemAttribute Then
                            mInvoiceItem.ItemFreightAmount = _Connection.CheckNull(DtRows(0)("itemfreightamount"), GetType(Double)) * mInvoiceItem.BaseQty
                        End If
                    End If
                    Dim objgst As New InvoiceGSTItem
                    objgst.gstItemid = mInvoiceItem.ItemID
                    ' The rate table is cleared for each item so that a previous item's rates
                    ' cannot carry over when this item has none.
                    DtItemGSTRate = Nothing
                    ' Items in the rate-based list get rates computed from their own rate,
                    ' discount and GSTTaxRate; all other items get the general rate table.
                    DtCheckGSTItemOnRate = GST_GetListItemOnRate(CBool(IsAllowGSTImpactonTransactions))
                    If Not DtCheckGSTItemOnRate Is Nothing AndAlso DtCheckGSTItemOnRate.Select("itemid =" & _Connection.CheckNull(mInvoiceItem.ItemID, GetType(Integer))).Length > 0 Then
                        DtItemGSTRate = GST_FillItemWithRate(CBool(IsAllowGSTImpactonTransactions), mInvoiceItem.ItemID, Format(InvoiceDate, "dd-MMM-yyyy"), mInvoiceItem.Rate, mInvoiceItem.DiscountPer, False, _Connection.CheckNull(mInvoiceItem.GSTTaxRate, GetType(Decimal)))
                    Else
                        ' From the general table only the rows whose applicabledate is on or
                        ' before the invoice date are kept; if none remain the table is set to
                        ' Nothing, which the HSN checks below treat as missing.
                        DtItemGSTRate = GST_FillItemWithRate(CBool(IsAllowGSTImpactonTransactions), mInvoiceItem.ItemID, Format(InvoiceDate, "dd-MMM-yyyy"), 0, 0, True, 0)
                        'GET LATEST RATE..
                        If DtItemGSTRate.Select("itemid =" & _Connection.CheckNull(mInvoiceItem.ItemID, GetType(Integer)) & " And applicabledate <= '" & Format(InvoiceDate, "dd-MMM-yyyy") & "' ").Length = 0 Then
                            DtItemGSTRate = Nothing
                        Else
                            DtItemGSTRate = DtItemGSTRate.Select("itemid =" & _Connection.CheckNull(mInvoiceItem.ItemID, GetType(Integer)) & " And applicabledate <= '" & Format(InvoiceDate, "dd-MMM-yyyy") & "' ").CopyToDataTable()
                        End If
                    End If
                    ' GST entries are built only when both tables exist, rates were found, and the
                    ' party GST type is neither 2 nor 4; every other case falls through to the HSN
                    ' checks in the Else branch.
                    If Not DtCheckGSTItemOnRate Is Nothing AndAlso Not DtItemGSTRate Is Nothing AndAlso DtItemGSTRate.Rows.Count > 0 AndAlso (Not _PartyGSTTypeId = 2 And Not _PartyGSTTypeId = 4) Then
                        Dim drHSN() As DataRow
                        Dim IsRateAtNone As Boolean = False
                        drHSN = GST_GetGSTRate(DtItemGSTRate, _SelectedPartyStateID, mInvoiceItem.ItemID, _PartyGSTTypeId, _BranchStateId, _Connection.CheckNull(_ShippingStateId, GetType(Integer)), _Connection.CheckNull(_BillingStateId, GetType(Integer)), _Connection.CheckNull(_ShippingCountryId, GetType(Integer)), _Connection.CheckNull(_BillingCountryId, GetType(Integer)), False, IsCalculationBasedOnGSTAssesable, IsRateAtNone)
                        ' Rates are assigned only when the tax template has exactly one detail row
                        ' with taxid -20; otherwise objgst keeps the rates it was created with and
                        ' is still added to the list.
                        Dim DtTaxTempGSt As DataTable = _Connection.ReturnDataTable("select taxid from acc_taxtemplatedetail  where taxid in (-20) and taxtemplateid =" & _Connection.CheckNull(_TaxTemplateID, GetType(Integer)))
                        Dim dblgstrateI As Decimal, dblgstCessrate As Decimal
                        If DtTaxTempGSt.Rows.Count = 1 Then
                            _IsGSTApplicable = True
                            dblgstrateI = _Connection.CheckNull(DtItemGSTRate.Rows(0)("igstrate"), GetType(Decimal))
                            dblgstCessrate = _Connection.CheckNull(DtItemGSTRate.Rows(0)("cessrate"), GetType(Decimal))
                            ' CGST plus SGST is used when drHSN has rows, the branch state equals
                            ' the shipping state (party type 3 or setting 1027) or else the
                            ' billing state, that side's country is India, and the calculation is
                            ' not based on the GST assessable value; in all other cases IGST is
                            ' used.
                            If (drHSN.Length > 0 AndAlso _BranchStateId = IIf(_PartyGSTTypeId = 3 Or IsGSTCalculationOnShippingSite, _Connection.CheckNull(_ShippingStateId, GetType(Integer)), _Connection.CheckNull(_BillingStateId, GetType(Integer)))) And (IIf(_PartyGSTTypeId = 3 Or IsGSTCalculationOnShippingSite, _ShippingCountryId, _BillingCountryId) = IndiaCountryId) And Not IsCalculationBasedOnGSTAssesable Then
                                objgst.igstrate = 0
                                objgst.cgstrate = _Connection.CheckNull(drHSN(0)("cgstrate"), GetType(Decimal))
                                objgst.sgstrate = _Connection.CheckNull(drHSN(0)("sgstrate"), GetType(Decimal))
                                objgst.gstcessrate = dblgstCessrate
                                objgst.igstamount = 0
                            Else
                                objgst.igstrate = _Connection.CheckNull(dblgstrateI, GetType(Decimal))
                                objgst.cgstrate = 0
                                objgst.sgstrate = 0
                                objgst.gstcessrate = dblgstCessrate
                                objgst.cgstamount = 0
                                objgst.sgstamount = 0
                            End If

                        End If
                        objgst.gstItemid = mInvoiceItem.ItemID
                        objgst.taxtemplateid = _TaxTemplateID
                        ' The item's tax percentage is the sum of the three rates, for example 9 +
                        ' 9 + 0 = 18 in the CGST and SGST case or 0 + 0 + 18 = 18 in the IGST
                        ' case.
                        mInvoiceItem.TaxPercentage = Convert.ToDouble(objgst.cgstrate + objgst.sgstrate + objgst.igstrate)
                        _InvoiceItemListGST.Add(objgst)
                    Else
                        ' The HSN checks only reject an item while setting 543 is on; with rates
                        ' present but party type 2 or 4, neither check fires and the item passes
                        ' without a GST entry.
                        If IsGstActivated = True And DtItemGSTRate Is Nothing Then
                            ShowExceptionERP(InvNo & "Without HSN linked item can not be select Item: [ " & mInvoiceItem.ItemName & " ]")
                            Return False
                        End If
                        If IsGstActivated = True And Not DtItemGSTRate Is Nothing AndAlso DtItemGSTRate.Rows.Count = 0 Then
                            ShowExceptionERP(InvNo & "Invalid HSN Rate define for Item: [ " & mInvoiceItem.ItemName & " ]")
                            Return False
                        End If
                        If (IsGstActivated = True And Not DtItemGSTRate Is Nothing AndAlso DtItemGSTRate.Rows.Count = 0) And _Connection.CheckNull(mInvoiceItem.GSTTaxRate, GetType(Decimal)) > 0 Then
                            ShowExceptionERP(InvNo & "Invalid HSN Rate define for Item: [ " & mInvoiceItem.ItemName & " ]")
                            Return False
                        End If
                    End If
                End If

            End If
        Next
        ' For client 1114, unresolved other field IDs are left as they are; for every other
        ' client, each row with fieldid 0 must match an authorized field for SO or DLNWSO.
        If Not (_ClientID = 1114) Then
            For Each mDr As DataRow In _OtherFieldList.Select("")
                If Val(mDr("fieldid")) = 0 Then
                    DtRows = mValidateMasters.Select("mtype='otherfields' and name='" & mDr("fieldname").ToString.ToLower.Replace("'", "''") & "'")
                    If DtRows.Count = 0 Then
                        ShowExceptionERP(InvNo & "Other Field: [ " & mDr("fieldname") & " ] not found in database")
                        Return False
                    Else
                        mDr("fieldid") = Convert.ToInt32(DtRows(0)("id"))
                    End If
                End If
            Next

            ' Commits the fieldid values written into the rows above so that they no longer show
            ' as pending changes in the table.
            _OtherFieldList.AcceptChanges()
        End If

        ' Invoice-level other fields are matched only against fields defined for SI, which is a
        ' separate set from the one used above.
        For Each mDr As DataRow In _OtherFieldListInvoice.Select("")
            If Val(mDr("fieldid")) = 0 Then
                DtRows = mValidateMasters.Select("mtype='otherfieldssi' and name='" & mDr("fieldname").ToString.ToLower.Replace("'", "''") & "'")
                If DtRows.Count = 0 Then
                    ShowExceptionERP(InvNo & "Other Field Invoice: [ " & mDr("fieldname") & " ] not found in database")
                    Return False
                Else
                    mDr("fieldid") = Convert.ToInt32(DtRows(0)("id"))
                End If
            End If
        Next
        'validate masters for godown batch consumption
        If IsAutoBatchConsumeSI = True Then
            ' Batch stock with a positive base quantity is loaded for the resolved branch, store
            ' and invoice date, with adjustment columns starting at zero for FillBatchFifo to
            ' fill.
            DtBatchStock = _Connection.ReturnDataTable("SELECT itemid, batchid, baseqty, altqty, 0.00 AS adjbaseqty, 0.00 adjaltqty FROM store_batchstock_deliverynote(" & _BranchID & "," & _StoreID & "," & _Connection.FormatMyDate(_InvoiceDate, True) & ",0) where baseqty > 0;")
            If FillBatchFifo() = False Then
                Return False
            End If
        End If
        ' This commit runs only after every check has passed; an earlier return leaves the written
        ' fieldid values pending.
        _OtherFieldListInvoice.AcceptChanges()
        Return True

    End Function
#End Region

#End Region

End Class
