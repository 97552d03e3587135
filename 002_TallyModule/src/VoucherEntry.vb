''' <summary>
''' The voucher that VoucherBase implies: the base tags from VchBaseXML, then the debit and credit
''' ledger entries, the UDFs and the CST form. Action picks create, alter or cancel.
''' </summary>
Public Class Voucher
    Inherits VoucherBase

    Public ReadOnly Property DebitEntry() As List(Of Debit)
        Get
            ' The list itself is returned, so entries added to it are the ones CreateXML writes.
            Return _DebitEntry
        End Get
    End Property

    Public ReadOnly Property CreditEntry() As List(Of Credit)
        Get
            Return _CreditEntry
        End Get
    End Property

    Public Sub Create()
        ' With IsMaster False the error detail names the object as Voucher followed by _VoucherId,
        ' or just Voucher when the id is 0 or less; the outcome is read afterwards from
        ' _TM.GetResult and GetErrorDetail.
        _TM.SendToTally(CreateXML(_TM.CompanyName), _TM._Dest_Address, False, _VoucherId)
    End Sub

    Public Function CreateXML(ByVal BookName As String) As String
        ' StartXML escapes the book name into SVCURRENTCOMPANY; Create passes the company of _TM.
        Dim sXML As String = _TM.StartXML(BookName, ReportType.Vouchers)
        sXML = sXML & VchBaseXML(_IsInvoice)
        For Each objDebit As Debit In _DebitEntry
            ' Debits go out as deemed positive with the sign flipped and credits as given, so a
            ' debit of 500 against a credit of 500 writes -500 and 500.
            sXML = sXML & LedgerXML(objDebit.LedgerName, YesNo.Yes, -objDebit.Amount)
        Next
        For Each objCredit As Credit In _CreditEntry
            sXML = sXML & LedgerXML(objCredit.LedgerName, YesNo.No, objCredit.Amount)
        Next
        ' The UDF text is appended as held, with no escaping here.
        sXML = sXML & _UDF
        If _CForm IsNot Nothing Then sXML = sXML & _CForm.CreateXML
        ' Only the closing tag is written in this class, so the opening VOUCHER tag has to come
        ' from VchBaseXML.
        sXML = sXML & "</VOUCHER>" & vbCrLf
        Return sXML & _TM.EndXML
    End Function

    Private Function LedgerXML(ByVal LedgerName As String, ByVal IsDeemedPositive As YesNo, ByVal Amount As Decimal) As String
        Dim sXML As String = "<ALLLEDGERENTRIES.LIST>" & vbCrLf
        ' The ledger name is escaped, so R&D becomes R&amp;D; the amount is written as the
        ' Decimal's text.
        sXML = sXML & "<LEDGERNAME>" & _TM.ConvXML(LedgerName) & "</LEDGERNAME>" & vbCrLf
        sXML = sXML & "<ISDEEMEDPOSITIVE>" & IsDeemedPositive.ToString & "</ISDEEMEDPOSITIVE>" & vbCrLf
        sXML = sXML & "<AMOUNT>" & Amount & "</AMOUNT>" & vbCrLf
        Return sXML & "</ALLLEDGERENTRIES.LIST>" & vbCrLf
    End Function
End Class

''' <summary>
''' Debit and Credit hold the same data; the side is set only by the list an entry is in.
''' </summary>
Public Class Debit
    Dim _LedgerName As String
    Dim _Amount As Decimal

    Public Sub New(ByVal LedgerName As String, ByVal Amount As Decimal)
        _LedgerName = LedgerName
        _Amount = Amount
    End Sub

    Public Property LedgerName() As String
        Get
            Return _LedgerName
        End Get
        Set(ByVal value As String)
            _LedgerName = value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property
End Class

Public Class Credit
    Dim _LedgerName As String
    Dim _Amount As Decimal

    Public Sub New(ByVal LedgerName As String, ByVal Amount As Decimal)
        _LedgerName = LedgerName
        _Amount = Amount
    End Sub

    Public Property LedgerName() As String
        Get
            Return _LedgerName
        End Get
        Set(ByVal value As String)
            _LedgerName = value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property
End Class

''' <summary>
''' One delivery note of an invoice. The shipping date is written as given.
''' </summary>
Public Class DelNoteDetails
    ''' <summary>
    ''' Neither value is converted or checked, so the text is kept exactly as assigned.
    ''' </summary>
    Dim _ShippingDate As String = ""
    Dim _ShipDeliveryNote As String = ""

    Public Property ShippingDate() As String
        Get
            Return _ShippingDate
        End Get
        Set(ByVal value As String)
            _ShippingDate = value
        End Set
    End Property

    Public Property ShipDeliveryNote() As String
        Get
            Return _ShipDeliveryNote
        End Get
        Set(ByVal value As String)
            _ShipDeliveryNote = value
        End Set
    End Property
End Class
