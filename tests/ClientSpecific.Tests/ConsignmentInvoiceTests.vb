' J5 consignment invoice, J6 the same split by fleet and J7 consignment credit note, all through
' GetDistributionDetail_ConsInvoice.
Public Class ConsignmentInvoiceTests
    Inherits LedgerTest

    Public Sub New()
        ' The matrix gives one sales account, 4000, at location 0, and a sales location for each
        ' of depots 1 (7) and 2 (8). Depot 3 gets no row, which
        ' Depot_WithoutSalesLocationStopsTheInvoice relies on. Tax (2200) and trade debtors (1100)
        ' sit at location 7.
        Matrix(SALES_ACC, 4000, 0)
        Matrix(SALES_LOC, 0, 7, lType1:=T_DEPOT, lID1:=1)
        Matrix(SALES_LOC, 0, 8, lType1:=T_DEPOT, lID1:=2)
        Matrix(TAX, 2200, 7)
        Matrix(TRADE_DEBTORS, 1100, 7)
        Exec("INSERT INTO TMS_Depot (ID, Code, Description) VALUES (1, 'SYD', 'Sydney'), (2, 'MEL', 'Melbourne'), (3, 'BNE', 'Brisbane')")
        ' Area 11 belongs to depot 2, so CN-3, which has no pickup or delivery depot but sender
        ' area 11, lands at location 8. Debtor 1 is in customer group 55.
        Exec("INSERT INTO TMS_Area (ID, DepotID) VALUES (11, 2)")
        Exec("INSERT INTO Debtor (ID, Code, CustomGroupID) VALUES (1, 'ACME', 55)")
        ' Each consignment's SubTotal + ExtraCharges + Tax is what its invoice line posts to
        ' debtors. For example, CN-1 gives 100 + 10 + 11 = 121. CN-4 picks up at depot 3, and CN-5
        ' claims ExtraCharges 10.
        Exec("INSERT INTO TMS_Consignment (ID, Consignment_Number, PickupDepotID, DeliveryDepotID, SenderAreaID, SubTotal, ExtraCharges, Tax) VALUES " &
             "(1, 'CN-1', 1, 2, 0, 100, 10, 11), (2, 'CN-2', 2, 0, 0, 50, 0, 5), (3, 'CN-3', 0, 0, 11, 40, 0, 4), (4, 'CN-4', 3, 0, 0, 10, 0, 1), (5, 'CN-5', 1, 0, 0, 10, 10, 1)")
        ' Only CN-1 has an extra charge row, so CN-5's ExtraCharges of 10 has no line to post and
        ' throws its invoice out of balance.
        Exec("INSERT INTO TMS_ConsignmentExtraCharge (ConsignmentID, ChargeID, GLAccountID, Total) VALUES (1, 22, 4100, 10)")
    End Sub

    Private Shared Function Invoice(ParamArray lines() As cls_FMS_InvoiceLines) As cls_FMS_InvoiceHeader
        ' The invoice's ID 9, its date and customer 1 are what the tests expect on every posted
        ' line and in messages such as "INV-9".
        Return New cls_FMS_InvoiceHeader With {.ID = 9, .InvoiceNo = "INV-9", .CustID = 1, .DateField1 = #2026-12-01#, .InvoiceLines = lines}
    End Function

    Private Shared Function Cons(ByVal lConsignmentID As Long) As cls_FMS_InvoiceLines
        ' An invoice line names its consignment in NumField1.
        Return New cls_FMS_InvoiceLines With {.NumField1 = lConsignmentID}
    End Function

    Private Shared Function Consolidated(ParamArray lines() As cls_FMS_InvoiceLines) As cls_FMS_InvoiceHeader
        Dim inv = Invoice(lines)
        inv.ConsolidateInv = DBConnector.YesNoType.Yes
        Return inv
    End Function

    Private Function Post(ByVal inv As cls_FMS_InvoiceHeader) As String
        ' Arguments 5, 6 and 7 come back as DocTypeID, JournalHeaderID and GL_PeriodID on each
        ' line, as SingleInvoice checks. Posted renders the lines as account/location=amount,
        ' which the expected strings compare against.
        Return Posted(Host.GetDistributionDetail_ConsInvoice(5, 6, 7, inv))
    End Function

    <Fact>
    Public Sub SingleInvoice_PostsSalesExtraChargesTaxAndDebtors()
        Dim inv = Invoice(Cons(1))
        inv.SubTotal = 100 : inv.TotalExtras = 10 : inv.TotalTax = 11

        Dim lines = Host.GetDistributionDetail_ConsInvoice(5, 6, 7, inv)

        ' Here the invoice is not consolidated. Debtors 121 = 100 + 10 + 11. Sales go to 4000 at
        ' depot 1's location 7, and the extra charge goes to its row's account 4100.
        Assert.Equal("1100/7=121.00 2200/7=-11.00 4000/7=-100.00 4100/7=-10.00", Posted(lines))
        Assert.Equal(0D, lines.Sum(Function(l) l.Amount))
        Assert.All(lines, Sub(l) Assert.Equal((9L, 5L, 6L, 7L, #2026-12-01#), (l.DocID, l.DocTypeID, l.JournalHeaderID, l.GL_PeriodID, l.DocDate)))
    End Sub

    <Fact>
    Public Sub ConsolidatedInvoice_SumsPerAccountAndLocationWithMinimumAndAdminFee()
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "MIN_INVOICE_LOCATION", 9)
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "ADMIN_FEE_LOCATION", 10)
        ' NumField7 3 sends the line's NumField2 to the MIN_INVOICE_LOCATION location (9), and 4
        ' sends it to the ADMIN_FEE_LOCATION location (10). Its NumField3 goes to tax and its
        ' Amount to debtors.
        Dim minimum As New cls_FMS_InvoiceLines With {.NumField7 = 3, .NumField2 = 20, .NumField3 = 2, .Amount = 22}
        Dim adminFee As New cls_FMS_InvoiceLines With {.NumField7 = 4, .NumField2 = 30, .NumField3 = 3, .Amount = 33}

        ' The debtors total is 121 (CN-1) + 55 (CN-2) + 22 + 33 = 231. Tax is 11 + 5 + 2 + 3 = 21.
        ' CN-2 picks up at depot 2, hence 4000/8.
        Assert.Equal("1100/7=231.00 2200/7=-21.00 4000/10=-30.00 4000/7=-100.00 4000/8=-50.00 4000/9=-20.00 4100/7=-10.00",
                     Post(Consolidated(Cons(1), Cons(2), minimum, adminFee)))
        ' A balanced invoice raises no message.
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub ConsolidatedInvoice_OutOfBalanceGivesNothing()
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "MIN_INVOICE_LOCATION", 9)

        ' Shown() keeps every message from both posts, so each Contains below checks one of them.
        Assert.Equal("", Post(Consolidated(Cons(2), Cons(5))))
        ' The minimum line's 20 + 2 does not match its Amount of 25, so the invoice as a whole
        ' fails with ConsignDistribution_5.
        Assert.Equal("", Post(Consolidated(Cons(2), New cls_FMS_InvoiceLines With {.NumField7 = 3, .NumField2 = 20, .NumField3 = 2, .Amount = 25})))

        Assert.Contains("Exclamation ConsignDistribution_4 CN-5, INV-9", Shown())
        Assert.Contains("Exclamation ConsignDistribution_5 INV-9", Shown())
    End Sub

    <Fact>
    Public Sub Depot_ReceivingDepotAndAreaDepotChooseTheSalesLocation()
        ' CN-3 takes depot 2 from sender area 11: 40 + 4 = 44.
        Assert.Equal("1100/7=44.00 2200/7=-4.00 4000/8=-40.00", Post(Consolidated(Cons(3))))

        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "DISTRIB_REV_RECVDEPOT")
        ' With DISTRIB_REV_RECVDEPOT set, CN-1 follows its delivery depot 2 (location 8) instead
        ' of pickup depot 1. This applies to the extra charge as well as the sales.
        Assert.Equal("1100/7=121.00 2200/7=-11.00 4000/8=-100.00 4100/8=-10.00", Post(Consolidated(Cons(1))))
    End Sub

    <Fact>
    Public Sub Depot_WithoutSalesLocationStopsTheInvoice()
        Assert.Equal("", Post(Consolidated(Cons(2), Cons(4))))
        ' Depot 3 has no sales location. The message names the depot by code and description, and
        ' nothing is posted even for CN-2.
        Assert.Equal({"Exclamation ConsignDistribution_1 BNE - Brisbane"}, Shown())
    End Sub

    <Fact>
    Public Sub TradeDebtors_ByCustomerGroupWhenItHasBothIds()
        PrefYes("DEBTOR", "TRADEDEBTOR_BY_CUSTGROUP")
        Matrix(TRADE_DEBTORS_BY_CUSTGROUP, 1110, 0, lType1:=T_CUST_GROUP, lID1:=55)
        ' The group row's location is 0, so debtors stay on the plain 1100/7.
        Assert.Equal("1100/7=55.00 2200/7=-5.00 4000/8=-50.00", Post(Consolidated(Cons(2))))

        Exec("UPDATE GL_Matrix SET LocationID = 8 WHERE AccountID = 1110")
        ' Once the group row has a location as well as its account, debtors move to 1110/8.
        Assert.Equal("1110/8=55.00 2200/7=-5.00 4000/8=-50.00", Post(Consolidated(Cons(2))))
    End Sub

    <Fact>
    Public Sub ServiceInvoice_TakesServiceTaxWhenServicesAreInstalled()
        Matrix(SERVICETAX, 2210, 7)
        Dim inv = Consolidated(Cons(2))
        inv.Type_InvCred = REC_SERVICE_INVOICE
        ' Without the SERVICES_F module the service invoice's tax still goes to 2200.
        Assert.Equal("1100/7=55.00 2200/7=-5.00 4000/8=-50.00", Post(inv))

        Exec("INSERT INTO ModulesInstalled (ModuleID) VALUES (@p0)", CLng(ICS_Enums.enumICSModules.SERVICES_F))
        Assert.Equal("1100/7=55.00 2210/7=-5.00 4000/8=-50.00", Post(inv))
    End Sub

    <Fact>
    Public Sub CreditNote_ReversesEachLineTaxAndDebtors()
        Exec("INSERT INTO TMS_CNCredit (ID, SubTotal, Tax) VALUES (31, -150, -15)")
        Exec("INSERT INTO TMS_CNCreditLine (CNCreditID, ConsignmentID, DepotID, _GLAccountID, LineTotal) VALUES (31, 1, 1, 0, -100), (31, 2, 2, 4300, -50)")

        ' NumField7 2 makes NumField1 a credit note ID (31) rather than a consignment.
        Dim lines = Host.GetDistributionDetail_ConsInvoice(5, 6, 7, Invoice(New cls_FMS_InvoiceLines With {.NumField7 = 2, .NumField1 = 31}))

        ' The signs reverse. The line without an account (_GLAccountID 0) falls back to 4000 at
        ' depot 1's location 7, and the line with 4300 uses depot 2's location 8. Debtors are
        ' -(150 + 15) = -165.
        Assert.Equal("1100/7=-165.00 2200/7=15.00 4000/7=100.00 4300/8=50.00", Posted(lines))
    End Sub
