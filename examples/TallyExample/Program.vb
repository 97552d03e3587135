Imports TallyModule
''' <summary>
''' Plays the caller of the TallyModule: sends a unit, a tariff classification, stock items and a
''' voucher to the accounting server named by TALLY_DESTINATION (and TALLY_DESTINATION2 for the
''' multi-address send), and prints each result and response.
''' </summary>
Module Program
    Sub Main()
        Dim sDest As String = If(Environment.GetEnvironmentVariable("TALLY_DESTINATION"), "127.0.0.1:9000")
        Dim sDest2 As String = If(Environment.GetEnvironmentVariable("TALLY_DESTINATION2"), "127.0.0.1:9001")
        Dim objTally As New Tally("Demo Company", sDest)

        ' Per the unit tests, an empty short name stops Create with TallyResult.Error before any
        ' XML is built or sent, so this call shows a validation error rather than a server reply.
        Dim objBadUnit As New Unit(New Tally("Demo Company", sDest))
        objBadUnit.Create("Numbers", "")
        Show("Unit with an empty short name", objBadUnit.GetResult, objBadUnit.GetErrorDetail, objBadUnit.GetLastResponse)

        Dim objUnit As New Unit(objTally)
        objUnit.Create("Numbers", "Nos", 0)
        Show("Unit Nos", objUnit.GetResult, objUnit.GetErrorDetail, objUnit.GetLastResponse)

        Dim objTariff As New TariffClassification(objTally, "Steel Tubes", TariffUsedFor.GST)
        objTariff.HSN = "7306"
        objTariff.Notes = "Tubes & pipes"
        objTariff.CommodityCode = "2001"
        objTariff.Create()
        ' A tariff classification leaves its outcome on the Tally it was given, so the result,
        ' detail and response are read from objTally and not from objTariff.
        Show("Tariff classification", objTally.GetResult, objTally.GetErrorDetail, objTally.GetLastResponse)

        ' Version 3 selects the GST layout with duty heads named CGST and an HSNDETAILS.LIST
        ' block, where version 2 writes "Central Tax". It is set here, before the stock item is
        ' built from objTally.
        objTally._TallyVersion = 3
        Dim objItem As New StockItem(objTally)
        objItem.Name = "Steel Tube 20mm"
        objItem.Parent = "Primary"
        objItem.MeasurementUnit = "Nos"
        objItem.AlternateUnit = "Box"
        objItem.Denominator = 1
        objItem.Conversion = 10
        objItem.ItemAlias = New List(Of String) From {"ST20"}
        objItem.PartNo = New List(Of String) From {"P-20"}
        objItem.ItemCostingMethod = CostingMethod.FIFO
        objItem.ItemValuationMethod = ValuationMethod.Avg_Price
        objItem.Godown = New List(Of String) From {"Main Location"}
        objItem.AttachExciseDetail(Excise_Classification.Basic_Excise_Duty, #4/1/2017#, 12.5D)
        objItem.GSTRates.ApplicableFrom = #7/1/2017#
        objItem.GSTRates.HSNCode = "7306"
        objItem.GSTRates.Rate.Add(New GSTRateList With {.IGST = 18, .CGST = 9, .SGST = 9})
        objItem.Create()
        Show("Stock item (GST on value)", objItem.GetResult, objItem.GetErrorDetail, objItem.GetLastResponse)

        Dim objSlabItem As New StockItem("Demo Company", sDest, 3)
        objSlabItem.ObjTally._TallyVersion = 3
        objSlabItem.Name = "Shirt"
        objSlabItem.Parent = "Garments"
        objSlabItem.GSTRates.ApplicableFrom = #7/1/2017#
        objSlabItem.GSTRates.RateBasedOn = GSTCalculateOn.ON_ITEM_RATE
        ' With ON_ITEM_RATE the rates go in SlabRates instead of Rate. Each slab is written as its
        ' own GSTSLABRATES.LIST carrying its ItemRate, here 0 and 1000.
        objSlabItem.GSTRates.SlabRates.Add(New GSTRateList With {.ItemRate = 0, .IGST = 5, .CGST = 2.5D, .SGST = 2.5D})
        objSlabItem.GSTRates.SlabRates.Add(New GSTRateList With {.ItemRate = 1000, .IGST = 12, .CGST = 6, .SGST = 6})
        ' GetResult afterwards is one value for the whole batch of sends. Per the tests, resending
        ' to an address that already holds the item ends in LineError.
        objSlabItem.SendToMultiAddress({sDest, sDest2})
        Show("Stock item with slabs, to " & sDest & " and " & sDest2, objSlabItem.GetResult, objSlabItem.GetErrorDetail, objSlabItem.GetLastResponse)
        objSlabItem.SendToMultiCompany({"Branch Company"})
        Show("Same item to Branch Company", objSlabItem.GetResult, objSlabItem.GetErrorDetail, objSlabItem.GetLastResponse)

        Dim objVoucher As New Voucher
        objVoucher.ObjTally = objTally
        objVoucher.VchType = VoucherType.Sales
        objVoucher.VoucherNumber = "S-1"
        objVoucher.VoucherDate = #4/10/2024#
        objVoucher.PartyLedgerName = "Sharma & Sons"
        objVoucher.BillingState = State.Jammu__Kashmir
        objVoucher.Address = New List(Of String) From {"12 Mall Road"}
        objVoucher.InvoiceDelNotes.Add(New DelNoteDetails With {.ShipDeliveryNote = "DN-7", .ShippingDate = "20240409"})
        objVoucher.DebitEntry.Add(New Debit("Sharma & Sons", 1180))
        objVoucher.CreditEntry.Add(New Credit("Sales", 1000))
        objVoucher.CreditEntry.Add(New Credit("Output GST", 180))
        objVoucher.AddUDF("Vehicle No", "String", "JK01-1234")
        objVoucher.CForm = New CSTForm(CSTFormType.C_Form, 101, CSTFormType.None, Nothing)
        objVoucher.Create()
        Show("Voucher create", objVoucher.GetResult, objVoucher.GetErrorDetail, objVoucher.GetLastResponse)
        ' LASTVCHID in the create response is the id given to the new voucher, and setting Id lets
        ' the later Alter and Cancel name the voucher by that id. XElement.Parse needs the
        ' response to be XML, so this line assumes the create reached the server.
        objVoucher.Id = Val(System.Xml.Linq.XElement.Parse(objVoucher.GetLastResponse).Element("LASTVCHID").Value)
        objVoucher.Action = TallyAction.Alter
        objVoucher.Narration = "Rate corrected"
        objVoucher.Create()
        Show("Voucher alter", objVoucher.GetResult, objVoucher.GetErrorDetail, objVoucher.GetLastResponse)
        ' Per the tests, a cancel reports TallyResult.Alter, with CANCELLED 1 in the response.
        objVoucher.Action = TallyAction.Cancel
        objVoucher.Create()
        Show("Voucher cancel", objVoucher.GetResult, objVoucher.GetErrorDetail, objVoucher.GetLastResponse)
        Console.WriteLine("Last message sent:")
        Console.WriteLine(objVoucher.GetLastXML)
    End Sub

    Private Sub Show(ByVal sTitle As String, ByVal Result As TallyResult, ByVal sDetail As String, ByVal sResponse As String)
        Console.WriteLine("== " & sTitle & ": " & Result.ToString)
        ' GetErrorDetail can hold several CrLf-separated lines. It is trimmed and then flattened
        ' onto one console line with " | " between the parts.
        If sDetail <> "" Then Console.WriteLine("   detail: " & sDetail.Trim.Replace(vbCrLf, " | "))
        If sResponse <> "" Then Console.WriteLine("   response: " & sResponse)
    End Sub
End Module
