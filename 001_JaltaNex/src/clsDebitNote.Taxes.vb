' Builds the tax breakdown of a debit note from a tax template and writes the resulting VAT or CST
' amounts back onto the invoice items. It also provides the party and GST rate lookups that this
' calculation relies on. CalculateTax reads the template rows, can expand a VAT placeholder into
' one row per item rate, and substitutes bracketed tokens in each formula with totals or earlier
' row amounts. It then evaluates each formula and sets NetTotal from the rows flagged as added.
' Get_SetPartySateId fills the party GST, state and country fields kept on the instance.
' GST_FillItemWithRate loads an item's GST classification table, and GST_GetGSTRate picks that
' table's rows for a state.
Imports Devart.Data.PostgreSql
Imports InterfacePortal
Partial Public Class clsDebitNote
    Inherits clsUtility
    Implements IERP_Sales


    ''' <summary>
    ''' Returns the template's tax rows with newformula holding the substituted formula and
    ''' newformulavalue the computed amount, or Nothing if any row fails. As side effects it updates
    ''' the VAT/CST fields of each item in _InvoiceItemList and sets NetTotal.
    ''' </summary>
    Private Function CalculateTax(ByVal taxtemplateid As Int16) As DataTable

        Dim dtTaxes As New DataTable
        Dim dtInvoiceDetailsTemp As New DataTable
        Dim totalamount As Double = 0


        Dim FreightTotal As Double = 0
        Dim DiscountTotal As Double = 0
        Dim BalanceAmount As Double = 0


        ' Freight counts only items whose ChargesTypeId is 1, while totalamount counts every item,
        ' charges included.
        totalamount = _InvoiceItemList.Sum(Function(p) p.Itemamount)
        FreightTotal = _InvoiceItemList.Where(Function(p) p.ChargesTypeId = 1).Sum(Function(p) p.Itemamount)
        DiscountTotal = _InvoiceItemList.Sum(Function(p) p.DiscountAmount)
        BalanceAmount = _InvoiceItemList.Sum(Function(p) p.BalanceAmount)


        ' Every template row starts with newformula as a copy of formulavalue, newformulavalue at
        ' 0.00 and addedwithvatledger false. Rows come back ordered by taxorder, which the later
        ' lookups of earlier rows depend on.
        dtTaxes = _Connection.ReturnDataTable("SELECT tt.*,formulavalue as newformula,0.00 as newformulavalue,lower(tm.taxname) AS taxname,tm.isindefaultcurrency,tm.isamountofcurrentheadincluded as isadded,tm.rounding_limit,coalesce(tm.taxtypeid,0) as taxtypeid,false as addedwithvatledger,tm.issurcharge FROM acc_taxtemplatedetail tt inner join acc_taxmaster tm on tm.taxid=tt.taxid WHERE taxtemplateid=" & taxtemplateid & " ORDER BY taxorder")

        Dim regexExpression As New System.Text.RegularExpressions.Regex("\[([^\]]*)\]")
        Dim vatrate As Double = 0
        Dim vatamount As Double = 0
        Dim cstamount As Double = 0
        Dim taxablevalue As Double = 0
        Dim dtConcernTaxes As New DataTable
        Dim isVatExists As Boolean = False
        ' A row with taxid -1 acts as a VAT placeholder that is replaced in effect by one
        ' generated row per distinct item tax percentage.
        If dtTaxes.Select("taxid=-1").Length > 0 Then
            isVatExists = True
            Dim taxnameorder As Integer = dtTaxes.Select("taxid=-1")(0).Item("taxorder")
            Dim vatrownumber As Integer = 0
            For Each itemrate In _InvoiceItemList.Select(Function(p) p.TaxPercentage).Distinct
                Dim dr As DataRow
                ' Each item rate must exist in dtTaxes_VAT. A missing rate aborts the whole
                ' calculation with an exception rather than skipping that rate.
                Dim rows() As DataRow = dtTaxes_VAT.Select("rate=" & itemrate)
                If rows.Length = 0 Then
                    Throw New Exception("Tax with Rate " & itemrate & "% does't exist. Please Create New Tax and try again")

                End If
                If rows.Length <> 0 Then
                    dr = dtTaxes.NewRow
                    vatrownumber = vatrownumber + 1
                    dr("taxtemplateid") = taxtemplateid
                    dr("taxid") = rows(0).Item("taxid")
                    dr("rate") = rows(0).Item("rate")
                    dr("formula") = "[Gross Total]"
                    dr("formulavalue") = "[0]"
                    ' Generated VAT rows are numbered 1, 2, … in taxorder, independent of the
                    ' template's own orders.
                    dr("taxorder") = vatrownumber
                    dr("asperactual") = False
                    dr("taxname") = rows(0).Item("taxname")
                    dr("isindefaultcurrency") = True
                    dr("isadded") = True
                    dr("rounding_limit") = 2
                    dr("taxtypeid") = 2
                    dr("addedwithvatledger") = True
                    Dim VATTaxableAmount As Double = 0
                    Dim VATTaxAmount As Double = 0

                    ' Items of 1000 and 500 at 5% give a taxable amount of 1500, VAT of 75 and
                    ' newformula "[1500]". These rows are skipped by the token substitution and
                    ' the formula evaluation below, so they keep these values.
                    For Each inv In _InvoiceItemList
                        If inv.TaxPercentage = itemrate Then
                            VATTaxableAmount = VATTaxableAmount + inv.Itemamount
                            VATTaxAmount = VATTaxAmount + (inv.Itemamount * itemrate / 100)
                        End If
                    Next
                    dr("newformula") = "[" & VATTaxableAmount & "]"
                    dr("newformulavalue") = VATTaxAmount

                    dtTaxes.Rows.Add(dr)
                End If
            Next
            dtTaxes.AcceptChanges()
            ' The placeholder is moved past the generated rows, and its amount becomes the sum of
            ' those rows, for example 75 + 24 = 99 for two rates.
            taxnameorder = taxnameorder + vatrownumber
            Dim ExistingVatrow() As DataRow = dtTaxes.Select("taxid=-1")
            ExistingVatrow(0)("taxorder") = taxnameorder
            ExistingVatrow(0)("newformulavalue") = _Connection.CheckNull(dtTaxes.Compute("sum(newformulavalue)", "addedwithvatledger=true"), GetType(Double))
            dtTaxes.AcceptChanges()
        End If

        dtTaxes.AcceptChanges()

        '*************Charges and Discount*************
        ' The freight row takes the summed item BalanceAmount, not FreightTotal.
        Dim selectedcharges() As DataRow = dtTaxes.Select("taxname='" & "Item Freight Total".ToLower & "'")
        If selectedcharges.Length <> 0 Then
            For Each dr As DataRow In selectedcharges
                dr("newformula") = "" & BalanceAmount & ""
                dr("newformulavalue") = BalanceAmount
            Next
        End If
        dtTaxes.AcceptChanges()


        ' Other taxes (type 6) take a fixed amount from _InvoiceOtherTaxList, matched by tax name
        ' ignoring case. formulavalue is set to that amount, so it holds no bracket tokens to
        ' substitute.
        Dim selectedothertax() As DataRow = dtTaxes.Select("taxtypeid = 6 and taxid > 0")
        For Each dr As DataRow In selectedothertax

            For Each item In _InvoiceOtherTaxList
                If _Connection.CheckNull(dr("taxname"), GetType(String)).ToString.ToLower = item.OtherTaxName.ToLower Then
                    Dim TaxAmount As Decimal = item.OtherTaxRate
                    dr("newformulavalue") = TaxAmount
                    dr("formulavalue") = "" & TaxAmount & ""
                End If
            Next
        Next
        dtTaxes.AcceptChanges()
        Dim rounding As UShort
        ' Rows are processed one at a time. A formula that refers to another tax reads whatever
        ' amount that row holds at that moment.
        For Each dr As DataRow In dtTaxes.Select("")
            rounding = Math.Round(Val(dr("rounding_limit")))
            ' Each bracketed token is substituted into newformula. "[0]" means the item total,
            ' "[-13]" the freight total, "[-17]" the discount total, and any other number the
            ' taxid of another row.
            For Each mat As System.Text.RegularExpressions.Match In regexExpression.Matches(_Connection.CheckNull(dr("formulavalue"), GetType(String)))
                ' Generated VAT rows and the VAT placeholder keep the values already set above.
                If _Connection.CheckNull(dr("addedwithvatledger"), GetType(Boolean)) = True OrElse dr("taxid") = -1 Then
                Else
                    Dim capturedtext As String = mat.ToString().Replace("[", "").Replace("]", "")
                    Dim selecttext As String = mat.ToString()
                    If capturedtext = "0" Then
                        dr("newformula") = dr("newformula").ToString.Replace(selecttext, totalamount)
                    ElseIf Val(capturedtext) = -13 Then
                        dr("newformula") = dr("newformula").ToString.Replace(selecttext, FreightTotal)

                    ElseIf Val(capturedtext) = -17 Then
                        dr("newformula") = dr("newformula").ToString.Replace(selecttext, DiscountTotal)
                    Else
                        ' A referenced row that has not been reached yet still contributes its
                        ' starting 0.00 or its preset amount. If no row has that taxid, the token
                        ' is left in place.
                        Dim selectedrows() As DataRow = dtTaxes.Select("taxid=" & Val(capturedtext))
                        If selectedrows.Length <> 0 Then
                            dr("newformula") = dr("newformula").ToString.Replace(selecttext, Val(selectedrows(0).Item("newformulavalue")))
                        End If
                    End If
                End If
            Next
            ' An exception while computing a row stops the calculation: it is reported through
            ' ShowExceptionERP and Nothing is returned.
            Try
                dtTaxes.AcceptChanges()
                ' The filter covers added rows with a formula whose taxorder is lower than this
                ' row's, and is used for the subtotal rows below.
                Dim queryvalue As String = "taxorder<" & Val(dr("taxorder")) & " and isnull(formula,'')<>'' and isadded=true"
                If Val(dr("taxid")) = -9 Then
                    ' The round-off row (-9) brings the total to a whole number. With added
                    ' amounts and GrossTotal summing to 1234.56, the row becomes 1235 − 1234.56 =
                    ' 0.44. A total that is already whole leaves the row unchanged.
                    Dim roundfigurevalue As Double = _Connection.CheckNull(dtTaxes.Compute("sum(newformulavalue)", "isadded=true"), GetType(Double)) + GrossTotal
                    If roundfigurevalue <> Math.Round(roundfigurevalue, 0, MidpointRounding.AwayFromZero) Then
                        dr("newformulavalue") = Math.Round((roundfigurevalue), 0, MidpointRounding.AwayFromZero) - roundfigurevalue
                    End If
                End If

                ' Rows -4 to -8 are subtotals. With an item total of 1000 and one earlier added
                ' tax of 50, the row becomes 1050, rounded to the row's rounding_limit.
                If (Val(dr("taxid")) = -4 Or Val(dr("taxid")) = -5 Or Val(dr("taxid")) = -6 Or Val(dr("taxid")) = -7 Or Val(dr("taxid")) = -8) AndAlso _Connection.CheckNull(dr("addedwithvatledger"), GetType(Boolean)) = False Then
                    dr("newformulavalue") = Math.Round((totalamount + _Connection.CheckNull(dtTaxes.Compute("sum(newformulavalue)", queryvalue), GetType(Decimal))), rounding, MidpointRounding.AwayFromZero)
                ElseIf _Connection.CheckNull(dr("addedwithvatledger"), GetType(Boolean)) = False AndAlso dr("taxid") <> -1 AndAlso _Connection.CheckNull(dr("newformula"), GetType(String)) <> "" Then
                    Dim Percent As Double = _Connection.CheckNull(dr("rate"), GetType(Double))
                    If Percent = 0 Then
                        Percent = 100
                    End If
                    ' The substituted newformula is evaluated as a DataTable expression and then
                    ' multiplied by the rate. For example, "[0]" with an item total of 1000
                    ' becomes "1000", and at 5% this gives 50.00. A row with no formula, such as
                    ' an other tax or the round-off, keeps the amount it already has.
                    dr("newformulavalue") = Math.Round((Val(dtTaxes.Compute(_Connection.CheckNull(dr("newformula"), GetType(String)), "")) * Percent / 100), rounding, MidpointRounding.AwayFromZero)
                End If

                ' The GST row (-20) is filled only when GST applies. It takes the sum of the rows
                ' of tax types 8, 9 and 10 after GSTCalculation has run for this row.
                If Val(dr("taxid")) = -20 Then
                    '**************GST Calculation*************

                    Dim gstvalue As Object = 0

                    If _IsGSTApplicable = True Then

                        GSTCalculation(dr, dtTaxes, rounding, _InvoiceItemListGST)
                        gstvalue = _Connection.CheckNull(dtTaxes.Compute("SUM([newformulavalue])", "(taxtypeid =8 or taxtypeid =9 OR taxtypeid =10)"), GetType(Decimal))
                        dr("newformulavalue") = gstvalue
                    End If
                End If
            Catch ex As Exception
                ShowExceptionERP(InvNo & "Tax: [ " & dr("taxname") & " ] " & ex.Message)
                Return Nothing
            End Try
            ' The CST (type 1) and VAT (type 2) amounts are captured from non-surcharge rows. When
            ' several rows match, the last one processed wins, and vatrate holds the rate of
            ' whichever type matched last.
            If _Connection.CheckNull(dr("addedwithvatledger"), GetType(Boolean)) = False Then
                If dr("taxtypeid") = 1 AndAlso dr("issurcharge") = False Then
                    cstamount = dr("newformulavalue")
                    vatrate = _Connection.CheckNull(dr("rate"), GetType(Double))
                    ' taxablevalue is read from the substituted newformula, so it is the formula
                    ' text after the tokens were replaced.
                    taxablevalue = _Connection.CheckNull(dr("newformula"), GetType(Double))
                ElseIf dr("taxtypeid") = 2 AndAlso dr("issurcharge") = False Then
                    vatamount = dr("newformulavalue")
                    vatrate = _Connection.CheckNull(dr("rate"), GetType(Double))
                    taxablevalue = _Connection.CheckNull(dr("newformula"), GetType(Double))
                End If
            End If
        Next

        ' Without a VAT placeholder, the captured VAT/CST is spread over the items in proportion
        ' to item amount. An item of 400 out of 1000 gets 0.4, so with a taxable value of 1000 and
        ' VAT of 50 it receives 400 and 20.
        If isVatExists = False Then
            If vatamount <> 0 Or cstamount <> 0 Then
                For Each dr As InvoiceItem In _InvoiceItemList
                    Dim divisionAmount As Double = 1
                    ' When the item total is zero the share stays 1, so every item receives the
                    ' full amounts.
                    If totalamount <> 0 Then
                        divisionAmount = (dr.Itemamount) / totalamount
                    End If
                    dr.VATCSTAssessableValue = divisionAmount * taxablevalue
                    If vatamount <> 0 Then
                        dr.VATAmount = divisionAmount * vatamount
                        dr.VATRAte = vatrate
                    End If
                    If cstamount <> 0 Then
                        dr.CSTAmount = divisionAmount * cstamount
                        dr.CSTRate = vatrate
                    End If
                Next
            End If
        Else
            ' With the VAT placeholder, each item's VAT is computed from its own rate. An item of
            ' 200 with 20 freight at 5% gets an assessable value of 220 and VAT of 11.
            For Each dr As InvoiceItem In _InvoiceItemList
                Dim totalamountWithCharges As Double = dr.Itemamount + dr.ItemFreightAmount
                dr.VATCSTAssessableValue = totalamountWithCharges
                dr.VATAmount = totalamountWithCharges * dr.TaxPercentage / 100
                dr.VATRAte = dr.TaxPercentage
            Next
        End If


        ' NetTotal includes only rows flagged isadded, so subtotal rows not flagged as added do
        ' not inflate it.
        NetTotal = GrossTotal + _Connection.CheckNull(dtTaxes.Compute("sum(newformulavalue)", "isadded=true"), GetType(Double))

        Return dtTaxes

    End Function

    ''' <summary>
    ''' Loads the party's GSTIN, GST party type and state, and derives the billing country, billing
    ''' state and shipping defaults from them. If the party is not found, none of these fields
    ''' change.
    ''' </summary>
    Public Sub Get_SetPartySateId(ByVal PartyId As Integer, ByVal BranchStateId As Integer, ByVal PartyStateId As Integer)
        Dim dtPartydetails As DataTable
        Dim PartyGSTNNo As String = ""
        PartyId = _Connection.CheckNull(PartyId, GetType(Integer))
        dtPartydetails = _Connection.ReturnDataTable("select stateid,gstnno,gstpartytype,natureofparty from comn_partymaster where partyid =" & PartyId)

        If dtPartydetails.Rows.Count > 0 Then
            PartyGSTNNo = _Connection.CheckNull(dtPartydetails.Rows(0)("gstnno"), GetType(String))
            _PartyGSTINno = PartyGSTNNo
            _PartyGSTTypeId = _Connection.CheckNull(dtPartydetails.Rows(0)("gstpartytype"), GetType(Integer))

            _SelectedPartyStateID = _Connection.CheckNull(dtPartydetails.Rows(0)("stateid"), GetType(Integer))

            ' The shipping country is always set to the billing country, which is looked up from
            ' the party's state.
            _BillingCountryId = _Connection.ReturnData("select countryid from comn_statemaster  where stateid = " & Me.SelectedPartyStateID, GetType(Integer))
            _ShippingCountryId = _BillingCountryId
            _BillingStateId = Me.SelectedPartyStateID
            ' For GST party type 3 with no shipping state yet, the state is found by
            ' ShippingStateName, compared trimmed and case-insensitively. For other types, an
            ' unset shipping state falls back to the party's state.
            If _PartyGSTTypeId = 3 And _ShippingStateId = 0 Then
                _ShippingStateId = _Connection.ReturnData("select stateid from comn_statemaster  where lower(statename) = '" & ShippingStateName.ToString.Trim.ToLower.Replace("'", "''") & "' ", GetType(Integer))
            End If
            If _PartyGSTTypeId <> 3 And _ShippingStateId = 0 Then
                _ShippingStateId = Me.SelectedPartyStateID
            End If

            Dim natureofparty = _Connection.CheckNull(dtPartydetails.Rows(0)("natureofparty"), GetType(Integer))
            ' Only a nature of party of 5 turns on calculation based on the GST assessable value.
            ' Any other value turns it off.
            If natureofparty = 5 Then
                IsCalculationBasedOnGSTAssesable = True
            Else
                IsCalculationBasedOnGSTAssesable = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the item's GST classification table for the transaction date. When GstSettingValue
    ''' is false, no table is built and the function returns Nothing.
    ''' </summary>
    Public Function GST_FillItemWithRate(ByVal GstSettingValue As Boolean, ByVal t_ItemId As Integer, ByVal t_TransactionDate As String, ByVal ItemRate As Decimal, ByVal ItemDiscount As Decimal, Optional ByVal IsCheckSeprateItemWise As Boolean = False, Optional ByVal gsttaxrate As Double = 0) As DataTable
        If GstSettingValue = True Then
            Dim DtGSTItemRate As DataTable
            If _Connection.CheckNull(t_ItemId, GetType(Integer)) > 0 And IsCheckSeprateItemWise = False Then
                Dim ItemDiscountAmount As Decimal = New Decimal

                ' A percentage discount is taken off the rate before the lookup. A rate of 500
                ' with 10% discount becomes 500 − 50 = 450, with the discount rounded to 2 places.
                If _Connection.CheckNull(ItemDiscount, GetType(Decimal)) > 0 Then
                    ItemDiscountAmount = ((ItemRate * ItemDiscount) / 100)
                    ItemDiscountAmount = Math.Round(ItemDiscountAmount, 2)
                    ItemRate = ItemRate - ItemDiscountAmount
                End If

                ' Both branches work in two steps. The database function returns a query text in
                ' the first cell of its first row, and that text is run again to get the actual
                ' rate table.
                DtGSTItemRate = _Connection.ReturnDataTable("select * from getgstclassificationrate_basedonmanualrate(" & _Connection.CheckNull(t_ItemId, GetType(Integer)) & "," & _Connection.CheckNull(ItemRate, GetType(Decimal)) & ",'" & If(t_TransactionDate, "").Replace("'", "''") & "'," & gsttaxrate & ")")
                DtGSTItemRate = _Connection.ReturnDataTable(DtGSTItemRate.AsEnumerable.ElementAtOrDefault(0)(0))
            Else
                ' This branch is used for item-wise checking or a non-positive item id, and it
                ' passes no rate, so the classification depends only on item and date.
                DtGSTItemRate = _Connection.ReturnDataTable("select * from getgstclassificationrate(" & _Connection.CheckNull(t_ItemId, GetType(Integer)) & ",'" & If(t_TransactionDate, "").Replace("'", "''") & "')")
                DtGSTItemRate = _Connection.ReturnDataTable(DtGSTItemRate.AsEnumerable.ElementAtOrDefault(0)(0))
            End If
            Return DtGSTItemRate
        End If
    End Function

    ''' <summary>
    ''' Returns the rate rows for the item and the party's state. When that state has none, it
    ''' returns the rows stored under state -1, and the result can still be an empty array.
    ''' </summary>
    Public Function GST_GetGSTRate(ByVal DtGSTItemRate As DataTable, ByVal SelectedPartyStateID As Integer, ByVal t_ItemId As Integer, ByVal GSTPartyTypeId As Integer, ByVal BranchStateId As Integer, ByVal ShippingStateId As Integer, ByVal BillingStateId As Integer, ByVal ShippingCountryId As Integer, ByVal BillingCountryId As Integer, ByVal IsExporter As Boolean, ByVal GSTManualAsseable As Boolean, ByRef IsIGST As Boolean) As DataRow()
        Dim dr() As DataRow
        dr = DtGSTItemRate.Select("stateid =" & SelectedPartyStateID & " and itemid =" & t_ItemId)
        If dr.Length = 0 Then
            dr = DtGSTItemRate.Select("stateid = -1 and itemid =" & t_ItemId)
        End If
        Return dr
    End Function

End Class
