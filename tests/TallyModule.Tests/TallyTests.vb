Imports TallyModule
Imports Xunit

''' <summary>
''' Starts two stand-in servers (each with a store of its own) for the tests of this assembly.
''' </summary>
Public Class Servers
    ''' <summary>
    ''' These are fixed ports, so the tests need 9310 and 9311 to be free on the local machine.
    ''' </summary>
    Public Shared ReadOnly Dest As String = "127.0.0.1:9310"
    Public Shared ReadOnly Dest2 As String = "127.0.0.1:9311"

    ''' <summary>
    ''' A shared constructor runs once, before the first use of any shared member, so reading Dest
    ''' or calling NewTally starts both listeners first. The listeners that Start returns are not
    ''' kept; they serve on background threads until the test process ends.
    ''' </summary>
    Shared Sub New()
        TallyServer.TallyServer.Start(9310)
        TallyServer.TallyServer.Start(9311)
    End Sub

    ''' <summary>
    ''' A Tally for a company of its own, so that each test starts with an empty store.
    ''' </summary>
    Public Shared Function NewTally(Optional ByVal Version As Decimal = 0) As Tally
        Return New Tally("Company " & Guid.NewGuid.ToString("N"), Dest) With {._TallyVersion = Version}
    End Function
End Class

Public Class UnitTests
    <Fact>
    Public Sub UnitIsCreatedAndARepeatIsALineError()
        Dim objUnit As New Unit(Servers.NewTally)
        ' The expected XML keeps two spaces after UNIT. Contains checks the exact text, so any
        ' change in that layout breaks this assertion.
        objUnit.Create("Numbers", "Nos", 2)
        Assert.Equal(TallyResult.Create, objUnit.GetResult)
        Assert.Contains("<UNIT  ACTION=""Create"" NAME=""Nos""", objUnit.GetLastXML)
        Assert.Contains("<CREATED>1</CREATED>", objUnit.GetLastResponse)
        ' Create with no arguments resends the unit as it stands. This company already holds Nos,
        ' so the server's line error text reaches GetErrorDetail.
        objUnit.Create()
        Assert.Equal(TallyResult.LineError, objUnit.GetResult)
        Assert.Contains("UNIT 'Nos' already exists.", objUnit.GetErrorDetail)
    End Sub

    <Fact>
    Public Sub EmptyShortNameKeepsTheUnitFromBeingSent()
        Dim objUnit As New Unit(Servers.NewTally)
        objUnit.Create("Numbers", "")
        Assert.Equal(TallyResult.Error, objUnit.GetResult)
        Assert.Contains("Short name of unit is empty.", objUnit.GetErrorDetail)
        ' An empty GetLastXML shows that nothing was sent. Once ShortName is set, the same object
        ' sends normally.
        Assert.Equal("", objUnit.GetLastXML)
        objUnit.ShortName = "Nos"
        objUnit.Create()
        Assert.Equal(TallyResult.Create, objUnit.GetResult)
    End Sub

    <Fact>
    Public Sub UnreachableDestinationIsAnException()
        ' This assumes nothing listens on local port 9, so the send fails and is reported as
        ' TallyResult.Exception, with the destination at the start of the detail.
        Dim objUnit As New Unit("Demo", "127.0.0.1:9", "1")
        objUnit.Create("Numbers", "Nos")
        Assert.Equal(TallyResult.Exception, objUnit.GetResult)
        Assert.StartsWith("Destination 127.0.0.1:9", objUnit.GetErrorDetail)
    End Sub
End Class

Public Class TariffTests
    <Fact>
    Public Sub TariffIsCreatedWithTheCallersCommodityCode()
        Dim objTally As Tally = Servers.NewTally
        Dim objTariff As New TariffClassification(objTally, "Tubes & Pipes", TariffUsedFor.GST) With {.HSN = "7306", .CommodityCode = "2001"}
        objTariff.Create()
        ' The result of a tariff classification is read from its Tally, not from the
        ' classification itself.
        Assert.Equal(TallyResult.Create, objTally.GetResult)
        Assert.Contains("NAME=""Tubes &amp; Pipes""", objTally.GetLastXML)
        Assert.Contains("<VATCOMMODITYCODE>2001</VATCOMMODITYCODE>", objTally.GetLastXML)
        ' CreateXML only builds the text. Without a CommodityCode, no VATCOMMODITYCODE element is
        ' written at all.
        Assert.DoesNotContain("VATCOMMODITYCODE", New TariffClassification(objTally, "Rods", TariffUsedFor.GST).CreateXML("X"))
    End Sub
