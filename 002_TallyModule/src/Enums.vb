''' <summary>
''' The enumerations of the messages. Where a member's name is written into the message, an
''' underscore stands for a space.
''' </summary>
Public Enum YesNo
    No = 0
    Yes = 1
    None = 2
End Enum

Public Enum TallyAction
    Create
    Alter
    Delete
    Cancel
End Enum

''' <summary>
''' StockItem.InitializeErrors names slots 1 to 9 in this order.
''' </summary>
Public Enum CostingMethod
    Not_Applicable = 0
    At_Zero_Cost = 1
    Avg_Cost = 2
    FIFO = 3
    FIFO_Perpetual = 4
    Last_Purchase_Cost = 5
    LIFO_Annual = 6
    LIFO_Perpetual = 7
    Monthly_Avg_Cost = 8
    Std_Cost = 9
End Enum

''' <summary>
''' StockItem.InitializeErrors names slots 1 to 4 in this order.
''' </summary>
Public Enum ValuationMethod
    Not_Applicable = 0
    At_Zero_Price = 1
    Avg_Price = 2
    Last_Sale_Price = 3
    Std_Price = 4
End Enum

Public Enum ReportType
    All_Masters
    Vouchers
End Enum

''' <summary>
''' Worked out by Tally.GetResult from the counts of the last response.
''' </summary>
Public Enum TallyResult
    [Error]
    LineError
    Exception
    Create
    Alter
    Ignored
    Combined
    CombinedF
End Enum

Public Enum GSTTYPEOFSUPPLY
    GOODS
    SERVICES
End Enum

Public Enum GSTCalculateOn
    ON_VALUE
    ON_ITEM_RATE
End Enum

Public Enum ITEM_TAXABILITY
    Taxable
    Exempt
    Nil_Rated
    Unknown
End Enum

Public Enum TariffUsedFor
    Excise
    VAT
    GST
End Enum

''' <summary>
''' No type is at 0, because VoucherBase compares the type with Nothing to find an unset one.
''' </summary>
Public Enum VoucherType
    Not_Applicable = 0
    Sales
    Purchase
    Receipt
    Payment
    Journal
    Contra
    Credit_Note
    Debit_Note
    Sales_Order
    Purchase_Order
    Delivery_Note
    Receipt_Note
    Stock_Journal
    Other
End Enum

Public Enum VchView
    Accounting_Voucher_View
    Invoice_Voucher_View
End Enum

''' <summary>
''' VchBaseXML writes "__" as "&amp;" and "_" as a space.
''' </summary>
Public Enum State
    Not_Applicable = 0
    Andaman__Nicobar_Islands
    Andhra_Pradesh
    Arunachal_Pradesh
    Assam
    Bihar
    Chandigarh
    Chhattisgarh
    Dadra__Nagar_Haveli_and_Daman__Diu
    Delhi
    Goa
    Gujarat
    Haryana
    Himachal_Pradesh
    Jammu__Kashmir
    Jharkhand
    Karnataka
    Kerala
    Ladakh
    Lakshadweep
    Madhya_Pradesh
    Maharashtra
    Manipur
    Meghalaya
    Mizoram
    Nagaland
    Odisha
    Puducherry
    Punjab
    Rajasthan
    Sikkim
    Tamil_Nadu
    Telangana
    Tripura
    Uttar_Pradesh
    Uttarakhand
    West_Bengal
End Enum

Public Enum CSTFormType
    None = 0
    C_Form
    E1_Form
    E2_Form
    F_Form
    H_Form
    I_Form
End Enum

Public Enum Excise_Classification
    Basic_Excise_Duty
    Countervailing_Duty_0CVD00
    Education_Cess
    Secondary_Education_Cess
    Special_Excise_Duty
End Enum

Public Enum Tax_Calc_Method
    On_Assessable_Value
    On_Duty_Value
End Enum
