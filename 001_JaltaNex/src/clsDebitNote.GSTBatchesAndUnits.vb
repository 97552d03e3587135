' Computes GST for a debit note and prepares its batch and unit quantities. GSTCalculation first
' has CalculateGSTAssessableValue spread a tax row's taxable amount over the GST item list. The
' split follows the invoice line amounts, and each item then gets its IGST, CGST, SGST and cess
' amounts. GSTCalculation sums those per tax type into rows of the tax table dt and reorders them
' around the row with taxid -20. FillBatchFifo spreads each batch-enabled item's base quantity
' over its DtBatchStock rows by ascending batchid, using UOMConversion for the alternate-unit
' quantity. The invoice item list, the GST item list, _GrossTotal and the batch table are state
' shared by these methods.
Imports InterfacePortal
Imports Devart.Data.PostgreSql
Imports System.Math
Partial Public Class clsDebitNote
    Inherits clsUtility
    Implements IERP_Sales

#Region "GST  Related Functions "

    ''' <summary>
    ''' Fetch List Of GST Item on 
    ''' </summary>
    ''' <param name="GstSettingValue"></param>
    ''' <returns></returns>
    Public Function GST_GetListItemOnRate(ByVal GstSettingValue As Boolean) As DataTable
        ' With the setting off, the function reaches End Function without a Return and so gives
        ' Nothing, which callers must allow for.
        If GstSettingValue = True Then
            ' Lists only items whose GST classification has gstincalculationbasedon equal to 2.
            Return _Connection.ReturnDataTable("Select im.itemid from stor_itemmaster im " & _
                                                     " Inner Join acc_exciseclassification gst on  im.exciseclassificationid = gst.exciseclassificationid " & _
                                                     " And gst.gstincalculationbasedon= 2 ")
        End If
    End Function

    ''' <summary>
    ''' Spreads the tax row's amount over the GST items by their share of the invoice gross total
    ''' and fills each item's IGST, SGST, CGST and cess amounts in place. When the gross total is
    ''' not above 0, the items keep whatever amounts they already had.
    ''' </summary>
    Public Sub CalculateGSTAssessableValue(ByVal R As DataRow, ByRef _InvoiceItemGSTList As List(Of InvoiceGSTItem), ByVal Item_Total As Decimal, ByVal iRoundOffDecimal As UInt16)
        Dim rate As Double, newFormulaValue As Object

        rate = _Connection.CheckNull(R("rate"), GetType(Double), False)

        ' A rate of 0 is taken as 100, so the full newformula amount becomes the base.
        If rate = 0 Then
            rate = 100
        End If

        ' Example: newformula 1000 at rate 50 gives 500, rounded to iRoundOffDecimal places with
        ' halves away from zero.
        newFormulaValue = Math.Round(Val(_Connection.CheckNull(R("newformula"), GetType(Decimal), False)) * rate / 100, iRoundOffDecimal, MidpointRounding.AwayFromZero)

        ' count falls by one per item, so it equals 1 exactly on the last item of the list.
        Dim count As Integer = _InvoiceItemGSTList.Count
        Dim Accumulated_Assessable_Val As Decimal = 0
        Try
            ' A failure while summing is swallowed, and the previous _GrossTotal is kept.
            _GrossTotal = _InvoiceItemList.Sum(Function(item) item.ItemAmount)
        Catch ex As Exception
        End Try


        Dim LastItemTaxValueAdjustment As Decimal = 0

        '---- label Tax Amount cannnot be less than 0 if Gross total is 0 
        If _GrossTotal > 0 Then

            For Each _InvoiceGSTItem As InvoiceGSTItem In _InvoiceItemGSTList
                ' The Item_Total argument is replaced here for each row. The n-th row of an item
                ' takes the amount of the item's n-th invoice line, and 0 when there is none.
                Dim ItemLine As Integer = _InvoiceItemGSTList.TakeWhile(Function(g) g IsNot _InvoiceGSTItem).Count(Function(g) g.gstItemid = _InvoiceGSTItem.gstItemid)
                Item_Total = _InvoiceItemList.Where(Function(v) v.ItemID = _InvoiceGSTItem.gstItemid).Select(Function(item) item.ItemAmount).ElementAtOrDefault(ItemLine)

                ' The last item takes what the others left, so the assessable values add up to
                ' newFormulaValue exactly despite 4-decimal rounding. Example: 1000 over lines of
                ' 100 and 200 gives 333.3333, then 1000 - 333.3333 = 666.6667. A list of one item
                ' gets the whole amount.
                If count = 1 Then
                    _InvoiceGSTItem.gst_asseablevalue = newFormulaValue - Accumulated_Assessable_Val
                Else
                    'This code has been added for Invoice amount to be equals to Item taxable amount + taxes GST
                    _InvoiceGSTItem.gst_asseablevalue = Math.Round((Item_Total * newFormulaValue) / _GrossTotal, 4, MidpointRounding.AwayFromZero)
                    'ends here 
                    Accumulated_Assessable_Val += _InvoiceGSTItem.gst_asseablevalue
                End If

                _InvoiceGSTItem.gst_asseablevalue += LastItemTaxValueAdjustment

                ' Each tax is the assessable value times its rate over 100, rounded to 2 places
                ' with Math.Round's default to-even mode. With rate 18, 333.3333 gives 60.00.
                _InvoiceGSTItem.igstamount = _Connection.CheckNull(Math.Round(_InvoiceGSTItem.gst_asseablevalue * _Connection.CheckNull(_InvoiceGSTItem.igstrate, GetType(Decimal), False) / 100, 2), GetType(Decimal), False)

                _InvoiceGSTItem.sgstamount = _Connection.CheckNull(Math.Round(_InvoiceGSTItem.gst_asseablevalue * _Connection.CheckNull(_InvoiceGSTItem.sgstrate, GetType(Decimal), False) / 100, 2), GetType(Decimal), False)
                _InvoiceGSTItem.cgstamount = _Connection.CheckNull(Math.Round(_InvoiceGSTItem.gst_asseablevalue * _Connection.CheckNull(_InvoiceGSTItem.cgstrate, GetType(Decimal), False) / 100, 2), GetType(Decimal), False)

                ' Cess is charged on the tax amount, not on the assessable value. It uses IGST
                ' when that is positive, else SGST plus CGST. Example: IGST 60.00 at a cess rate
                ' of 12 gives 7.20.
                If _Connection.CheckNull(_InvoiceGSTItem.igstamount, GetType(Decimal), False) > 0 Then
                    _InvoiceGSTItem.gstcessamount = _Connection.CheckNull(Math.Round((_InvoiceGSTItem.igstamount * _Connection.CheckNull(_InvoiceGSTItem.gstcessrate, GetType(Decimal), False)) / 100, 2), GetType(Decimal), False)
                Else
                    _InvoiceGSTItem.sgstamount = _Connection.CheckNull(_InvoiceGSTItem.sgstamount, GetType(Decimal), False)
                    _InvoiceGSTItem.cgstamount = _Connection.CheckNull(_InvoiceGSTItem.cgstamount, GetType(Decimal), False)
                    _InvoiceGSTItem.gstcessamount = _Connection.CheckNull(Math.Round(((_InvoiceGSTItem.sgstamount + _InvoiceGSTItem.cgstamount) * _Connection.CheckNull(_InvoiceGSTItem.gstcessrate, GetType(Decimal), False)) / 100, 2), GetType(Decimal), False)
                End If
                count -= 1

            Next

        End If

    End Sub


    ''' <summary>
    ''' Refreshes the GST tax rows of dt from the item-level amounts and keeps dt's tax order
    ''' consistent. dt must hold at least one row, since new rows copy values from its first row.
    ''' </summary>
    Public Sub GSTCalculation(ByRef R As DataRow, ByRef dt As DataTable, ByVal iRoundOffDecimal As UInt16, ByRef _InvoiceItemGSTList As List(Of InvoiceGSTItem))
        Dim dtGSTTaxMaster As DataTable
        Dim MaxOrder As Integer
        Dim MaxOrderForIndirectTax As Integer
        Dim subtype As String
        Dim SelectRows() As DataRow
        Dim SelectRow, SelectRowTaxId As DataRow

        ' The row with taxid -20 marks where GST rows go; new GST rows take its order.
        MaxOrder = _Connection.CheckNull(dt.Compute("Max([taxorder])", "taxid = -20"), GetType(Integer), False)

        'Find Max Tax Ordder For Indirect Tax
        MaxOrderForIndirectTax = _Connection.CheckNull(dt.Compute("Max([taxorder])", "(taxtypeid = 8 or taxtypeid=9 or taxtypeid=10)"), GetType(Integer), False)

        ' Concatenated into the query below, so only tax master rows with subtype true are read.
        subtype = "true"

        Dim iSum As Decimal = _InvoiceItemList.Sum(Function(item) item.ItemAmount)

        ' Item amounts are recalculated here so that the per-type sums below use current values.
        CalculateGSTAssessableValue(R, _InvoiceItemGSTList, iSum, iRoundOffDecimal)

        dtGSTTaxMaster = _Connection.ReturnDataTable("select * from acc_taxmaster where taxtypeid in (8,9,10,11) " & _
                                                             "and subtype = " & subtype & " and isactive =true ORDER BY taxtypeid ")
        If dtGSTTaxMaster IsNot Nothing Then
            For Each R1 As DataRow In dtGSTTaxMaster.Rows
                Dim formulaValue As Decimal = 0
                ' Each tax master row sums the matching item amount over all GST items.
                Select Case R1("taxtypeid")
                    Case 8  'igst 
                        formulaValue = _InvoiceItemGSTList.Select(Function(e) e.igstamount).Sum

                    Case 9  'cgst 
                        formulaValue = _InvoiceItemGSTList.Select(Function(e) e.cgstamount).Sum

                    Case 10  'sgst
                        formulaValue = _InvoiceItemGSTList.Select(Function(e) e.sgstamount).Sum

                    Case 11  'gtscess
                        formulaValue = _InvoiceItemGSTList.Select(Function(e) e.gstcessamount).Sum
                End Select

                ' A row is added only when dt lacks this taxid and the sum is positive. An
                ' existing row is updated instead, and a missing row with a zero sum is not added.
                If dt.Select("taxid =" & _Connection.CheckNull(R1("taxid"), GetType(Integer), False)).Count = 0 And formulaValue > 0 Then
                    'Need to filter data according to tax
                    SelectRowTaxId = dt.NewRow
                    With SelectRowTaxId
                        .Item("taxtemplatedetailid") = 0
                        .Item("taxid") = R1("taxid")
                        SelectRowTaxId("taxname") = R1("taxname")
                        .Item("rate") = 0
                        ' The amount is carried in newformulavalue, while rate stays 0.
                        .Item("Formula") = "[Gross Total]"
                        .Item("formulavalue") = "[0]"
                        .Item("taxorder") = MaxOrder
                        .Item("newformulavalue") = formulaValue
                        .Item("taxtypeid") = R1("taxtypeid")
                        .Item("issurcharge") = False
                        .Item("asperactual") = False
                        .Item("isadded") = True
                        .Item("rounding_limit") = dt.Rows(0)("rounding_limit")

                        ' Columns present only in some tax tables are filled when they exist, so
                        ' the same routine serves tables of different shapes.
                        If dt.Columns.Contains("busedinlandedcost") Then .Item("busedinlandedcost") = False
                        If dt.Columns.Contains("exporttaxamount") Then .Item("exporttaxamount") = 0
                        If dt.Columns.Contains("isamtbased") Then .Item("isamtbased") = -1
                        If dt.Columns.Contains("isindefaultcurrency") Then .Item("isindefaultcurrency") = dt.Rows(0)("isindefaultcurrency")
                        If dt.Columns.Contains("formula_on") Then .Item("formula_on") = 0

                    End With

                    dt.Rows.Add(SelectRowTaxId)
                    'This AcceptChanges() is needed, otherwise multiple rows will add when CblPReturnAuto.refreshData() function called and Gst Tax Amount is not properly calculated
                    dt.AcceptChanges()
                Else
                    SelectRows = dt.Select("taxid =" & _Connection.CheckNull(R1("taxid"), GetType(Integer), False))
                    If SelectRows.Length > 0 Then
                        SelectRow = SelectRows(0)
                        ' The row's amount is overwritten even when the summed amount is 0, so an
                        ' earlier amount does not linger.
                        SelectRow("newformulavalue") = formulaValue
                    End If
                    dt.AcceptChanges()
                End If
            Next
        End If


        ' MaxOrderForIndirectTax was read before any rows were added, so it reflects dt as passed
        ' in. Here the new IGST, CGST and SGST rows keep MaxOrder, while the -20 row, cess rows
        ' and every later row move up one. Example: a -20 row at 3, a later tax at 4 and a new
        ' IGST at 3 become IGST 3, -20 row 4 and later tax 5. A new cess row also moves to 4.
        If MaxOrderForIndirectTax = 0 Then
            'If Any Tex is Not Present Then
            Dim TaxRows As DataRow() = dt.Select("taxorder >=" & MaxOrder)
            For I As Integer = 0 To TaxRows.Length - 1
                SelectRowTaxId = TaxRows(I)
                If SelectRowTaxId("taxid") = -20 Then
                    SelectRowTaxId("taxorder") += 1
                ElseIf SelectRowTaxId("taxid") <> -20 And _Connection.CheckNull(SelectRowTaxId("taxtypeid"), GetType(Integer), False) = 11 Then
                    'Gst cess tax
                    SelectRowTaxId("taxorder") += 1
                ElseIf SelectRowTaxId("taxorder") > MaxOrder Then

                    'GST One more tax
                    SelectRowTaxId("taxorder") += 1

                End If
            Next
        Else
            ' Otherwise all IGST, CGST and SGST rows share the lowest order found among them.
            Dim minimumTaxOrder As Integer = _Connection.CheckNull(dt.Compute("MIN([taxorder])", "(taxtypeid = 8 or taxtypeid=9 or taxtypeid=10)"), GetType(Integer), False)
            Dim TaxRows As DataRow() = dt.Select("(taxtypeid = 8 or taxtypeid=9 or taxtypeid=10)")
            For Each _row As DataRow In TaxRows
                _row("taxorder") = minimumTaxOrder
            Next
        End If
        dt.AcceptChanges()

    End Sub

