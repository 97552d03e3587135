Imports JaltaNex
Imports Xunit

''' <summary>
''' Runs against the database of JALTANEX_CONNECTION, loaded by .ci/db with the schema, the
''' example's sample data and test-data.sql.
''' </summary>
Public Class DebitNoteTests
    ''' <summary>
    ''' One DBConnection is shared by every test of this class, including the direct SQL in
    ''' LastConsumptionDateOnlyMovesForward, so all of them work on the same loaded database.
    ''' </summary>
    Private Shared ReadOnly _Connection As New DBConnection

    ''' <summary>
    ''' Every note built here has invoice number T/1, Pune Branch and Main Store. That is why each
    ''' expected message below begins "Invoice No:T/1", and why a test that changes the store must
    ''' do it after this call.
    ''' </summary>
    Private Shared Function NewNote(ByVal sParty As String, ByVal sTemplate As String, ByVal ParamArray Items() As InvoiceItem) As clsDebitNote
        Dim objNote As New clsDebitNote With {.Connection = _Connection, .InvoiceNo = "T/1", .InvoiceDate = #4/10/2024#, .PartyName = sParty,
            .BranchName = "Pune Branch", .StoreName = "Main Store", .TaxTemplateName = sTemplate, .SalesVoucherType = "Debit Note"}
        For Each objItem As InvoiceItem In Items
            objNote.AddInvoiceItem(objItem)
        Next
        Return objNote
    End Function

    Private Shared Function Amount(ByVal dtTaxes As DataTable, ByVal sTaxName As String) As Decimal
        ' DataTable.Select compares case-insensitively by default, so "CGST", "gst" and "round
        ' off" all match. The helper takes the first matching row, and a tax with no row throws
        ' IndexOutOfRangeException; that is why absent taxes are checked with Select(...).Length
        ' instead.
        Return dtTaxes.Select("taxname='" & sTaxName & "'")(0)("newformulavalue")
    End Function

    <Fact>
    Public Sub IntraStateGSTNoteIsImported()
        Dim objTube As New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 15, .Rate = 120.5, .DiscountPer = 10}
        Dim objShirt As New InvoiceItem With {.ItemName = "SH01", .BaseQty = 2, .Rate = 899.1, .DiscountAmount = 25}
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "GST Sales", objTube, objShirt)
        objNote.AddInvoiceOtherTax(New InvoiceOtherTax With {.OtherTaxName = "Packing Charges", .OtherTaxRate = 40})
        objNote.AddOtherDetail("Transporter", "Blue Dart")
        ' Worked: tube 15 × 120.5 = 1807.5, less 10% = 1626.75; shirt 2 × 899.1 = 1798.2, less 25
        ' = 1773.2; the sum is 3399.95.
        Assert.Equal(3399.95, objNote.GrossTotal, 2)
        Dim dtTaxes As DataTable = objNote.ImportSale()
        Assert.Equal("", objNote.ExceptionMessage)
        ' ImportSale fills TaxPercentage on the caller's items from the masters.
        Assert.Equal(18.0, objTube.TaxPercentage)
        Assert.Equal(5.0, objShirt.TaxPercentage)
        ' CGST is 1626.75 × 9% = 146.4075 plus 1773.2 × 2.5% = 44.33, which gives 190.7375,
        ' expected as 190.74. The gst row is CGST plus SGST, 381.48.
        Assert.Equal(190.74D, Amount(dtTaxes, "CGST"))
        Assert.Equal(190.74D, Amount(dtTaxes, "SGST"))
        Assert.Equal(381.48D, Amount(dtTaxes, "gst"))
        Assert.Equal(40D, Amount(dtTaxes, "packing charges"))
        ' Before rounding, the net is 3399.95 + 381.48 + 40 = 3821.43, so the round-off row takes
        ' -0.43 and NetTotal lands on 3821.
        Assert.Equal(-0.43D, Math.Round(Amount(dtTaxes, "round off"), 2))
        Assert.Equal(0, dtTaxes.Select("taxname='IGST'").Length)
        Assert.Equal(3821.0, objNote.NetTotal, 6)
        Assert.NotEqual(0, objNote.GetOtherDetailList.Rows(0)("fieldid"))
    End Sub

    <Fact>
    Public Sub InterStateGSTNoteTakesIGSTAndTheSlabOfTheRate()
        Dim dtTaxes As DataTable = NewNote("Patel Exports", "GST Sales", New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 4, .Rate = 300},
                                           New InvoiceItem With {.ItemName = "Cotton Shirt", .BaseQty = 1, .Rate = 1500}).ImportSale()
        ' Inter-state, all of the tax is IGST. The valve is 4 × 300 = 1200 at 18%, giving 216, and
        ' the shirt is 1500 at 12%, giving 180, for 396 in all.
        Assert.Equal(396D, Amount(dtTaxes, "IGST"))
        Assert.Equal(0, dtTaxes.Select("taxname='CGST'").Length)
    End Sub

    <Fact>
    Public Sub VATIsSplitByItemRate()
        Dim objValve As New InvoiceItem With {.ItemName = "Brass Valve", .ItemID = 3, .TaxPercentage = 5, .BaseQty = 2, .Rate = 250}
        Dim objShirt As New InvoiceItem With {.ItemName = "Cotton Shirt", .ItemID = 2, .TaxPercentage = 12.5, .BaseQty = 1, .Rate = 333.33}
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "VAT Sales", objValve, objShirt)
        Dim dtTaxes As DataTable = objNote.ImportSale()
        ' The valve is 2 × 250 = 500 at 5%, giving 25. The shirt is 333.33 at 12.5%, giving
        ' 41.66625, which stays unrounded in the tax row but becomes 41.67 in VATAmount. The net
        ' is 500 + 333.33 + 66.66625 = 899.99625, expected as 900.
        Assert.Equal(25D, Amount(dtTaxes, "vat 5%"))
        Assert.Equal(41.66625D, Amount(dtTaxes, "vat 12.5%"))
        Assert.Equal(66.66625D, Amount(dtTaxes, "vat"))
        Assert.Equal(900.0, objNote.NetTotal, 6)
        Assert.Equal(25.0, objValve.VATAmount)
        Assert.Equal(41.67, objShirt.VATAmount)
        Assert.Equal(12.5, objShirt.VATRAte)
    End Sub

    <Fact>
    Public Sub MissingMastersStopTheImportWithAMessage()
        ' Each case has exactly one unknown master: the party, then the item, then the store. The
        ' store is set after NewNote, which would otherwise put Main Store back. The import
        ' returns Nothing, and the message names the invoice and the missing value.
        Dim objNote As clsDebitNote = NewNote("Unknown Party", "GST Sales", New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 1, .Rate = 100})
        Assert.Null(objNote.ImportSale())
        Assert.Equal("Invoice No:T/1 Party: Unknown Party not found in database", objNote.ExceptionMessage)
        objNote = NewNote("Sharma Traders", "GST Sales", New InvoiceItem With {.ItemName = "Copper Wire", .BaseQty = 1, .Rate = 100})
        Assert.Null(objNote.ImportSale())
        Assert.Equal("Invoice No:T/1 Item: [ Copper Wire ] not found in database", objNote.ExceptionMessage)
        objNote = NewNote("Sharma Traders", "GST Sales", New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 1, .Rate = 100})
        objNote.StoreName = "Old Store"
        Assert.Null(objNote.ImportSale())
        Assert.Equal("Invoice No:T/1 Store: [ Old Store ] not found in database", objNote.ExceptionMessage)
        objNote = NewNote("Sharma Traders", "GST Sales", New InvoiceItem With {.ItemName = "OP01", .BaseQty = 1, .Rate = 100})
        Assert.Null(objNote.ImportSale())
        Assert.Equal("Invoice No:T/1 Item: [ OP01 ] not found in database", objNote.ExceptionMessage)
    End Sub

    <Fact>
    Public Sub NamesWithAnApostropheAreFound()
        ' The apostrophe has to survive both the party lookup and the field lookup. The party is
        ' expected as id 4 of the test data, and the saved field is expected to get a nonzero
        ' fieldid.
        Dim objNote As clsDebitNote = NewNote("D'Souza Traders", "GST Sales", New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 1, .Rate = 100})
        objNote.AddOtherDetail("Driver's Name", "Ravi")
        Assert.NotNull(objNote.ImportSale())
        Assert.Equal(4, objNote.PartyID)
        Assert.NotEqual(0, objNote.GetOtherDetailList.Rows(0)("fieldid"))
    End Sub

    <Fact>
    Public Sub AnItemOnTwoLinesIsTaxedOnEachLine()
        Dim dtTaxes As DataTable = NewNote("Patel Exports", "GST Sales", New InvoiceItem With {.ItemName = "Cotton Shirt", .BaseQty = 1, .Rate = 900},
                                           New InvoiceItem With {.ItemName = "Cotton Shirt", .BaseQty = 1, .Rate = 1500}).ImportSale()
        ' Each line takes the slab for its own rate: 900 at 5% is 45 and 1500 at 12% is 180, which
        ' gives 225. Pooling the two lines as 2400 at 12% would give 288.
        Assert.Equal(225D, Amount(dtTaxes, "IGST"))
    End Sub

    <Fact>
    Public Sub AFormulaThatCannotBeWorkedOutStopsTheImport()
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "Bad Formula Sales", New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 1, .Rate = 100})
        Assert.Null(objNote.ImportSale())
        ' Only the prefix naming the invoice and the tax, in lower case, is fixed, so only the
        ' start of the message is checked.
        Assert.StartsWith("Invoice No:T/1 Tax: [ packing charges ] ", objNote.ExceptionMessage)
    End Sub

    <Fact>
    Public Sub BatchShortfallStopsTheImport()
        ' The test data holds batch stock of Steel Tube for exactly 30, so 31 is the smallest
        ' quantity that fails.
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "GST Sales", New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 31, .Rate = 100})
        Assert.Null(objNote.ImportSale())
        Assert.Equal("Invoice No:T/1 Item: [ Steel Tube ] Batch stock not matched", objNote.ExceptionMessage)
        Assert.NotNull(NewNote("Sharma Traders", "GST Sales", New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 30, .Rate = 100}).ImportSale())
    End Sub

    <Fact>
    Public Sub RepeatedItemsOfClient1072AreReported()
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "GST Sales")
        For Each sName As String In {"Steel Tube", "Steel Tube", "Brass Valve", "Brass Valve"}
            objNote.AddInvoiceItem(New InvoiceItem With {.ItemName = sName, .BaseQty = 1, .Rate = 100})
        Next
        ' With ClientID 1072 set, the two repeated names are expected to stop the import with a
        ' duplicate-rows message.
        objNote.ClientID = 1072
        Assert.Null(objNote.ImportSale())
        Assert.EndsWith("Duplicate rows found in import file.", objNote.ExceptionMessage)
    End Sub

    <Fact>
    Public Sub CompositionPartyGetsNoGST()
        Dim objNote As clsDebitNote = NewNote("Ghosh Composition", "GST Sales", New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 1, .Rate = 100.4})
        Dim dtTaxes As DataTable = objNote.ImportSale()
        Assert.Equal(0, dtTaxes.Select("taxname='CGST'").Length)
        Assert.Equal(100.0, objNote.NetTotal, 6)
    End Sub

    <Fact>
    Public Sub GSTRowsAlreadyInTheTemplateTakeTheAmounts()
        ' Worked: the valve is 100 at 9% CGST, giving 9, and the shirt is 200 at 2.5%, giving 5,
        ' so CGST and SGST are 14 each. The template's IGST row stays at 0, and the net is 300 +
        ' 28 = 328.
        Dim objNote As clsDebitNote = NewNote("Sharma Traders", "GST Split Sales", New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 1, .Rate = 100},
                                              New InvoiceItem With {.ItemName = "Cotton Shirt", .BaseQty = 1, .Rate = 200})
        objNote.AddInvoiceGSTItem(New InvoiceGSTItem)
        Dim dtTaxes As DataTable = objNote.ImportSale()
        Assert.Equal(14D, Amount(dtTaxes, "cgst"))
        Assert.Equal(14D, Amount(dtTaxes, "sgst"))
        Assert.Equal(0D, Amount(dtTaxes, "igst"))
        Assert.Equal(328.0, objNote.NetTotal, 6)
    End Sub

    <Fact>
    Public Sub CostPriceIsTheWeightedAverageOfStock()
        Dim objNote As New clsDebitNote With {.Connection = _Connection, .BranchID = 1}
        ' The expected cost is a weighted average rounded to four places, 106.6667. On the January
        ' date only the stock at 100 counts, and with no stock the price is 0.
        Assert.Equal(106.6667D, objNote.GetItemCostPrice(1, 1, #4/10/2024#, "NULL", 5))
        Assert.Equal(100D, objNote.GetItemCostPrice(1, 1, #1/31/2024#, "NULL", 5))
        Assert.Equal(0D, objNote.GetItemCostPrice(1, 2, #4/10/2024#, "NULL", 5))
    End Sub

    <Fact>
    Public Sub LastConsumptionDateOnlyMovesForward()
        Dim objNote As New clsDebitNote With {.Connection = _Connection, .BranchID = 1}
        For Each bStore As Boolean In {True, False}
            Dim sTable As String = If(bStore, "stor_itemlastconsumptiondate", "stag_itemlastconsumptiondate")
            ' Removing item 3's row first makes the first call insert. The call returns False in
            ' every case here. The stored date moves forward from 10 to 12 March but never back to
            ' 5 March, and the store and stag tables are checked the same way.
            _Connection.ExecuteQuery("DELETE FROM " & sTable & " WHERE itemid=$1", _Connection.Conn, Nothing, False, {3})
            Assert.False(objNote.UpdateLastConsumptionDate(bStore, 2, 3, #3/10/2024#))
            Assert.False(objNote.UpdateLastConsumptionDate(bStore, 2, 3, #3/5/2024#))
            Assert.Equal(#3/10/2024#, _Connection.ReturnData("SELECT lastdate FROM " & sTable & " WHERE itemid=$1", GetType(Date), Nothing, False, {3}))
            Assert.False(objNote.UpdateLastConsumptionDate(bStore, 2, 3, #3/12/2024#))
            Assert.Equal(#3/12/2024#, _Connection.ReturnData("SELECT lastdate FROM " & sTable & " WHERE itemid=$1", GetType(Date), Nothing, False, {3}))
        Next
    End Sub

    <Fact>
    Public Sub PartyGSTDetailsAreSet()
        Dim objNote As New clsDebitNote With {.Connection = _Connection}
        ' State 27 is passed in, yet the test expects 24 for both the selected party state and the
        ' shipping state, with the GSTIN and the billing country taken for party 2.
        objNote.Get_SetPartySateId(2, 27, 0)
        Assert.Equal("24AAACP5678B1Z2", objNote.PartyGSTINno)
        Assert.Equal(24, objNote.SelectedPartyStateID)
        Assert.Equal(24, objNote.ShippingStateId)
        Assert.Equal(1, objNote.BillingCountryId)
    End Sub

    <Fact>
    Public Sub GSTRateLookUps()
        Dim objNote As New clsDebitNote With {.Connection = _Connection}
        Assert.Equal({2}, objNote.GST_GetListItemOnRate(True).AsEnumerable.Select(Function(r) CInt(r("itemid"))))
        ' For item 2, with the other arguments unchanged, the rate is 5% at a price of 1100 and
        ' 12% at 1200.
        Dim dtRates As DataTable = objNote.GST_FillItemWithRate(True, 2, "10-Apr-2024", 1100, 10)
        Assert.Equal(5D, CDec(objNote.GST_GetGSTRate(dtRates, 27, 2, 1, 27, 27, 27, 1, 1, False, False, False)(0)("igstrate")))
        dtRates = objNote.GST_FillItemWithRate(True, 2, "10-Apr-2024", 1200, 10)
        Assert.Equal(12D, CDec(objNote.GST_GetGSTRate(dtRates, 27, 2, 1, 27, 27, 27, 1, 1, False, False, False)(0)("igstrate")))
        ' For a date in 2017, item 1 gets no rate rows at all.
        dtRates = objNote.GST_FillItemWithRate(True, 1, "10-Apr-2024", 0, 0, True)
        Assert.Equal(9D, CDec(objNote.GST_GetGSTRate(dtRates, 24, 1, 1, 27, 27, 27, 1, 1, False, False, False)(0)("cgstrate")))
        Assert.Equal(0, objNote.GST_FillItemWithRate(True, 1, "10-Apr-2017", 0, 0, True).Rows.Count)
    End Sub

    <Fact>
    Public Sub UnitsAreConverted()
        Dim objNote As New clsDebitNote With {.Connection = _Connection}
        ' Item 1 converts by a factor of 10 in both directions: 25 becomes 2.5 with False, and 2
        ' becomes 20 with True. Items 2 and 4 give 0.
        Assert.Equal(2.5, objNote.UOMConversion(1, 25, False))
        Assert.Equal(20.0, objNote.UOMConversion(1, 2, True))
        Assert.Equal(0.0, objNote.UOMConversion(2, 2, True))
        Assert.Equal(0.0, objNote.UOMConversion(4, 25, False))
    End Sub
End Class

Public Class InvoiceItemTests
    <Fact>
    Public Sub LineAmountsFollowDiscountFreightAndInclusiveRate()
        ' Worked: 25 × 10 = 250. Both 10% off and 25 off give 225, and freight of 10 is also taken
        ' off, which gives 215.
        Assert.Equal(225.0, New InvoiceItem With {.Rate = 25, .BaseQty = 10, .DiscountPer = 10}.ItemAmount)
        Assert.Equal(225.0, New InvoiceItem With {.Rate = 25, .BaseQty = 10, .DiscountAmount = 25}.ItemAmount)
        Assert.Equal(215.0, New InvoiceItem With {.Rate = 25, .BaseQty = 10, .DiscountAmount = 25, .ItemFreightAmount = 10}.ItemAmount)
        ' With IsInclusiveOfTax, Rate is backed out of the inclusive rate: 118 / 1.18 = 100, and 2
        ' × 100 = 200.
        Dim objItem As New InvoiceItem With {.IsInclusiveOfTax = True, .RateInclusiveTax = 118, .TaxPercentage = 18, .BaseQty = 2}
        Assert.Equal(200.0, objItem.ItemAmount)
        Assert.Equal(100.0, objItem.Rate)
        objItem.InwardChallanDetailID = 70000
        Assert.Equal(70000, objItem.InwardChallanDetailID)
    End Sub
End Class
