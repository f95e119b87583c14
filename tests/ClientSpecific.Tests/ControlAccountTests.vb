' J2 debtor control accounts, J4 cost centres and J13 creditor control accounts.
Public Class ControlAccountTests
    Inherits LedgerTest

    <Fact>
    Public Sub DebtorControlAccounts_FoundGiveTrueAndTheIds()
        ' Plain rows use location 7. The customer group and currency rows carry a table type and
        ' id pair and their own locations, 8 and 9, so the asserts show the keyed row was picked
        ' rather than a plain one.
        Matrix(TRADE_DEBTORS, 1100, 7)
        Matrix(TRADE_DEBTORS_BY_CUSTGROUP, 1110, 8, lType1:=T_CUST_GROUP, lID1:=55)
        Matrix(FOREIGN_TRADE_DEBTOR, 1120, 9, lType1:=T_CURRENCY, lID1:=3)
        Matrix(FOREIGN_CURRENCY_ROUNDING, 6900, 7)
        Matrix(TAX, 2200, 7)
        Matrix(SERVICETAX, 2210, 7)
        Matrix(SUSPENSE, 9990, 7)
        ' a and l are filled by reference and reused. Each Assert.Equal checks only the values set
        ' by the call just before it on the same line.
        Dim a, l As Long

        Assert.True(Host.SetTradeDebtors_GLAccountID_GLLocationID(a, l)) : Assert.Equal((1100L, 7L), (a, l))
        Assert.True(Host.SetTradeDebtors_ByCustGroup(55, a, l)) : Assert.Equal((1110L, 8L), (a, l))
        Assert.True(Host.SetForeignTradeDebtors_GLAccountID_GLLocationID(3, a, l)) : Assert.Equal((1120L, 9L), (a, l))
        Assert.True(Host.SetForeignCurrencyRounding_GLAccountID_GLLocationID(a, l)) : Assert.Equal((6900L, 7L), (a, l))
        Assert.True(Host.SetTax_GLAccountID_GLLocationID(a, l)) : Assert.Equal((2200L, 7L), (a, l))
        Assert.True(Host.SetServiceTax_GLAccountID_GLLocationID(a, l)) : Assert.Equal((2210L, 7L), (a, l))
        Assert.True(Host.SetSuspense_GLAccountID_GLLocationID(a, l)) : Assert.Equal((9990L, 7L), (a, l))
        ' With every row present, no message is shown.
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub DebtorControlAccounts_MissingGiveFalseAndTheirMessage()
        ' Only the seed rows exist, so none of these lookups finds a matrix row.
        Dim a, l As Long
        Assert.False(Host.SetTradeDebtors_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetForeignTradeDebtors_GLAccountID_GLLocationID(3, a, l))
        Assert.False(Host.SetForeignCurrencyRounding_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetTax_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetServiceTax_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetSuspense_GLAccountID_GLLocationID(a, l))
        ' Split(" ")(1) drops the kind word and keeps the key. The keys follow the order of the
        ' calls above, one each, and the customer group lookup adds none.
        Assert.Equal({"TradeDebtorAccount_1", "ForeignTradeDebtor_1", "ForeignCurrencyRounding_1", "TaxAccount_1", "ServiceTaxAccount_1", "GLSuspense_1"},
                     Shown().Select(Function(s) s.Split(" "c)(1)))
        ' The customer group lookup reports nothing and leaves the test of the ids to its caller.
        Assert.True(Host.SetTradeDebtors_ByCustGroup(55, a, l))
        ' Its result is True, with both ids 0.
        Assert.Equal((0L, 0L), (a, l))
    End Sub

    <Fact>
    Public Sub DebtorControlAccounts_CheckLocationOrAccountFirstAsEachSays()
        ' Each row has one half missing: trade debtors has no location, tax has no account. Each
        ' lookup still fails and reports its own key once.
        Matrix(TRADE_DEBTORS, 1100, 0)
        Matrix(TAX, 0, 7)
        Dim a, l As Long

        Assert.False(Host.SetTradeDebtors_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetTax_GLAccountID_GLLocationID(a, l))

        ' Whole entries are compared here, so the kind word must be Exclamation for both.
        Assert.Equal({"Exclamation TradeDebtorAccount_1", "Exclamation TaxAccount_1"}, Shown())
    End Sub

    <Fact>
    Public Sub CostCentres_HeadOfficeAndDepot()
        ' Cost centre rows use account and location 0. Only the cost centre column and the depot
        ' pair matter.
        Matrix(HEAD_OFFICE_COST_CENTRE, 0, 0, lCostCentreID:=90)
        Matrix(DEPOT_COST_CENTRE, 0, 0, lCostCentreID:=91, lType1:=T_DEPOT, lID1:=1)
        Dim lCostCentre As Long

        Assert.True(Ledger.SetHeadOffice_GLCostCentreID(lCostCentre))
        Assert.Equal(90, lCostCentre)
        ' The depot lookup returns the id directly. Depot 2 has no row and gives 0, and the empty
        ' Shown below confirms it reports nothing.
        Assert.Equal(91, Ledger.GetDepot_GLCostCentreID(1))
        Assert.Equal(0, Ledger.GetDepot_GLCostCentreID(2))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub CostCentres_MissingHeadOfficeIsReported()
        Dim lCostCentre As Long
        Assert.False(Ledger.SetHeadOffice_GLCostCentreID(lCostCentre))
        ' Matched by substring, so any kind word or detail around the key is accepted.
        Assert.True(ShownKey("HeadOfficeCostCentre_1"))
    End Sub

    <Fact>
    Public Sub CreditorControlAccounts_FoundGiveTheIds()
        Matrix(TAX_PURCHASE, 2300, 7)
        Matrix(SERVICETAX_PURCHASE, 2310, 7)
        Matrix(DISCOUNT_PURCHASE, 5500, 7)
        Matrix(TRADE_CREDITOR, 2100, 7)
        ' Group 66 and currency 3 rows get locations 8 and 9, so they can be told apart from the
        ' plain rows at 7.
        Matrix(TRADE_CREDITORS_BY_CREDGROUP, 2110, 8, lType1:=T_CREDITOR_GROUP, lID1:=66)
        Matrix(FOREIGN_TRADE_CREDITOR, 2120, 9, lType1:=T_CURRENCY, lID1:=3)
        Matrix(WARRANTY_CLAIM, 5600, 7)
        Matrix(CREDPAYMENT_WTAX, 2320, 7)
        Matrix(CREDPAYMENT_ADJUSTMENTS, 5700, 7)
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2) VALUES (401, 'ADJUSTMENTTYPE', 'BANKFEE', 7, 5800)")
        Dim a, l As Long

        Assert.True(Host.SetCreditorTax_GLDetails(a, l)) : Assert.Equal((2300L, 7L), (a, l))
        Assert.True(Host.SetCreditorService_GLDetails(a, l)) : Assert.Equal((2310L, 7L), (a, l))
        Assert.True(Host.SetCreditorDisc_GLDetails(a, l)) : Assert.Equal((5500L, 7L), (a, l))
        Assert.True(Host.SetTradeCreditor_GLDetails(a, l)) : Assert.Equal((2100L, 7L), (a, l))
        Assert.True(Host.SetTradeCreditors_ByCreditorGroup(66, a, l)) : Assert.Equal((2110L, 8L), (a, l))
        Assert.True(Host.SetForeignTradeCreditor_GLAccountID_GLLocationID(3, a, l)) : Assert.Equal((2120L, 9L), (a, l))
        Assert.True(Host.SetWarrantyClaim_GLDetails(a, l)) : Assert.Equal((5600L, 7L), (a, l))
        Assert.True(Host.SetCredPayment_WTax_GLAccountID_GLLocationID(a, l)) : Assert.Equal((2320L, 7L), (a, l))
        Assert.True(Host.SetCredPayment_Adjustments_GLAccountID_GLLocationID(a, l)) : Assert.Equal((5700L, 7L), (a, l))
        Assert.True(Host.SetCredPayment_AdjParam_GLAccountID_GLLocationID(401, a, l)) : Assert.Equal((5800L, 7L), (a, l))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub CreditorControlAccounts_MissingGiveTheirMessages()
        Dim a, l As Long
        ' Initialise runs before the missing lookups. Shown then holds exactly the four keys
        ' below.
        Host.Initialise()
        Assert.False(Host.SetForeignTradeCreditor_GLAccountID_GLLocationID(3, a, l))
        Assert.False(Host.SetCredPayment_WTax_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetCredPayment_Adjustments_GLAccountID_GLLocationID(a, l))
        Assert.False(Host.SetCredPayment_AdjParam_GLAccountID_GLLocationID(401, a, l))
        ' The three payment lookups share one key family, numbered 1 to 3 in call order.
        Assert.Equal({"ForeignTradeCreditor_1", "Distribution_Creditors_1", "Distribution_Creditors_2", "Distribution_Creditors_3"},
                     Shown().Select(Function(s) s.Split(" "c)(1)))
        ' The plain lookups report True with zeros.
        Assert.True(Host.SetTradeCreditor_GLDetails(a, l))
        ' Like the customer group lookup, the plain creditor lookup succeeds with both ids 0 when
        ' no row exists.
        Assert.Equal((0L, 0L), (a, l))
    End Sub
End Class
