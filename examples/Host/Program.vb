' The host's part, and no more: set the globals, load the demo data, load the plug-in through its
' base type, post one consignment invoice and run the pricing hook.
Module Program
    Sub Main()
        ' Uses the environment variable when it is set and otherwise a built-in local connection
        ' string; the same string serves both the globals and the demo script.
        Dim sConnection = If(Environment.GetEnvironmentVariable("CLIENTSPECIFIC_DB"), "Host=localhost;Username=postgres;Password=postgres;Database=clientspecific")
        ' Globals are built in dependency order: the connection takes the handler, the connector
        ' takes the connection, and the parameter manager takes both.
        gchlHandler = New CentralHandlerLibrary.clsCentralHandler
        gtypConnection = New DBConnector.DBConnection(sConnection, gchlHandler)
        gdbcConnector = New DBConnector.clsDBConnector(gtypConnection)
        gprmParam = New ManageParameters.clsManageParameters(gtypConnection, gdbcConnector)
        gcmlFunction = New CommonLibrary.CommonLibraryFunctions

        Using conn As New Npgsql.NpgsqlConnection(sConnection)
            conn.Open()
            ' Reads demo.sql from the program's folder and runs it as one command before any
            ' plug-in call.
            Call New Npgsql.NpgsqlCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "demo.sql")), conn).ExecuteNonQuery()
        End Using

        ' Typed as the base class, so calls go through its overridable members.
        Dim ledger As ClientSpecificInterface.clsGeneralLedger = New ClientSpecific.clsGeneralLedger
        ledger.Initialise()
        ' The header totals agree: 200 + 15 + 21.5 = 236.5.
        Dim invoice As New DBStructure.cls_FMS_InvoiceHeader With {.ID = 1, .InvoiceNo = "INV-1", .CustID = 1, .DateField1 = Date.Today,
            .SubTotal = 200D, .TotalExtras = 15D, .TotalTax = 21.5D, .TotalAmount = 236.5D,
            .InvoiceLines = {New DBStructure.cls_FMS_InvoiceLines With {.NumField1 = 1}}}
        For Each line In ledger.GetDistributionDetail_ConsInvoice(1, 1, 1, invoice)
            Console.WriteLine($"account {line.GL_AccountID}  location {line.GL_LocationID}  amount {line.Amount}")
        Next

        Dim pricing As ClientSpecificInterface.clsPricing = New ClientSpecific.clsPricing
        pricing.Consignment = New ClientSpecific.clsConsignment_Pricing
        Console.WriteLine($"Calculate: {pricing.Consignment.Calculate(DBStructure.clsConsignment.GetConsignment(1, gtypConnection, True), 0, 0)}")
    End Sub
End Module
