' J1: Initialise loads the switches, route types, matrix codes, record types and matrix tables.
Public Class InitialiseTests
    Inherits LedgerTest

    <Fact>
    Public Sub Initialise_LoadsEveryIdTheLookupsUse()
        ' The switch is written before Initialise, so it is on when Initialise reads it.
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_SALES_ACCT_BY_ROUTE_TYPE")
        Exec("INSERT INTO TMS_Consignment (ID, RouteTypeID) VALUES (1, @p0)", ROUTE_SHIPPING)
        ' Two rows of the same code differ only in their route type id. The result shows the
        ' lookup keys on consignment 1's shipping route.
        Matrix(SALES_ACC_BY_ROUTE_TYPE, 4010, 0, lType1:=T_ROUTE_TYPE, lID1:=ROUTE_SHIPPING)
        Matrix(SALES_ACC_BY_ROUTE_TYPE, 4020, 0, lType1:=T_ROUTE_TYPE, lID1:=ROUTE_LOCAL)

        Host.Initialise()

        ' 4010 is the shipping row, not the local one.
        Assert.Equal(4010, Ledger.GetConsignmentSalesAccountID(1))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub Initialise_ReportsAnEmptyMatrixNameGroup()
        ' Removing every matrix name row leaves Initialise nothing to load for that group.
        Exec("DELETE FROM Param WHERE Param = 'GL_MATRIX_NAME'")

        Host.Initialise()

        ' Only a message mentioning InitialiseVariables is required, with no exact text.
        Assert.Contains(Shown(), Function(s) s.Contains("InitialiseVariables"))
    End Sub
End Class