End Class

Public Class StockItemTests
    Private Shared Function NewItem(ByVal objTally As Tally) As StockItem
        ' The angle brackets check escaping in the NAME attribute, while the Name property itself
        ' keeps them unescaped.
        Dim objItem As New StockItem(objTally) With {.Name = "Steel <Tube>", .Parent = "Primary", .MeasurementUnit = "Nos"}
        objItem.Godown = New List(Of String) From {"Main"}
        objItem.AttachExciseDetail(Excise_Classification.Countervailing_Duty_0CVD00, #4/1/2017#, 4)
        objItem.ItemCostingMethod = CostingMethod.FIFO
        objItem.ItemValuationMethod = ValuationMethod.Std_Price
        objItem.GSTRates.ApplicableFrom = #7/1/2017#
        objItem.GSTRates.HSNCode = "7306"
        objItem.GSTRates.Rate.Add(New GSTRateList With {.IGST = 18, .CGST = 9, .SGST = 9})
        Return objItem
    End Function

    <Fact>
    Public Sub ItemGoesToTheCallersCompanyAndDestination()
        Dim objTally As Tally = Servers.NewTally
        Dim objItem As StockItem = NewItem(objTally)
        objItem.Create()
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        Dim sXML As String = objItem.GetLastXML
        Assert.Contains("<SVCURRENTCOMPANY>" & objTally.CompanyName & "</SVCURRENTCOMPANY>", sXML)
        Assert.Contains("NAME=""Steel &lt;Tube&gt;""", sXML)
        Assert.Contains("<COSTINGMETHOD>FIFO</COSTINGMETHOD>", sXML)
        ' ValuationMethod.Std_Price is written as "Std. Price", and the CVD duty head is followed
        ' on the next line by its valuation type.
        Assert.Contains("<VALUATIONMETHOD>Std. Price</VALUATIONMETHOD>", sXML)
        Assert.Contains("<DUTYHEAD>Countervailing Duty 0CVD00</DUTYHEAD>" & vbCrLf & "<VALUATIONTYPE>On Assessable Value</VALUATIONTYPE>", sXML)
        Assert.Equal("Steel <Tube>", objItem.Name)
    End Sub

    <Fact>
    Public Sub ItemIsSentToEachAddressAndEachCompany()
        Dim objTally As Tally = Servers.NewTally
        Dim objItem As StockItem = NewItem(objTally)
        ' Even with the empty address in the list, the result is Create. Dest2 then holds the
        ' item, so sending to it again is a LineError, while a new company on the same destination
        ' is a fresh Create.
        objItem.SendToMultiAddress({Servers.Dest, "", Servers.Dest2})
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        objItem.SendToMultiAddress({Servers.Dest2})
        Assert.Equal(TallyResult.LineError, objItem.GetResult)
        objItem.SendToMultiCompany({"Branch " & objTally.CompanyName})
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        Assert.Contains("<SVCURRENTCOMPANY>Branch " & objTally.CompanyName & "</SVCURRENTCOMPANY>", objItem.GetLastXML)
    End Sub

    <Fact>
    Public Sub ItemNamesKeepTheErrorListAndEitherConstructorSends()
        Dim objItem As New StockItem("Demo " & Guid.NewGuid.ToString, Servers.Dest, 0)
        objItem.Create()
        ' All validation errors are reported together, after a heading line and separated by CrLf.
        Assert.Equal("StockItem properties contains error" & vbCrLf & "Item name is empty." & vbCrLf & "Parent name is empty.", objItem.GetErrorDetail)
        objItem.Name = "Bolt"
        objItem.Parent = "Primary"
        ' Clearing Name after a valid value brings the name error back at the next Create.
        objItem.Name = ""
        objItem.Create()
        Assert.Equal(TallyResult.Error, objItem.GetResult)
        Assert.EndsWith("Item name is empty.", objItem.GetErrorDetail)
        objItem.Name = "Bolt"
        objItem.Create()
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        ' With ObjTally cleared, Create reports an error instead of sending. A StockItem built
        ' with no arguments works once ObjTally is set.
        objItem.ObjTally = Nothing
        objItem.Create()
        Assert.EndsWith("Tally object is not initialize", objItem.GetErrorDetail)
        objItem = New StockItem With {.ObjTally = Servers.NewTally, .Name = "Nut", .Parent = "Primary", .ItemCostingMethod = CostingMethod.FIFO}
        objItem.Create()
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        Assert.Contains("<COSTINGMETHOD>FIFO</COSTINGMETHOD>", objItem.GetLastXML)
    End Sub

    <Fact>
    Public Sub GSTLayoutFollowsTheVersion()
        Dim objItem As StockItem = NewItem(Servers.NewTally(3))
        Dim sXML As String = objItem.CreateXML("X")
        ' Two calls give the same text, so building the XML does not change what the item writes
        ' next time.
        Assert.Equal(sXML, objItem.CreateXML("X"))
        Assert.Contains("<GSTRATEDUTYHEAD>CGST</GSTRATEDUTYHEAD>", sXML)
        Assert.Contains("<HSNDETAILS.LIST>", sXML)
        Assert.DoesNotContain("Central Tax", sXML)
        ' Version 2 writes "Central Tax" and puts HSNCODE directly in the item, with no HSNDETAILS
        ' block.
        sXML = NewItem(Servers.NewTally(2)).CreateXML("X")
        Assert.Contains("<GSTRATEDUTYHEAD>Central Tax</GSTRATEDUTYHEAD>", sXML)
        Assert.Contains("<HSNCODE>7306</HSNCODE>" & vbCrLf & "<HSNMASTERNAME>", sXML)
        Assert.DoesNotContain("HSNDETAILS", sXML)
    End Sub

    <Fact>
    Public Sub SlabsAreWrittenFromSlabRatesWithTheirItemRate()
        Dim objTally As Tally = Servers.NewTally(3)
        Dim objItem As New StockItem(objTally) With {.Name = "Shirt", .Parent = "Garments"}
        objItem.GSTRates.RateBasedOn = GSTCalculateOn.ON_ITEM_RATE
        objItem.GSTRates.SlabRates.Add(New GSTRateList With {.ItemRate = 5, .IGST = 5, .CGST = 2.5D, .SGST = 2.5D})
        objItem.GSTRates.SlabRates.Add(New GSTRateList With {.ItemRate = 1000, .IGST = 12, .CGST = 6, .SGST = 6})
        objItem.Create()
        Assert.Equal(TallyResult.Create, objItem.GetResult)
        Dim sXML As String = objItem.GetLastXML
        ' Splitting on the tag and subtracting one counts its occurrences: one block is expected
        ' for each slab.
        Assert.Equal(2, sXML.Split("<GSTSLABRATES.LIST>").Length - 1)
        ' The 1000 slab is expected with its own ITEMRATE just before its rate details, and the
        ' absence of "<<" checks that no tag opening is written twice in a row.
        Assert.Contains("<TAXABILITY>Taxable</TAXABILITY>" & vbCrLf & "<ITEMRATE>1000</ITEMRATE>" & vbCrLf & "<RATEDETAILS.LIST>" & vbCrLf & "<GSTRATEDUTYHEAD>CGST</GSTRATEDUTYHEAD>", sXML)
        Assert.DoesNotContain("<<", sXML)
    End Sub
End Class

Public Class VoucherTests
    <Fact>
    Public Sub VoucherIsCreatedAlteredAndCancelled()
        Dim objVoucher As New Voucher With {.ObjTally = Servers.NewTally, .VchType = VoucherType.Debit_Note, .VoucherNumber = "DN-1", .VoucherDate = #4/10/2024#}
        objVoucher.DebitEntry.Add(New Debit("Sharma & Sons", 118))
        objVoucher.CreditEntry.Add(New Credit("Sales", 118))
        objVoucher.AddUDF("Vehicle No", "String", New List(Of String) From {"MH12", "MH14"})
        objVoucher.CForm = New CSTForm(CSTFormType.C_Form, 7, CSTFormType.None, Nothing)
        objVoucher.Create()
        Assert.Equal(TallyResult.Create, objVoucher.GetResult)
        Dim sXML As String = objVoucher.GetLastXML
        ' Exact spacing and order are asserted: three spaces before VCHTYPE, and the debit written
        ' with ISDEEMEDPOSITIVE Yes and a negative amount.
        Assert.Contains("<VOUCHER   VCHTYPE=""Debit Note"" ACTION=""Create"">", sXML)
        Assert.Contains("<LEDGERNAME>Sharma &amp; Sons</LEDGERNAME>" & vbCrLf & "<ISDEEMEDPOSITIVE>Yes</ISDEEMEDPOSITIVE>" & vbCrLf & "<AMOUNT>-118</AMOUNT>", sXML)
        ' The UDF tag drops the space in its name, while DESC keeps it. The list's second value,
        ' MH14, must appear in such an element.
        Assert.Contains("<UDF:VEHICLENO DESC=""`Vehicle No`"">MH14</UDF:VEHICLENO>", sXML)
        Assert.Contains("<CSTFORMISSUETYPE>C Form</CSTFORMISSUETYPE>" & vbCrLf & "<CSTFORMISSUENUMBER>7</CSTFORMISSUENUMBER>" & vbCrLf & "</VOUCHER>", sXML)
        ' CreateXML with the company name rebuilds exactly the text that Create sent.
        Assert.Equal(sXML, objVoucher.CreateXML(objVoucher.ObjTally.CompanyName))
        ' The id from LASTVCHID lets Alter and Cancel find the voucher by id rather than by its
        ' number.
        objVoucher.Id = Val(Xml.Linq.XElement.Parse(objVoucher.GetLastResponse).Element("LASTVCHID").Value)
        objVoucher.Action = TallyAction.Alter
        objVoucher.Create()
        Assert.Equal(TallyResult.Alter, objVoucher.GetResult)
        objVoucher.Action = TallyAction.Cancel
        objVoucher.Create()
        ' A cancel reports TallyResult.Alter; only the CANCELLED count in the response tells it
        ' apart from an alter.
        Assert.Equal(TallyResult.Alter, objVoucher.GetResult)
        Assert.Contains("<CANCELLED>1</CANCELLED>", objVoucher.GetLastResponse)
        Assert.Contains("<ISCANCELLED>Yes</ISCANCELLED>", objVoucher.GetLastXML)
        ' An id the store does not hold yields a detail prefixed with "Voucher" and the id.
        objVoucher.Id = 999999
        objVoucher.Create()
        Assert.Equal("Voucher 999999: VOUCHER 'id 999999' does not exist.", objVoucher.GetErrorDetail.Trim)
    End Sub

    <Fact>
    Public Sub AddressCanBeSetAgainAfterNothing()
        Dim objVoucher As New Voucher With {.VchType = VoucherType.Sales, .BillingState = State.Jammu__Kashmir}
        ' Setting Address to Nothing must not stop a later list from being written.
        objVoucher.Address = Nothing
        objVoucher.Address = New List(Of String) From {"12 Mall Road"}
        Dim sXML As String = objVoucher.CreateXML("X")
        Assert.Contains("<ADDRESS>12 Mall Road</ADDRESS>", sXML)
        ' The double underscore in the state enum comes out as an escaped ampersand.
        Assert.Contains("<STATENAME>Jammu&amp;Kashmir</STATENAME>", sXML)
    End Sub

    <Fact>
    Public Sub DatesReadBackAsSet()
        Dim objVoucher As New Voucher With {.VchType = VoucherType.Sales, .ReferenceDate = #4/12/2024#}
        ' An unset EffectiveDate equals the default Date, and setting it leaves ReferenceDate
        ' alone. Both dates are written as yyyyMMdd.
        Assert.Equal(Nothing, objVoucher.EffectiveDate)
        objVoucher.EffectiveDate = #4/11/2024#
        Assert.Equal(#4/12/2024#, objVoucher.ReferenceDate)
        Assert.Equal(#4/11/2024#, objVoucher.EffectiveDate)
        Assert.Contains("<REFERENCEDATE>20240412</REFERENCEDATE><EFFECTIVEDATE>20240411</EFFECTIVEDATE>", objVoucher.CreateXML("X"))
    End Sub
End Class

Public Class TextTests
    <Fact>
    Public Sub EscapingRoundTripsAndKeepsNothing()
        Dim objTally As New Tally
        ' ConvXML escapes all five XML special characters, and ReverseConvXML undoes exactly one
        ' level, so a literal &amp; in the input comes back as it was. Nothing passes through both
        ' methods.
        Assert.Equal("a &amp; &lt;b&gt; &quot;c&quot; &apos;d&apos;", objTally.ConvXML("a & <b> ""c"" 'd'"))
        Assert.Equal("a & <b> &amp;", objTally.ReverseConvXML(objTally.ConvXML("a & <b> &amp;")))
        Assert.Null(objTally.ConvXML(Nothing))
        Assert.Null(objTally.ReverseConvXML(Nothing))
        ' Whitespace and the default Date both count as empty.
        Assert.False(objTally.IsNotEmpty(" "))
        Assert.False(objTally.IsNotEmpty(CDate(Nothing)))
    End Sub
End Class
