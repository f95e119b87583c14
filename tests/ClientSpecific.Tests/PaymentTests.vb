' J10 cash receipts, J11 creditor payments and J12 depreciation.
Public Class CashReceiptTests
    Inherits LedgerTest

    ''' <summary>
    ''' Bank account 1 posts to 1000/7 in currency 0, the operating currency is 1, and debtor 1
    ''' belongs to customer group 55. The plain trade debtors and settlement discount rows are at
    ''' location 7.
    ''' </summary>
    Public Sub New()
        Exec("INSERT INTO FMS_BankAccount (ID, GL_AccountID, GL_LocationID, CurrencyID) VALUES (1, 1000, 7, 0)")
        Exec("INSERT INTO CompanyInfo (ID, OperCurrencyID) VALUES (1, 1)")
        Exec("INSERT INTO Debtor (ID, Code, CustomGroupID) VALUES (1, 'ACME', 55)")
        Matrix(TRADE_DEBTORS, 1100, 7)
        Matrix(SETT_DISCOUNT, 4800, 7)
    End Sub

    Private Shared Function Receipt(ByVal decTotal As Decimal, ParamArray details() As cls_FMS_CashReceiptsLines) As cls_FMS_CashReceiptsHeader
        ' Every receipt has document id 9 and that date, which later asserts check on each line.
        ' With no details, for example Receipt(95), the header has an empty detail list.
        Return New cls_FMS_CashReceiptsHeader With {.ID = 9, .CustomerID = 1, .BankAccountID = 1, .ReceiptDate = #2026-12-01#, .TotalAmount = decTotal, .Details = details}
    End Function

    Private Function Post(ByVal receipt As cls_FMS_CashReceiptsHeader) As String
        Return Posted(Host.GetDistributionDetail_CashReceipt(5, 6, 7, receipt))
    End Function

    <Fact>
    Public Sub Receipt_PostsBankAgainstDebtorsWithDiscount()
        ' Worked example: bank takes the 95 paid. Discount takes 5 allowed plus 1 unallocated,
        ' giving 6. Debtors are credited 95 + 5 + 1 = 101, so the three lines sum to zero.
        Dim r = Receipt(95, New cls_FMS_CashReceiptsLines With {.AmountPaid = 95, .DiscountAllowed = 5})
        r.UnAllocatedDiscount = 1

        Dim lines = Host.GetDistributionDetail_CashReceipt(5, 6, 7, r)

        Assert.Equal("1000/7=95.00 1100/7=-101.00 4800/7=6.00", Posted(lines))
        ' Every line carries the receipt's id and date. Currency is 0 because the receipt's
        ' CurrencyID is left unset.
        Assert.All(lines, Sub(l) Assert.Equal((9L, #2026-12-01#, 0L), (l.DocID, l.DocDate, l.CurrencyID)))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub CustomerGroup_TakesItsDebtorsAndDiscountAccounts()
        PrefYes("DEBTOR", "TRADEDEBTOR_BY_CUSTGROUP")
        PrefYes("CASH_RECEIPTS", "DISTRIB_DISCOUNT_BY_CUSTGROUP")
        Matrix(TRADE_DEBTORS_BY_CUSTGROUP, 1110, 8, lType1:=T_CUST_GROUP, lID1:=55)
        Matrix(CUST_GROUP_DISCOUNT, 4950, 8, lType1:=T_CUST_GROUP, lID1:=55)

        ' With both switches on, debtors and discount move to the group 55 rows at location 8.
        ' With no unallocated discount, debtors are -(95 + 5) = -100.
        Assert.Equal("1000/7=95.00 1110/8=-100.00 4950/8=5.00", Post(Receipt(95, New cls_FMS_CashReceiptsLines With {.AmountPaid = 95, .DiscountAllowed = 5})))
    End Sub

    <Fact>
    Public Sub Adjustments_AndWithholdingTax()
        PrefYes("CASH_RECEIPTS", "CASHRCPT_ADJUSTMENTS")
        Matrix(CASHRECEIPT_ADJUSTMENTS, 5700, 7)
        Matrix(CASHRECEIPT_WTAX, 2330, 7)
        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (15)")
        ' Adjustment types map to accounts by NumField2 and locations by NumField1: 401 to 5800/7
        ' and 402 to 5810/8.
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2) VALUES (401, 'ADJUSTMENTTYPE', 'BANKFEE', 7, 5800), (402, 'ADJUSTMENTTYPE', 'WRITEOFF', 8, 5810)")
        ' Debtors are credited 88 paid + 2 adjustments + 10 withholding tax = 100.
        Dim r = Receipt(88, New cls_FMS_CashReceiptsLines With {.AmountPaid = 88, .Adjustments = 2, .WithholdingTaxAmount = 10})
        r.Adjustments.Add(New cls_PaymentAdjustments With {.AdjustmentTypeID = 401, .Amount = 3, .Additional = DBConnector.YesNoType.Yes})
        r.Adjustments.Add(New cls_PaymentAdjustments With {.AdjustmentTypeID = 402, .Amount = 4})

        ' The additional adjustment's bank line carries no currency, so it stays a line of its own.
        Assert.Equal("1000/7=-3.00 1000/7=88.00 1100/7=-100.00 2330/7=10.00 5700/7=-2.00 5800/7=3.00 5810/8=4.00", Post(r))
    End Sub

    <Fact>
    Public Sub ForeignReceipt_PostsTheCurrencyDebtorsAndTheRealisedDifference()
        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (20)")
        Matrix(FOREIGN_CURRENCY_REALISED_LOSS, 6950, 7)
        Matrix(FOREIGN_TRADE_DEBTOR, 1120, 9, lType1:=T_CURRENCY, lID1:=3)
        ' The detail was raised at rate 1. The receipt is paid in currency 3 at rate 0.8, giving
        ' the 25 difference traced below.
        Dim r = Receipt(100, New cls_FMS_CashReceiptsLines With {.AmountPaid = 100, ._OrigExchangeRate = 1})
        r.CurrencyID = 3 : r.ExchangeRate = 0.8D

        Dim lines = Host.GetDistributionDetail_CashReceipt(5, 6, 7, r)

        ' The bank runs in the operating currency: 100 / 0.8 = 125. 100 / 0.8 - 100 / 1 = 25 realised,
        ' offset on the debtors account in the operating currency.
        Assert.Equal("1000/7=125.00 1120/9=-100.00 1120/9=-25.00 6950/7=25.00", Posted(lines))
        ' The currency debtor line keeps currency 3 and rate 0.8. The realised offset is in
        ' currency 0 with rate 0.
        Assert.Equal({(-100D, 3L, 0.8D), (-25D, 0L, 0D)}, lines.Where(Function(l) l.GL_AccountID = 1120).Select(Function(l) (l.Amount, l.CurrencyID, l.ExchangeRate)).OrderBy(Function(t) t.Item1))
        ' The bank line has rate 0 because the bank account's currency is 0.
        Assert.Equal(0D, lines.Single(Function(l) l.GL_AccountID = 1000).ExchangeRate)
    End Sub

    <Fact>
    Public Sub MissingAccounts_GiveNothing()
        ' Module 20 is installed but no realised-loss row exists. The first call posts nothing and
        ' reports ForeignCurrencyRealisedLoss_1.
        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (20)")
        Assert.Equal("", Post(Receipt(95)))
        Exec("DELETE FROM FMS_BankAccount")
        Assert.Equal("", Post(Receipt(95)))

        ' Exactly two entries in this order, so the second call, with the bank gone, reports only
        ' the bank.
        Assert.Equal({"Exclamation ForeignCurrencyRealisedLoss_1", "Exclamation Distribution_Bank_1"}, Shown())
    End Sub
End Class

Public Class CreditorPaymentTests
    Inherits LedgerTest

    Public Sub New()
        ' Same bank as the receipts. Creditor 1 belongs to creditor group 66.
        Exec("INSERT INTO FMS_BankAccount (ID, GL_AccountID, GL_LocationID, CurrencyID) VALUES (1, 1000, 7, 0)")
        Exec("INSERT INTO CompanyInfo (ID, OperCurrencyID) VALUES (1, 1)")
        Exec("INSERT INTO Creditor (ID, CreditorGroupID) VALUES (1, 66)")
        Matrix(TRADE_CREDITOR, 2100, 7)
    End Sub

    Private Shared Function Payment(ParamArray details() As cls_FMS_CreditorPaymentsLines) As cls_FMS_CreditorPaymentsHeader
        ' Details are copied into a List. Adjustments are added afterwards through the header's
        ' own Adjustments collection.
        Return New cls_FMS_CreditorPaymentsHeader With {.ID = 9, .CreditorID = 1, .BankAccountID = 1, .PaymentDate = #2026-12-01#, .Details = details.ToList()}
    End Function

    Private Function Post(ByVal payment As cls_FMS_CreditorPaymentsHeader) As String
        Return Posted(Host.GetDistributionDetail_CreditorPayments(5, 6, 7, payment))
    End Function

    <Fact>
    Public Sub Payment_PostsBankAgainstTradeCreditors()
        Dim lines = Host.GetDistributionDetail_CreditorPayments(5, 6, 7, Payment(New cls_FMS_CreditorPaymentsLines With {.AmountPaid = 500}))

        ' Signs run opposite to a receipt: the bank is credited and trade creditors debited.
        Assert.Equal("1000/7=-500.00 2100/7=500.00", Posted(lines))
        Assert.All(lines, Sub(l) Assert.Equal((9L, #2026-12-01#), (l.DocID, l.DocDate)))
    End Sub

    <Fact>
    Public Sub CreditorGroup_WithholdingTaxAndAdjustments()
        PrefYes("CREDITOR", "TRADECREDITOR_BY_CREDGROUP")
        PrefYes("CREDITOR_PAYMENT", "CRPAY_ADJUSTMENTS")
        Matrix(TRADE_CREDITORS_BY_CREDGROUP, 2110, 8, lType1:=T_CREDITOR_GROUP, lID1:=66)
        Matrix(CREDPAYMENT_WTAX, 2320, 7)
        Matrix(CREDPAYMENT_ADJUSTMENTS, 5700, 7)
        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (15)")
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2) VALUES (401, 'ADJUSTMENTTYPE', 'BANKFEE', 7, 5800), (402, 'ADJUSTMENTTYPE', 'WRITEOFF', 8, 5810)")
        Dim p = Payment(New cls_FMS_CreditorPaymentsLines With {.AmountPaid = 880, .WithholdingTaxAmount = 100, .Adjustments = 20})
        p.Adjustments.Add(New cls_PaymentAdjustments With {.AdjustmentTypeID = 401, .Amount = 3, .Additional = DBConnector.YesNoType.Yes})
        p.Adjustments.Add(New cls_PaymentAdjustments With {.AdjustmentTypeID = 402, .Amount = 4})

        ' Worked example: creditors are debited 880 + 100 + 20 = 1000 at the group 66 row. The
        ' additional 401 adjustment puts 3 back on the bank against 5800. Adjustment 402 goes to
        ' 5810/8, and 5700 takes 20 - 4 = 16. The lines sum to zero.
        Assert.Equal("1000/7=-880.00 1000/7=3.00 2110/8=1000.00 2320/7=-100.00 5700/7=-16.00 5800/7=-3.00 5810/8=-4.00", Post(p))
    End Sub

    <Fact>
    Public Sub ForeignPayment_PostsTheCurrencyCreditorsAndTheRealisedDifference()
        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (20)")
        Matrix(FOREIGN_CURRENCY_REALISED_LOSS, 6950, 7)
        Matrix(FOREIGN_TRADE_CREDITOR, 2120, 9, lType1:=T_CURRENCY, lID1:=3)
        ' The detail was raised at rate 0.5 and is paid at rate 0.4.
        Dim p = Payment(New cls_FMS_CreditorPaymentsLines With {.AmountPaid = 100, ._OrigExchangeRate = 0.5D})
        p.CurrencyID = 3 : p.ExchangeRate = 0.4D

        Dim lines = Host.GetDistributionDetail_CreditorPayments(5, 6, 7, p)

        ' Bank in the operating currency: -100 / 0.4. Realised: 100 / 0.5 - 100 / 0.4 = -50.
        Assert.Equal("1000/7=-250.00 2120/9=100.00 2120/9=50.00 6950/7=-50.00", Posted(lines))
        ' Only the creditor line of 100 keeps the foreign currency and the payment rate.
        Assert.Equal((3L, 0.4D), lines.Where(Function(l) l.Amount = 100).Select(Function(l) (l.CurrencyID, l.ExchangeRate)).Single())
    End Sub

    <Fact>
    Public Sub MissingBank_GivesNothing()
        Exec("DELETE FROM FMS_BankAccount")
        ' With no bank account row, no lines are produced.
        Assert.Equal("", Post(Payment(New cls_FMS_CreditorPaymentsLines With {.AmountPaid = 500})))
        Assert.Equal({"Exclamation Distribution_Bank_1"}, Shown())
    End Sub
End Class

Public Class DepreciationTests
    Inherits LedgerTest

    Private Function Post(ByVal lCategoryID As Long) As String
        ' The expense side is fixed at 6700/7 for 500. Only the category changes between calls.
        Dim depreciation As New cls_AMSDistribution With {.AssetDeprID = 9, .CategoryID = lCategoryID, .GLAccountID = 6700, .GLLocationID = 7, .Amount = 500}
        Return Posted(Host.GetDistributionDetail_Depreciation(5, 6, 7, #2026-12-31#, depreciation))
    End Function

    <Fact>
    Public Sub Depreciation_PostsAccumulatedAgainstExpense()
        ' The matrix row's location is 0, yet both expected lines post at 7, the depreciation's
        ' own location.
        Matrix(ASSET_DEPR_CATEG, 1700, 0, lType1:=T_ASSET_CATEG, lID1:=61)

        Assert.Equal("1700/7=-500.00 6700/7=500.00", Post(61))
    End Sub

    <Fact>
    Public Sub Depreciation_FallsBackToTheDefaultAccountOrReports()
        ' Category 62 has no row and no default exists yet, so nothing is posted.
        Assert.Equal("", Post(62))
        Matrix(ASSET_DEPR_DEFAULT, 1710, 0)
        Assert.Equal("1710/7=-500.00 6700/7=500.00", Post(62))

        ' Only the first call reports. Once the default row exists, category 62 falls back to 1710
        ' silently.
        Assert.Equal({"Exclamation AMS_DeprDistribution_1"}, Shown())
    End Sub
End Class
