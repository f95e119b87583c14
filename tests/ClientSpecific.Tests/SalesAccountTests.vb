' J3 sales accounts and locations.
Public Class SalesAccountTests
    Inherits LedgerTest

    ''' <summary>
    ''' Consignment 1 is a shipping route with freight type 501 and is not consolidated. Consignment
    ''' 2 is a local route with freight type 502, which has no matrix row, and is consolidated.
    ''' </summary>
    Public Sub New()
        Matrix(SALES_ACC, 4000, 0)
        Matrix(SALES_ACC_FOR_CONSOL_CONS, 4001, 0)
        Matrix(SALES_ACC_BY_ROUTE_TYPE, 4010, 0, lType1:=T_ROUTE_TYPE, lID1:=ROUTE_SHIPPING)
        Matrix(SALES_ACC_BY_ROUTE_TYPE, 4020, 0, lType1:=T_ROUTE_TYPE, lID1:=ROUTE_LOCAL)
        Matrix(SALES_ACC_BY_FREIGHT_TYPE, 4030, 0, lType1:=T_FREIGHT_TYPE, lID1:=501)
        Exec("INSERT INTO Param (ID, Param, Code, Description) VALUES (501, 'FREIGHT_TYPE', 'GEN', 'General'), (502, 'FREIGHT_TYPE', 'DG', 'Dangerous goods')")
        Exec("INSERT INTO TMS_Consignment (ID, RouteTypeID, FreightTypeID, Consolidate) VALUES (1, @p0, 501, 0), (2, @p1, 502, 1)", ROUTE_SHIPPING, ROUTE_LOCAL)
    End Sub

    <Fact>
    Public Sub SalesAccountsAndLocations_ComeFromTheMatrix()
        ' Sales location rows are keyed by depot and warehouse location rows by warehouse.
        Matrix(SALES_LOC, 0, 7, lType1:=T_DEPOT, lID1:=1)
        Matrix(WAREHOUSE_LOCATION, 0, 12, lType1:=T_WAREHOUSE, lID1:=3)

        Assert.Equal(7, Host.GetSalesLocationID(1))
        ' Depot 2 has no row, and without the default switch the result is 0.
        Assert.Equal(0, Host.GetSalesLocationID(2))
        Assert.Equal(12, Host.GetWarehouseLocationID(3))
        ' No switches are on, so the plain sales account 4000 is used.
        Assert.Equal(4000, Ledger.GetConsignmentSalesAccountID(1))
        Assert.Equal(4001, Host.GetGLMatrixAccount(SALES_ACC_FOR_CONSOL_CONS))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub SalesLocation_FallsBackToTheDefaultWhenSwitchedOn()
        Matrix(SALES_LOC_DEFAULT, 0, 17)
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_DEFAULT_SALESLOCATION")

        ' With the switch on, depot 2 falls back to the default location 17.
        Assert.Equal(17, Host.GetSalesLocationID(2))
        Assert.Equal(17, Ledger.GetDefaultSalesLocationID())
    End Sub

    <Fact>
    Public Sub ConsignmentSalesAccount_ByRouteType()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_SALES_ACCT_BY_ROUTE_TYPE")
        Host.Initialise()

        Assert.Equal(4010, Ledger.GetConsignmentSalesAccountID(1))
        ' Consignment 2 is on the local route, so it takes 4020.
        Assert.Equal(4020, Ledger.GetConsignmentSalesAccountID(2))
    End Sub

    <Fact>
    Public Sub ConsignmentSalesAccount_FreightTypeBeatsRouteType()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_SALES_ACCT_BY_ROUTE_TYPE")
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_SALES_ACCT_BY_FREIGHT_TYPE")
        Host.Initialise()

        Assert.Equal(4030, Ledger.GetConsignmentSalesAccountID(1))
        ' A freight type with no account names itself in the message.
        Assert.Equal(0, Ledger.GetConsignmentSalesAccountID(2))
        Assert.Equal({"Exclamation ConsDistribution_3 Dangerous goods"}, Shown())
    End Sub

    <Fact>
    Public Sub ConsignmentSalesAccount_ConsolidatedTakesItsOwnAccount()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "USE_SALES_ACC_FOR_CONSOL_CONS")
        Host.Initialise()

        Assert.Equal(4000, Ledger.GetConsignmentSalesAccountID(1))
        ' Only the consolidated consignment takes 4001. Consignment 1 keeps the plain 4000.
        Assert.Equal(4001, Ledger.GetConsignmentSalesAccountID(2))
    End Sub

    <Fact>
    Public Sub ConsignmentSalesAccount_MissingPlainAccountIsReported()
        Exec("DELETE FROM GL_Matrix WHERE GL_MatrixCodeID = @p0", SALES_ACC)

        ' With no plain sales row and no switches on, the result is 0 and ConsDistribution_2 is
        ' reported.
        Assert.Equal(0, Ledger.GetConsignmentSalesAccountID(1))
        Assert.True(ShownKey("ConsDistribution_2"))
    End Sub
End Class
