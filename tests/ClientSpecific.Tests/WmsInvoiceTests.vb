' J8 WMS invoice distribution through GetDistributionDetail_WMSInvoice.
Public Class WmsInvoiceTests
    Inherits LedgerTest

    Public Sub New()
        Matrix(TAX, 2200, 7)
        Matrix(TRADE_DEBTORS, 1100, 7)
        Matrix(WAREHOUSE_LOCATION, 0, 12, lType1:=T_WAREHOUSE, lID1:=3)
        ' Only warehouse 3 has a location row, so anything posted at warehouse 4 is rejected.
        Exec("INSERT INTO WMS_Warehouse (ID, Description) VALUES (3, 'Main'), (4, 'Overflow')")
        ' Debtor 1 has group 55 and no cost centre; debtor 2 has cost centre 95, which the cost
        ' centre test relies on.
        Exec("INSERT INTO Debtor (ID, Code, CostCentreID, CustomGroupID) VALUES (1, 'ACME', 0, 55), (2, 'BETA', 95, 0)")
        ' Each service code carries its sales account in NumField1. UNMAPPED has none. The pick
        ' fee and labels charges point through NumField2 to code types with NumField1 3 and 1.
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2) VALUES (701, 'SERVICE_CODE', 'STORAGE', 5000, 0), " &
             "(702, 'SERVICE_CODE', 'HANDLING', 5010, 0), (703, 'SERVICE_CODE', 'UNMAPPED', 0, 0), (711, 'SERVICE_CODE', 'PICKFEE', 5020, 721), " &
             "(712, 'SERVICE_CODE', 'LABELS', 5030, 722), (721, 'SERVICE_CODE_TYPE', 'INTERNAL', 3, 0), (722, 'SERVICE_CODE_TYPE', 'BILLED', 1, 0)")
        ' Customer order 1 holds storage 100, handling 50, pick fee 7 and labels 8. Order 5 holds
        ' only the unmapped 10.
        Exec("INSERT INTO CustomerOrderLine (CustomerOrderID, ChargingMethodID, LineTotal) VALUES (1, 701, 100), (1, 702, 50), (5, 703, 10)")
        Exec("INSERT INTO CustomerOrderExtraCharges (CustomerOrderID, ChargeID, ChargeTotal) VALUES (1, 711, 7), (1, 712, 8)")
        Exec("INSERT INTO StockOrderLine (StockOrderID, ServiceID, LineTotal) VALUES (2, 702, 30)")
        Exec("INSERT INTO StockOrderExtraCharges (StockOrderID, ChargeID, ChargeTotal) VALUES (2, 712, 5)")
        Exec("INSERT INTO WMS_ServiceChargeLine (ServiceChargeID, ChargeTypeID, LineTotal) VALUES (3, 701, 40), (6, 702, 40)")
        Exec("INSERT INTO WMS_ServiceCreditLine (ServiceCreditID, ChargeTypeID, LineTotal) VALUES (4, 702, -20)")
    End Sub

    ''' <summary>
    ''' The kinds used are 1 customer order, 2 stock order, 3 service charge and 4 service credit.
    ''' NumField1 is the source's ID, NumField8 its warehouse, NumField3 its tax, and Amount
    ''' includes the tax. TextField1 is what the messages quote.
    ''' </summary>
    Private Shared Function Line(ByVal lKind As Long, ByVal lID As Long, ByVal lWarehouse As Long, ByVal decTax As Decimal, ByVal decAmount As Decimal) As cls_FMS_InvoiceLines
        Return New cls_FMS_InvoiceLines With {.NumField7 = lKind, .NumField1 = lID, .NumField8 = lWarehouse, .NumField3 = decTax, .Amount = decAmount, .TextField1 = "L" & lID}
    End Function

    Private Function PostConsolidated(ByVal lCustomer As Long, ParamArray lines() As cls_FMS_InvoiceLines) As String
        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .InvoiceNo = "INV-9", .CustID = lCustomer, .ConsolidateInv = DBConnector.YesNoType.Yes, .InvoiceLines = lines}
        Return Posted(Host.GetDistributionDetail_WMSInvoice(5, 6, 7, inv))
    End Function

    <Fact>
    Public Sub SingleInvoice_PostsTheCustomerOrderAtItsWarehouse()
        ' NumField4 = 1 posts the customer order given in NumField1 at warehouse 3. The total is
        ' 100 + 50 + 8 = 158 plus 15.8 tax.
        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .CustID = 1, .NumField4 = 1, .NumField1 = 1, .NumField3 = 3, .TotalTax = 15.8D, .TotalAmount = 173.8D}

        Dim lines = Host.GetDistributionDetail_WMSInvoice(5, 6, 7, inv)

        ' The pick fee (service code type 3) is left out.
        Assert.Equal("1100/7=173.80 2200/7=-15.80 5000/12=-100.00 5010/12=-50.00 5030/12=-8.00", Posted(lines))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub ConsolidatedInvoice_SumsStockReceiptServiceChargeAndCredit()
        ' Handling nets 30 from stock order 2 less the 20 credit, giving 10; labels 5 comes from
        ' the stock order. Tax is 3.5 + 4 - 2 = 5.5 and debtors 38.5 + 44 - 22 = 60.5.
        Assert.Equal("1100/7=60.50 2200/7=-5.50 5000/12=-40.00 5010/12=-10.00 5030/12=-5.00",
                     PostConsolidated(1, Line(2, 2, 3, 3.5D, 38.5D), Line(3, 3, 3, 4, 44), Line(4, 4, 3, -2, -22)))
    End Sub

    <Fact>
    Public Sub Invoice_StopsOnAWarehouseWithoutLocationOrAnUnbalancedLine()
        ' The first line is fine, but the warehouse 4 line voids the whole result. The next call
        ' fails because 45 is not 40 + 4.
        Assert.Equal("", PostConsolidated(1, Line(3, 3, 3, 4, 44), Line(2, 2, 4, 3.5D, 38.5D)))
        Assert.Equal("", PostConsolidated(1, Line(3, 3, 3, 4, 45)))
        ' A line of no known type has no mapping, and does not reuse the line before it.
        Assert.Equal("", PostConsolidated(1, Line(3, 3, 3, 4, 44), Line(0, 3, 3, 4, 44)))
        ' A single invoice at warehouse 4 fails the same way, and its message quotes TextField1
        ' "CO-1".
        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .InvoiceNo = "INV-9", .TextField1 = "CO-1", .CustID = 1, .NumField4 = 1, .NumField1 = 1, .NumField3 = 4, .TotalTax = 15.8D, .TotalAmount = 173.8D}
        Assert.Equal("", Posted(Host.GetDistributionDetail_WMSInvoice(5, 6, 7, inv)))

        ' The kind 0 call returned nothing without adding a message.
        Assert.Equal({"Exclamation WMS_InvoiceDistribution_4 Overflow, L2, INV-9", "Exclamation WMS_InvoiceDistribution_16 L3, INV-9",
                      "Exclamation WMS_InvoiceDistribution_4 Overflow, CO-1, INV-9"}, Shown())
    End Sub

    <Fact>
    Public Sub DebtorCostCentre_MovesEachAccountIntoIt()
        Exec("INSERT INTO FMS_Account (ID, AccountNo) VALUES (50, 'STORAGE'), (51, 'HANDLING')")
        Exec("INSERT INTO FMS_GL_CostCentre (ID, Code) VALUES (95, 'CC95')")
        ' Debtor 2's cost centre 95 moves 5000 to 5095, the GL account for the same AccountID 50
        ' in centre 95. Handling's account 51 has no row in centre 95.
        Exec("INSERT INTO FMS_GL_Account (ID, AccountID, CostCentreID, GL_AccountNo) VALUES (5000, 50, 0, '5000'), (5095, 50, 95, '5095'), (5010, 51, 0, '5010')")

        Assert.Equal("1100/7=44.00 2200/7=-4.00 5095/12=-40.00", PostConsolidated(2, Line(3, 3, 3, 4, 44)))
        ' Service charge 6 is handling, so it fails and reports the cost centre and account
        ' number.
        Assert.Equal("", PostConsolidated(2, Line(3, 6, 3, 4, 44)))

        Assert.Equal({"Exclamation WMS_InvoiceDistribution_3 CC95, HANDLING"}, Shown())
    End Sub

    <Fact>
    Public Sub ChargeWithoutAccount_IsReported()
        ' Customer order 5 has only the unmapped 703 line, which is reported by its ID.
        Assert.Equal("", PostConsolidated(1, Line(1, 5, 3, 1, 11)))
        Assert.Equal({"Exclamation WMS_InvoiceDistribution_1 703"}, Shown())
    End Sub

    <Fact>
    Public Sub TradeDebtors_ByCustomerGroup()
        PrefYes("DEBTOR", "TRADEDEBTOR_BY_CUSTGROUP")
        Matrix(TRADE_DEBTORS_BY_CUSTGROUP, 1110, 8, lType1:=T_CUST_GROUP, lID1:=55)

        ' Debtors move to group 55's account 1110 at location 8.
        Assert.Equal("1110/8=44.00 2200/7=-4.00 5000/12=-40.00", PostConsolidated(1, Line(3, 3, 3, 4, 44)))
    End Sub
End Class
