' Stand-in for the host's ICS_Enums assembly: the module numbers and the sales invoice
' distribution methods that src reads.
Namespace ICS_Enums

    Public Enum enumICSModules
        Taxes = 15
        Currencies = 20
        SERVICES_F = 30
    End Enum

    ''' <summary>Each value is the ID of its SALES_DIST_METHOD parameter row.</summary>
    Public Enum eSalesInvoiceDistMethod
        SalesOrderDefault = 0
        DefaultGLAccount = 1
        SalesOrderCustGroup = 2
    End Enum

End Namespace