End Class

Public Class FleetSplitTests
    Inherits LedgerTest

    Public Sub New()
        PrefYes("DEBTORS_INVOICE_DISTRIBUTIONS", "DISTRIB_REV_BY_FLEET")
        Matrix(SALES_ACC, 4000, 0)
        Matrix(SALES_LOC, 0, 7, lType1:=T_DEPOT, lID1:=1)
        Matrix(TAX, 2200, 7)
        Matrix(TRADE_DEBTORS, 1100, 7)
        ' Head office takes cost centre 90 and depot 1 takes 91.
        Matrix(HEAD_OFFICE_COST_CENTRE, 0, 0, lCostCentreID:=90)
        Matrix(DEPOT_COST_CENTRE, 0, 0, lCostCentreID:=91, lType1:=T_DEPOT, lID1:=1)
        ' Charge 21 (FUEL) has pricing code FL, and charge 23 has NEW_CN_MINIMUM. Charge 22 has no
        ' TMS_ExtraCharge row.
        Exec("INSERT INTO Param (ID, Param, Code) VALUES (601, 'PRICING_CODE', 'FL'), (602, 'PRICING_CODE', 'NEW_CN_MINIMUM')")
        Exec("INSERT INTO TMS_ExtraCharge (ID, Code, PricingCodePID) VALUES (21, 'FUEL', 601), (23, 'NCMIN', 602)")
        Exec("INSERT INTO TMS_Depot (ID, Code, Description) VALUES (1, 'SYD', 'Sydney')")
        Exec("INSERT INTO Debtor (ID, Code) VALUES (1, 'ACME')")
        Exec("INSERT INTO FMS_Account (ID, AccountNo) VALUES (40, 'SALES'), (41, 'HANDLING'), (42, 'FUEL')")
        Exec("INSERT INTO FMS_GL_CostCentre (ID, Code) VALUES (81, 'TRUCK1'), (82, 'TRUCK2'), (90, 'HO'), (91, 'SYD')")
        ' Each row maps an account plus a cost centre to the ledger ID in the expected strings.
        ' For example, sales (40) with cost centre 81 becomes 4081. Handling (41) has no row for
        ' 81.
        Exec("INSERT INTO FMS_GL_Account (ID, AccountID, CostCentreID) VALUES (4000, 40, 0), (4090, 40, 90), (4091, 40, 91), (4081, 40, 81), (4082, 40, 82), " &
             "(4200, 42, 0), (4291, 42, 91), (4281, 42, 81), (4282, 42, 82), (4100, 41, 0), (4190, 41, 90), (4182, 41, 82)")
        Exec("INSERT INTO TMS_Consignment (ID, Consignment_Number, PickupDepotID, SubTotal, ExtraCharges, Tax) VALUES (1, 'CN-1', 1, 1000, 350, 100)")
        ' The 50 on charge 23 is the minimum that joins the base of 1000. The 200 on charge 21 is
        ' the fuel levy, and the 100 on charge 22 is handling on 4100.
        Exec("INSERT INTO TMS_ConsignmentExtraCharge (ConsignmentID, ChargeID, GLAccountID, Total) VALUES (1, 23, 0, 50), (1, 21, 4200, 200), (1, 22, 4100, 100)")
        Exec("INSERT INTO Fleet (ID, FleetNo, RegistrationNo, GL_CostCentreID) VALUES (1, 'T1', 'REG1', 81), (2, 'T2', 'REG2', 82)")
        Exec("INSERT INTO RouteHeader (ID, TotalKm) VALUES (1, 100), (2, 300)")
        ' Manifest 1 has no truck and reaches fleet 1 through TMS_ManifestFleet on route 1 (100
        ' km). Manifest 2 carries truck 2 on route 2 (300 km). Both manifests list CN-1.
        Exec("INSERT INTO TMS_Manifest (ID, TruckID, RouteCodeID) VALUES (1, 0, 1), (2, 2, 2)")
        Exec("INSERT INTO TMS_ManifestFleet (ManifestID, FleetID) VALUES (1, 1)")
        Exec("INSERT INTO TMS_ManifestLine (ManifestID, ConsignmentID) VALUES (1, 1), (2, 1)")
    End Sub

    Private Function Post(Optional ByVal eConsolidate As DBConnector.YesNoType = DBConnector.YesNoType.Yes) As String
        Dim inv As New cls_FMS_InvoiceHeader With {.ID = 9, .InvoiceNo = "INV-9", .CustID = 1, .ConsolidateInv = eConsolidate,
            .InvoiceLines = {New cls_FMS_InvoiceLines With {.NumField1 = 1}}}
        Return Posted(Host.GetDistributionDetail_ConsInvoice(5, 6, 7, inv))
    End Function

    <Fact>
    Public Sub FleetSplit_SharesSalesFuelLevyAndChargesByCostCentre()
        ' Base 1000 + 50 minimum: depot 4% 42, office 30% 315, and 22% for each of fleet 1 and,
        ' on the longer route, twice fleet 2. Fuel levy 200: 1% to the depot, 33% a fleet entry.
        ' Handling 100: 30 to head office, 70 to the last fleet. An invoice that is not
        ' consolidated posts the same lines, tax and debtors included.
        Dim sExpected = "1100/7=1450.00 2200/7=-100.00 4081/7=-231.00 4082/7=-462.00 4090/7=-315.00 4091/7=-42.00 " &
                        "4182/7=-70.00 4190/7=-30.00 4281/7=-66.00 4282/7=-132.00 4291/7=-2.00"
        Assert.Equal(sExpected, Post())
        Assert.Equal(sExpected, Post(DBConnector.YesNoType.No))
        Assert.Empty(Shown())
    End Sub

    <Fact>
    Public Sub FleetSplit_UsesTheSetPercentages()
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "FLEET_DISTRIB_DEPOT_PERC", 10)
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "FLEET_DISTRIB_OFFICE_PERC", 60)
        Pref("DEBTORS_INVOICE_DISTRIBUTIONS", "FLEET_DISTRIB_DEPOT_FUEL_LEVY_PERC", 40)

        ' The base of 1050 splits into depot 10% = 105 and office 60% = 630. The remaining 315
        ' goes 105 and 210 to the fleets. Fuel splits 40% = 80 to the depot, with 40 and 80 to the
        ' fleets. Handling splits 60 to head office and 40 to fleet 2.
        Assert.Equal("1100/7=1450.00 2200/7=-100.00 4081/7=-105.00 4082/7=-210.00 4090/7=-630.00 4091/7=-105.00 " &
                     "4182/7=-40.00 4190/7=-60.00 4281/7=-40.00 4282/7=-80.00 4291/7=-80.00", Post())
    End Sub

    <Fact>
    Public Sub FleetSplit_MissingCostCentresAndAccountsStopTheInvoice()
        Exec("DELETE FROM FMS_GL_Account WHERE ID = 4182")
        ' Once 4182 is gone, handling has no account for truck 2's cost centre 82.
        Assert.Equal("", Post())
        Exec("UPDATE Fleet SET GL_CostCentreID = 0 WHERE ID = 2")
        ' Fleet 2 without a cost centre is reported by fleet and registration number.
        Assert.Equal("", Post())
        Exec("DELETE FROM GL_Matrix WHERE GL_MatrixCodeID = @p0", DEPOT_COST_CENTRE)
        ' Without the depot cost centre row, depot SYD is reported. Each post adds one message to
        ' Shown().
        Assert.Equal("", Post())

        Assert.Equal({"Exclamation GLAccountNotFound HANDLING, TRUCK2", "Exclamation ConsignDistribution_6 T2, REG2", "Exclamation ConsignDistribution_7 SYD"}, Shown())
    End Sub
End Class