#End Region

    ''' <summary>
    ''' Filling data to batch stock if isAutoBatchConsumeSI is true for SI
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FillBatchFifo() As Boolean
        ' With auto batch consumption off, nothing is allocated and the caller proceeds.
        If IsAutoBatchConsumeSI = False Then
            Return True
        End If
        ' Edits through the view write into DtBatchStock rows. The RowFilter stays on the last
        ' item's id after the loop.
        Dim dv As DataView = DtBatchStock.DefaultView
        For Each ItmP As InvoiceItem In _InvoiceItemList
            ' The flag is read from the item master for each invoice line, and lines whose item
            ' has batch creation off are skipped.
            Dim isBatchEnable As Boolean = _Connection.ReturnData("SELECT COALESCE(isenablebatchcreation,FALSE) as isenablebatchcreation from stor_itemmaster where itemid=" & ItmP.ItemID & "", GetType(Boolean))
            If isBatchEnable Then
                dv.RowFilter = "itemid=" & ItmP.ItemID
                ' Batches are consumed lowest batchid first.
                dv.Sort = "batchid ASC"
                Dim remainqty As Double = 0
                Dim iTotalQty As Decimal = 0
                If dv.Count > 0 Then
                    remainqty = ItmP.BaseQty
                    ' Each batch gives all its baseqty while demand remains, the batch where
                    ' demand runs out gives the remainder, and later batches get 0. Example: a
                    ' need of 25 over batches of 10, 10 and 10 gives 10, 10 and 5.
                    For i = 0 To dv.Count - 1
                        If remainqty > 0 Then
                            If remainqty >= dv(i)("baseqty") Then
                                dv(i)("adjbaseqty") = dv(i)("baseqty")
                                ' adjaltqty is the allocated base quantity converted to the
                                ' alternate unit (isAltUOM False).
                                dv(i)("adjaltqty") = UOMConversion(dv(i)("itemid"), dv(i)("adjbaseqty"), False)
                                remainqty -= dv(i)("baseqty")
                                iTotalQty += dv(i)("adjbaseqty")
                            Else
                                dv(i)("adjbaseqty") = remainqty
                                dv(i)("adjaltqty") = UOMConversion(dv(i)("itemid"), CDec(remainqty), False)
                                remainqty = 0
                                iTotalQty += dv(i)("adjbaseqty")
                            End If
                        Else
                            dv(i)("adjbaseqty") = 0
                            dv(i)("adjaltqty") = 0
                        End If
                    Next
                Else
                    ShowExceptionERP(InvNo & "Item: [ " & ItmP.ItemName & " ] Batch stock not available")
                    Return False
                End If
                ' Stock short of the line's BaseQty leaves a smaller total and fails the document.
                ' Example: a need of 25 with batches of 10 and 10 allocates only 20.
                If Convert.ToDouble(iTotalQty) <> ItmP.BaseQty Then
                    ShowExceptionERP(InvNo & "Item: [ " & ItmP.ItemName & " ] Batch stock not matched")
                    Return False
                End If
            End If
        Next
        ' Changes are accepted only when every batch-enabled line was fully allocated; the early
        ' returns leave them unaccepted.
        DtBatchStock.AcceptChanges()
        Return True
    End Function



    ''' <summary>
    ''' Returns Great UOm conversion from item id 
    ''' </summary>
    ''' <param name="itemId"></param>
    ''' <param name="Quantity"></param>
    ''' <param name="isAltUOM"></param>
    ''' <param name="DQty"></param>
    ''' <param name="DtItem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UOMConversion(ByVal itemId As Object, ByVal Quantity As Decimal, ByVal isAltUOM As Boolean, Optional ByVal DQty As Double = 0, Optional ByVal DtItem As DataTable = Nothing) As Double

        ' Converts between an item's base and alternate units using conversion and denominator
        ' from the item master. isAltUOM True returns conversion × Quantity ÷ denominator in
        ' base-unit decimals. False returns denominator × Quantity ÷ conversion in alternate-unit
        ' decimals.
        Dim Conversion As Decimal = 0
        Dim Denominator As Decimal = 0
        Dim R As DataRow = Nothing
        ' A null item id gives 0, as does an item with no alternate unit, for which no record
        ' comes back.
        If itemId Is DBNull.Value Then
            Return 0
        Else
            R = _Connection.ReturnRecord("Select conversion, denominator,isfixed, COALESCE(mmbu.noofdecimalplace,0) AS basedecimalplace, " & _
                                        " COALESCE(mmau.noofdecimalplace,0) AS altdecimalplace from stor_itemmaster itm" & _
                                        " LEFT JOIN stor_measurementunit mmbu ON itm.unitid = mmbu.unitid " & _
                                        " LEFT JOIN stor_measurementunit mmau ON itm.altunitid = mmau.unitid" & _
                                        " where itemid=" & CLng(itemId) & " AND altunitid IS NOT NULL")
            If R IsNot Nothing Then
                ' For items whose conversion is not fixed, a positive DQty is returned as given,
                ' only rounded to the target unit's decimals, and Quantity is ignored.
                If R("isfixed") = False Then
                    If DQty > 0 Then
                        If isAltUOM Then
                            ' A unit with 0 decimal places rounds up, so 2.1 becomes 3.
                            If R("basedecimalplace") = 0 Then
                                Return Math.Ceiling(DQty)
                            Else
                                Return Math.Round(DQty, _Connection.CheckNull(R("basedecimalplace"), GetType(Integer), False))
                            End If

                        Else
                            If R("altdecimalplace") = 0 Then
                                Return Math.Ceiling(DQty)
                            Else
                                Return Math.Round(DQty, _Connection.CheckNull(R("altdecimalplace"), GetType(Integer), False))
                            End If

                        End If
                    End If
                End If
                ' Null factors become 0, and a 0 divisor makes the result 0 rather than a division
                ' error.
                Conversion = IIf(R("conversion") Is DBNull.Value, 0, R("conversion"))
                Denominator = IIf(R("denominator") Is DBNull.Value, 0, R("denominator"))
                If isAltUOM Then
                    If R("basedecimalplace") = 0 Then
                        Return If(Denominator = 0, 0, Math.Ceiling(Conversion * Quantity / Denominator))
                    Else
                        Return If(Denominator = 0, 0, Math.Round(Conversion * Quantity / Denominator, _Connection.CheckNull(R("basedecimalplace"), GetType(Integer), False)))
                    End If

                Else
                    If R("altdecimalplace") = 0 Then
                        ' Example: conversion 12, denominator 1 and 30 base units give 2.5
                        ' alternate units. That shows as 3 with 0 decimals, or 2.50 with 2.
                        Return If(Conversion = 0, 0, Math.Ceiling(Denominator * Quantity / Conversion))
                    Else
                        ' Only this branch rounds halves away from zero; the base-unit branch uses
                        ' Math.Round's default mode.
                        Return If(Conversion = 0, 0, Math.Round(Denominator * Quantity / Conversion, _Connection.CheckNull(R("altdecimalplace"), GetType(Integer), False), MidpointRounding.AwayFromZero))
                    End If

                End If

            Else
                Return 0
            End If
        End If

    End Function

End Class
