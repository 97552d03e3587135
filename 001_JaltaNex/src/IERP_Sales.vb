Namespace Global.InterfacePortal
    ''' <summary>
    ''' The portal's interface to a sales document: the import resolves the masters of the
    ''' document and works out its taxes.
    ''' </summary>
    Public Interface IERP_Sales
        ''' <summary>
        ''' Returns the tax rows, or Nothing when the import stopped with a message.
        ''' </summary>
        Function ImportSale() As DataTable
    End Interface
End Namespace
