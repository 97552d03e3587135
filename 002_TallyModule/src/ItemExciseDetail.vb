''' <summary>
''' One excise duty of a stock item, added by StockItem.AttachExciseDetail and written in each
''' godown block of the item.
''' </summary>
Public Class ItemExciseDetail
    ''' <summary>
    ''' Left unset, this is Date's default value, and Create still writes it, as 00010101.
    ''' </summary>
    Dim _ApplicableFrom As Date
    Dim _MethodOfCalc As Tax_Calc_Method
    Dim _TypeOfDuty As Excise_Classification
    ''' <summary>
    ''' A rate left at 0 is still written, as &lt;RATE&gt;0&lt;/RATE&gt;.
    ''' </summary>
    Dim _Rate As Decimal = 0

    Public Property ApplicableFrom() As Date
        Get
            Return _ApplicableFrom
        End Get
        Set(ByVal value As Date)
            _ApplicableFrom = value
        End Set
    End Property

    Public Property MethodOfCalc() As Tax_Calc_Method
        Get
            Return _MethodOfCalc
        End Get
        Set(ByVal value As Tax_Calc_Method)
            _MethodOfCalc = value
        End Set
    End Property

    Public Property TypeOfDuty() As Excise_Classification
        Get
            Return _TypeOfDuty
        End Get
        Set(ByVal value As Excise_Classification)
            _TypeOfDuty = value
        End Set
    End Property

    Public Property Rate() As Decimal
        Get
            Return _Rate
        End Get
        Set(ByVal value As Decimal)
            _Rate = value
        End Set
    End Property

    Public Function Create() As String
        ' Nothing here goes through ConvXML: the tags hold only enum names with spaces, a
        ' formatted date and a decimal.
        Dim sXML As String = "<EXCISEDUTYDETAILS.LIST>" & vbCrLf
        sXML = sXML & "<APPLICABLEFROM>" & Format(_ApplicableFrom, "yyyyMMdd") & "</APPLICABLEFROM>" & vbCrLf
        ' Underscores become spaces, so Basic_Excise_Duty is written as Basic Excise Duty and
        ' On_Assessable_Value as On Assessable Value.
        sXML = sXML & "<DUTYHEAD>" & _TypeOfDuty.ToString.Replace("_", " ") & "</DUTYHEAD>" & vbCrLf
        sXML = sXML & "<VALUATIONTYPE>" & _MethodOfCalc.ToString.Replace("_", " ") & "</VALUATIONTYPE>" & vbCrLf
        ' A Decimal keeps its scale, so a rate of 12.50 is written as 12.50, not 12.5.
        sXML = sXML & "<RATE>" & _Rate & "</RATE>" & vbCrLf
        Return sXML & "</EXCISEDUTYDETAILS.LIST>" & vbCrLf
    End Function
End Class
