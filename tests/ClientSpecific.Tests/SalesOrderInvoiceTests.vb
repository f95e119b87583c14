' J9 sales order invoice distribution through GetDistributionDetail_SalesOrderInvoice.
Public Class SalesOrderInvoiceTests
    Inherits LedgerTest

    Public Sub New()
        Matrix(TAX, 2200, 7)
        Matrix(TRADE_DEBTORS, 1100, 7)
        Matrix(WAREHOUSE_LOCATION, 0, 12, lType1:=T_WAREHOUSE, lID1:=3)
        ' The five sales matrix codes get T_PROD_TYPE as their first column, so the rows added
        ' below are looked up by the product's type, 851 for product 901.
        Exec("UPDATE Param SET NumField1 = @p0 WHERE ID IN (@p1, @p2, @p3, @p4, @p5)", T_PROD_TYPE, SALES_PRODUCT_TYPE, SALES_COGS, SALES_RAW_STOCK, SALES_LABOUR, SALES_LABOUR_VARIANCE)
        ' Each of these accounts has location 0, yet the expected lines post at location 12; that
        ' location comes from the warehouse-location row for warehouse 3, which is the invoice's
        ' NumField3.
        For Each m In {(SALES_PRODUCT_TYPE, 4500L), (SALES_COGS, 5100L), (SALES_RAW_STOCK, 1300L), (SALES_LABOUR, 5200L), (SALES_LABOUR_VARIANCE, 5210L)}
            Matrix(m.Item1, m.Item2, 0, lType1:=T_PROD_TYPE, lID1:=851)
        Next
        Exec("INSERT INTO WMS_Warehouse (ID, Description) VALUES (3, 'Main')")
        Exec("INSERT INTO CompanyInfo (ID, OperCurrencyID) VALUES (1, 1)")
        Exec("INSERT INTO Debtor (ID, Code, CustomGroupID) VALUES (1, 'ACME', 55)")
        ' Order 1 matches the invoice's NumField1; currency 0 at rate 1 posts LineExtension as it
        ' stands, and order type 801 is the key for the order-type test.
        Exec("INSERT INTO SalesOrder (ID, OrderTypeID, CurrencyID, ExchangeRate) VALUES (1, 801, 0, 1)")
        ' Type 852 has FlagField2 set, which the flagged product type test relies on; 851 does
        ' not.
        Exec("INSERT INTO Param (ID, Param, Code, Description, FlagField2) VALUES (851, 'PRODUCT_TYPE', 'WIDGET', 'Widgets', 0), (852, 'PRODUCT_TYPE', 'PARTS', 'Parts', 1)")
        Exec("INSERT INTO Product (ID, ProductTypeID, SundryItem) VALUES (901, 851, 0), (902, 851, 1)")
        ' Three cost rows for product 901: the invoice is dated 2026-12-01, so the 2027 row lies
        ' after it and only the 2026 rows can apply.
        Exec("INSERT INTO ProductCost (ProductID, EffectiveDate, CostPrice, LabourCost) VALUES (901, '2026-01-01', 5, 1), (901, '2026-06-01', 6, 2), (901, '2027-01-01', 99, 9)")
        Exec("INSERT INTO SalesOrderLine (SalesOrderID, ProductID, LineExtension, LocalLineExtension, SOHQtyShipped, UnitPrice) VALUES (1, 901, 100, 50, 10, 10)")
    End Sub

    ''' <param name="ledger">a fresh instance reads changed matrix parameters anew; the host's by default</param>
    Private Function Post(Optional ByVal decTax As Decimal = 10, Optional ByVal decTotal As Decimal = 110, Optional ByVal ledger As ClientSpecificInterface.clsGeneralLedger = Nothing) As String
        ' Invoice 9 for customer 1 on order 1 at warehouse 3. The default tax 10 and total 110
        ' balance the base data: sales 100 plus tax 10.
        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .InvoiceNo = "INV-9", .CustID = 1, .NumField1 = 1, .NumField3 = 3,
            .DateField1 = #2026-12-01#, .TotalTax = decTax, .TotalAmount = decTotal}
        Return Posted(If(ledger, Host).GetDistributionDetail_SalesOrderInvoice(5, 6, 7, inv))
    End Function

    <Fact>
    Public Sub Invoice_PostsSalesCostOfSalesLabourTaxAndDebtors()
        ' Sales 100; cost 6 x 10 = 60 dated on or before the invoice, of which labour 2 x 10 = 20.
        Assert.Equal("1100/7=110.00 1300/12=-40.00 2200/7=-10.00 4500/12=-100.00 5100/12=40.00 5200/12=20.00 5210/12=-20.00", Post())
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub SalesAccount_ByProductTypeWithOrderTypeOrCustomerGroupInColumnTwo()
        ' The product-type-only row is removed, so that only rows with a second column can match.
        Exec("DELETE FROM GL_Matrix WHERE GL_MatrixCodeID = @p0", SALES_PRODUCT_TYPE)
        Exec("UPDATE Param SET NumField2 = @p0 WHERE ID = @p1", T_SALES_ORDER_TYPE, SALES_PRODUCT_TYPE)
        Matrix(SALES_PRODUCT_TYPE, 4510, 0, lType1:=T_PROD_TYPE, lID1:=851, lType2:=T_SALES_ORDER_TYPE, lID2:=801)
        Assert.Contains("4510/12=-100.00", Post())

        Exec("UPDATE Param SET NumField2 = @p0 WHERE ID = @p1", T_CUST_GROUP, SALES_PRODUCT_TYPE)
        ' The debtor's group is 55, but a row keyed to group 0 still matches while no row for 55
        ' exists.
        Matrix(SALES_PRODUCT_TYPE, 4520, 0, lType1:=T_PROD_TYPE, lID1:=851, lType2:=T_CUST_GROUP, lID2:=0)
        Assert.Contains("4520/12=-100.00", Post(ledger:=New ClientSpecific.clsGeneralLedger))
        ' Once a row for group 55 exists, it takes the place of the group 0 row.
        Matrix(SALES_PRODUCT_TYPE, 4555, 0, lType1:=T_PROD_TYPE, lID1:=851, lType2:=T_CUST_GROUP, lID2:=55)
        Assert.Contains("4555/12=-100.00", Post(ledger:=New ClientSpecific.clsGeneralLedger))
    End Sub

    <Fact>
    Public Sub SalesAccount_FirstFlaggedProductTypeServesEveryLine()
        ' With this preference on, the flagged type 852 on product 903 draws the sales of both
        ' lines, 100 + 30 = 130, to its account 4530. The total of 140 is that 130 plus 10 tax.
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "OVR_PRODTYPE_DISTRIBUTION")
        Exec("INSERT INTO Product (ID, ProductTypeID) VALUES (903, 852)")
        Exec("INSERT INTO SalesOrderLine (SalesOrderID, ProductID, LineExtension, SOHQtyShipped) VALUES (1, 903, 30, 1)")
        Matrix(SALES_PRODUCT_TYPE, 4530, 0, lType1:=T_PROD_TYPE, lID1:=852)

        Assert.Contains("4530/12=-130.00", Post(10, 140))
    End Sub

    <Fact>
    Public Sub SalesAccount_ByDefaultAccountOrCustomerGroupMethod()
        Matrix(STOCK_SALES, 4600, 0)
        Matrix(CUST_GROUP_SALES, 4700, 0, lType1:=T_CUST_GROUP, lID1:=55)

        Pref("SALES_ORDER", "DISTRIBUTION_METHOD", CLng(ICS_Enums.eSalesInvoiceDistMethod.DefaultGLAccount))
        Assert.Contains("4600/12=-100.00", Post())
        ' The method is changed in DefaultValue with no fresh ledger, and the next call on the
        ' host still follows it.
        Exec("UPDATE DefaultValue SET Value = @p0 WHERE Name = 'DISTRIBUTION_METHOD'", CStr(CLng(ICS_Enums.eSalesInvoiceDistMethod.SalesOrderCustGroup)))
        Assert.Contains("4700/12=-100.00", Post())
        Exec("INSERT INTO Param (ID, Param, Code, Description) VALUES (56, 'CUSTOMER_GROUP', 'RETAIL', 'Retail')")
        Exec("UPDATE Debtor SET CustomGroupID = 56")
        ' Group 56 has no customer-group sales row, so nothing is posted, and the message names
        ' the group's description.
        Assert.Equal("", Post())
        Assert.Equal({"Exclamation WMS_InvoiceDistribution_9 Retail"}, Shown())
    End Sub

    <Fact>
    Public Sub ExtraCharges_FreightOnCostAndRoundingToSales()
        Matrix(STOCK_SALES, 4600, 0)
        Pref("SALES_ORDER", "DISTRIBUTION_METHOD", CLng(ICS_Enums.eSalesInvoiceDistMethod.DefaultGLAccount))
        PrefYes("POS", "DIST_ROUDING_SALES")
        Pref("POS", "GLACCOUNT_ROUNDING", 763)
        Matrix(COGS_SALES_FREIGHT_ACCT, 5400, 12)
        Matrix(SALES_FREIGHT_PROVISION_ACCT, 2150, 7)
        Exec("INSERT INTO Param (ID, Param, Code, NumField2, NumField3, FlagField2) VALUES (761, 'SALES_ORDER_EXTRA_CHARGE', 'HANDLING', 5300, 0, 0), " &
             "(762, 'SALES_ORDER_EXTRA_CHARGE', 'FREIGHT', 5310, 772, 0), (763, 'SALES_ORDER_EXTRA_CHARGE', 'ROUNDING', 5320, 0, 0), (772, 'CHARGE_TYPE', 'FRT', 0, 0, 1)")
        ' Debtors take 100 + 20 + 15 + 0.05 + 10 tax = 145.05. The rounding charge 763, named by
        ' GLACCOUNT_ROUNDING, goes to sales (100.05) rather than to its own 5320. Freight's
        ' on-cost of 12 is debited to 5400 and credited to the provision 2150 at location 7.
        ' Freight's charge type 772 is flagged.
        Exec("INSERT INTO SalesOrderExtraCharge (SalesOrderID, ChargeID, ChargeTotal, OnCostTotal) VALUES (1, 761, 20, 0), (1, 762, 15, 12), (1, 763, 0.05, 0)")

        Assert.Equal("1100/7=145.05 1300/12=-40.00 2150/7=-12.00 2200/7=-10.00 4600/12=-100.05 5100/12=40.00 5200/12=20.00 " &
                     "5210/12=-20.00 5300/12=-20.00 5310/12=-15.00 5400/12=12.00", Post(10, 145.05D))
    End Sub

    <Fact>
    Public Sub Discounts_GrossToSalesAndDiscountToItsAccount()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "DISTRIB_DISCOUNT")
        PrefYes("SALES_ORDER", "EXTRACHARGE_DISCOUNTS")
        Matrix(SALES_DISCOUNT, 4900, 7)
        Matrix(SALES_EC_DISCOUNT, 4910, 7)
        ' Net 90 with discount 10: sales take the gross 100, and discount 4900 takes 10 at
        ' location 7.
        Exec("UPDATE SalesOrderLine SET LineExtension = 90, DiscountAmount = 10")
        Exec("INSERT INTO Param (ID, Param, Code, NumField2) VALUES (761, 'SALES_ORDER_EXTRA_CHARGE', 'HANDLING', 5300)")
        Exec("INSERT INTO SalesOrderExtraCharge (SalesOrderID, ChargeID, ChargeTotal, DiscAmount) VALUES (1, 761, 20, 2)")

        ' Debtors 118 = 90 net line + 20 charge - 2 charge discount + 10 tax. The charge is
        ' credited gross at 20 and its discount is debited to 4910.
        Assert.Equal("1100/7=118.00 1300/12=-40.00 2200/7=-10.00 4500/12=-100.00 4900/7=10.00 4910/7=2.00 5100/12=40.00 5200/12=20.00 " &
                     "5210/12=-20.00 5300/12=-20.00", Post(10, 118))

        ' With extra charge discounts off, the charge is credited net of its discount.
        Exec("DELETE FROM DefaultValue WHERE Name = 'EXTRACHARGE_DISCOUNTS'")
        Assert.Equal("1100/7=118.00 1300/12=-40.00 2200/7=-10.00 4500/12=-100.00 4900/7=10.00 5100/12=40.00 5200/12=20.00 " &
                     "5210/12=-20.00 5300/12=-18.00", Post(10, 118, New ClientSpecific.clsGeneralLedger))
    End Sub

    <Fact>
    Public Sub CustomerGroup_TakesItsSalesDiscountAndDebtorsAccounts()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "DISTRIB_DISCOUNT")
        PrefYes("CASH_RECEIPTS", "DISTRIB_DISCOUNT_BY_CUSTGROUP")
        Pref("SALES_ORDER", "DISTRIBUTION_METHOD", CLng(ICS_Enums.eSalesInvoiceDistMethod.SalesOrderCustGroup))
        Matrix(CUST_GROUP_SALES, 4700, 0, lType1:=T_CUST_GROUP, lID1:=55)
        Matrix(CUST_GROUP_DISCOUNT, 4950, 7, lType1:=T_CUST_GROUP, lID1:=55)
        PrefYes("DEBTOR", "TRADEDEBTOR_BY_CUSTGROUP")
        Matrix(TRADE_DEBTORS_BY_CUSTGROUP, 1110, 8, lType1:=T_CUST_GROUP, lID1:=55)
        Exec("UPDATE SalesOrderLine SET LineExtension = 90, DiscountAmount = 10")

        ' Debtors move to the group's 1110 at location 8, for 90 + 10 tax = 100. Sales go to the
        ' group's 4700 gross, and the discount goes to 4950.
        Assert.Equal("1110/8=100.00 1300/12=-40.00 2200/7=-10.00 4700/12=-100.00 4950/7=10.00 5100/12=40.00 5200/12=20.00 5210/12=-20.00", Post(10, 100))
    End Sub

    <Fact>
    Public Sub CostOfSales_SundryProductsSplitByTheirCostingParameter()
        ' Cost is 60% of the price, labour 25% of the cost.
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2, NumField3) VALUES (881, 'SUNDRY_PRODUCT_COSTING', 'S902', 902, 60, 25)")
        ' The 902 lines add 20 + 20 to sales for 140 in all. Cost totals 60 + 12 + 8 = 80 with
        ' labour 20 + 3 + 2 = 25, so 5100 gets 80 - 25 = 55.
        Exec("INSERT INTO SalesOrderLine (SalesOrderID, ProductID, LineExtension, SOHQtyShipped, UnitPrice, UnitCost, ManualCost) VALUES (1, 902, 20, 2, 10, 0, 0), (1, 902, 20, 1, 20, 8, 1)")

        ' Lines: 60/20 dated, then 12/3 from the price, then 8/2 from the manual cost.
        Assert.Equal("1100/7=150.00 1300/12=-55.00 2200/7=-10.00 4500/12=-140.00 5100/12=55.00 5200/12=25.00 5210/12=-25.00", Post(10, 150))
    End Sub

    <Fact>
    Public Sub ForeignOrder_PostsDebtorsToTheCurrencyAccountAtTheOrdersRate()
        Exec("UPDATE SalesOrder SET CurrencyID = 3, ExchangeRate = 2")
        Matrix(FOREIGN_TRADE_DEBTOR, 1120, 9, lType1:=T_CURRENCY, lID1:=3)

        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .CustID = 1, .NumField1 = 1, .NumField3 = 3, .DateField1 = #2026-12-01#, .TotalTax = 5, .TotalAmount = 110}
        Dim lines = Host.GetDistributionDetail_SalesOrderInvoice(5, 6, 7, inv)

        ' Sales take LocalLineExtension 50 instead of 100. Read at rate 2, the debtors 110 counts
        ' as 55, so the lines net to 55 - 40 - 5 - 50 + 40 + 20 - 20 = 0.
        Assert.Equal("1120/9=110.00 1300/12=-40.00 2200/7=-5.00 4500/12=-50.00 5100/12=40.00 5200/12=20.00 5210/12=-20.00", Posted(lines))
        Dim debtors = lines.Single(Function(l) l.GL_AccountID = 1120)
        Assert.Equal((3L, 2D), (debtors.CurrencyID, debtors.ExchangeRate))
    End Sub

    <Fact>
    Public Sub Balance_LinesThatDoNotSumToZeroGiveNothing()
        ' The lines sum to 110, not 111, so nothing is returned and the invoice number is
        ' reported.
        Assert.Equal("", Post(10, 111))
        Assert.Equal({"Exclamation WMS_InvoiceDistribution_15 INV-9"}, Shown())
    End Sub
End Class
