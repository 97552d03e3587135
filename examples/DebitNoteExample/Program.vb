Imports JaltaNex
''' <summary>
''' Plays the portal's caller of clsDebitNote on the database of JALTANEX_CONNECTION (loaded with
''' schema.sql and sample-data.sql): imports debit notes with GST, VAT and a missing party, and runs
''' the look-ups beside the import.
''' </summary>
Module Program
    Sub Main()
        ' One connection serves every note and the look-ups at the end.
        Dim objConnection As New DBConnection

        ' Intra-state GST: CGST + SGST, an other tax and a round-off; batches are consumed FIFO.
        Dim objNote As NewNote = New NewNote(objConnection, "DN/1", "Sharma Traders", "GST Sales")
        objNote.Add(New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 15, .Rate = 120.5, .DiscountPer = 10})
        objNote.Add(New InvoiceItem With {.ItemName = "SH01", .BaseQty = 2, .Rate = 899.1, .DiscountAmount = 25})
        objNote.Note.AddInvoiceOtherTax(New InvoiceOtherTax With {.OtherTaxName = "Packing Charges", .OtherTaxRate = 40})
        objNote.Note.AddOtherDetail("Transporter", "Blue Dart")
        ' Import prints the gross total before the import, then the taxes or the reason it
        ' stopped.
        objNote.Import()

        ' Inter-state GST: IGST.
        objNote = New NewNote(objConnection, "DN/2", "Patel Exports", "GST Sales")
        objNote.Add(New InvoiceItem With {.ItemName = "Brass Valve", .BaseQty = 4, .Rate = 300})
        objNote.Add(New InvoiceItem With {.ItemName = "Cotton Shirt", .BaseQty = 1, .Rate = 1500})
        objNote.Import()

        ' VAT split by item rate: the items come with their ids and tax percentages.
        objNote = New NewNote(objConnection, "DN/3", "Sharma Traders", "VAT Sales")
        objNote.Add(New InvoiceItem With {.ItemName = "Brass Valve", .ItemID = 3, .TaxPercentage = 5, .BaseQty = 2, .Rate = 250})
        objNote.Add(New InvoiceItem With {.ItemName = "Cotton Shirt", .ItemID = 2, .TaxPercentage = 12.5, .BaseQty = 1, .Rate = 333.33})
        objNote.Import()

        ' A party that is not in the database stops the import.
        objNote = New NewNote(objConnection, "DN/4", "Unknown Party", "GST Sales")
        objNote.Add(New InvoiceItem With {.ItemName = "Steel Tube", .BaseQty = 1, .Rate = 100})
        ' ImportSale is expected to return Nothing here, so Import prints ExceptionMessage and no
        ' taxes.
        objNote.Import()

        ' The look-ups beside the import.
        Dim objDebitNote As New clsDebitNote With {.Connection = objConnection, .BranchID = 1}
        Console.WriteLine("Cost price of Steel Tube, 5 Nos on 10-Apr-2024: " & objDebitNote.GetItemCostPrice(1, 1, #4/10/2024#, "NULL", 5))
        ' The labels read the return as a failure flag; the Boolean picks store or stage, and the
        ' query below reads back the date stored for item 1.
        Console.WriteLine("Last consumption date (store) failed: " & objDebitNote.UpdateLastConsumptionDate(True, 1, 1, #4/10/2024#))
        Console.WriteLine("Last consumption date (stage) failed: " & objDebitNote.UpdateLastConsumptionDate(False, 7, 1, #4/10/2024#))
        ' The item id is bound as the $1 parameter from the array rather than written into the SQL
        ' text.
        Console.WriteLine("Stored: " & objConnection.ReturnData("SELECT lastdate FROM stor_itemlastconsumptiondate WHERE itemid=$1", GetType(Date), Nothing, False, {1}))
        ' This call fills the party properties printed on the next line, so it has to come first.
        objDebitNote.Get_SetPartySateId(2, 27, 0)
        Console.WriteLine("Party 2: GSTIN " & objDebitNote.PartyGSTINno & ", GST type " & objDebitNote.PartyGSTTypeId & ", state " & objDebitNote.SelectedPartyStateID & ", country " & objDebitNote.BillingCountryId)
        Dim dtOnRate As DataTable = objDebitNote.GST_GetListItemOnRate(True)
        ' Each returned row must have an itemid column; the ids are joined with commas.
        Console.WriteLine("Items taxed by rate slab: " & String.Join(",", dtOnRate.AsEnumerable.Select(Function(r) r("itemid"))))
        ' Here the date is passed as text, unlike the Date literals used elsewhere.
        Dim dtRates As DataTable = objDebitNote.GST_FillItemWithRate(True, 2, "10-Apr-2024", 1200, 10)
        ' Each row of the rates returned is printed with its IGST, CGST and SGST rates.
        For Each objRow As DataRow In objDebitNote.GST_GetGSTRate(dtRates, 27, 2, 1, 27, 27, 27, 1, 1, False, False, False)
            Console.WriteLine("Cotton Shirt at 1200 less 10%: IGST " & objRow("igstrate") & ", CGST " & objRow("cgstrate") & ", SGST " & objRow("sgstrate"))
        Next
        ' By the labels, the Boolean sets the direction: False converts Nos to Box, True converts
        ' Box to Nos.
        Console.WriteLine("25 Nos of Steel Tube in Box: " & objDebitNote.UOMConversion(1, 25, False) & "; 2 Box in Nos: " & objDebitNote.UOMConversion(1, 2, True))
    End Sub

    ''' <summary>
    ''' A note with the header of the sample data, and its import with the results printed.
    ''' </summary>
    Private Class NewNote
        ''' <summary>
        ''' Public so that Main can add other taxes and details to the note directly.
        ''' </summary>
        Public Note As New clsDebitNote
        ''' <summary>
        ''' Keeps what AddInvoiceItem returns, so Import can print each item's amounts after
        ''' ImportSale.
        ''' </summary>
        Dim _Items As New List(Of InvoiceItem)

        ''' <summary>
        ''' Date, branch, store and voucher type are the same for every note; only number, party and
        ''' tax template differ.
        ''' </summary>
        Public Sub New(ByVal objConnection As DBConnection, ByVal sNo As String, ByVal sParty As String, ByVal sTemplate As String)
            With Note
                .Connection = objConnection
                .InvoiceNo = sNo
                .InvoiceDate = #4/10/2024#
                .PartyName = sParty
                .BranchName = "Pune Branch"
                .StoreName = "Main Store"
                .TaxTemplateName = sTemplate
                .SalesVoucherType = "Debit Note"
            End With
        End Sub

        Public Sub Add(ByVal objItem As InvoiceItem)
            _Items.Add(Note.AddInvoiceItem(objItem))
        End Sub

        Public Sub Import()
            Console.WriteLine("== " & Note.InvoiceNo & " (" & Note.PartyName & ", " & Note.TaxTemplateName & "), gross " & Note.GrossTotal)
            ' A result of Nothing is treated as a stopped import.
            Dim dtTaxes As DataTable = Note.ImportSale()
            If dtTaxes Is Nothing Then
                Console.WriteLine("   stopped: " & Note.ExceptionMessage)
                Return
            End If
            ' An empty filter keeps every row, and the rows are ordered by taxorder ascending.
            For Each objRow As DataRow In dtTaxes.Select("", "taxorder")
                Console.WriteLine("   tax " & objRow("taxname") & ": " & objRow("newformulavalue"))
            Next
            ' NetTotal is read only after ImportSale has run.
            Console.WriteLine("   net total " & Note.NetTotal)
            For Each objItem As InvoiceItem In _Items
                Console.WriteLine("   item " & objItem.ItemName & ": amount " & objItem.ItemAmount & ", tax " & objItem.TaxPercentage & "%, VAT " & objItem.VATAmount & ", CST " & objItem.CSTAmount)
            Next
        End Sub
    End Class
End Module
