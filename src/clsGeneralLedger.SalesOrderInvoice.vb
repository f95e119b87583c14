' Builds the general-ledger distribution lines for a sales order invoice. It first resolves GL
' accounts from client preferences, account matrices, the customer group and the warehouse. It
' then adds signed amounts per account into a dictionary and turns each entry into a distribution
' detail. Sales, extra charges and tax are accumulated as negative amounts and trade debtors as
' the positive invoice total, while freight, COGS and labour are posted as pairs that cancel each
' other. Several preference flags are class fields that start Uninitialised, are read on the first
' call and are reused on later calls. Every failed lookup jumps to myExit, so the caller gets an
' empty array, and the final lines are kept only when they sum to zero.
Imports DBConnector
Imports DBStructure

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

    ''' <summary>
    ''' Returns one distribution detail per distinct key built below, or a zero-length array when
    ''' any account lookup, setup check or balance check fails.
    ''' </summary>
    Public Overrides Function GetDistributionDetail_SalesOrderInvoice(lDocTypeID As Long, lJournalHeaderID As Long, lGL_PeriodID As Long, typInvDetail As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail()

        Dim lDebtor_TaxGLAccountID, lDebtor_TaxGLLocationID, lDebtorCostCentreID As Long
        Dim lSales_COGSFreightGLAccountID, lSales_COGSFreightGLLocationID As Long
        Dim lFreightProvisionGLAccountID, lFreightProvisionGLLocationID As Long
        Dim lTradeDebtors_GLAccountID, lTradeDebtors_GLLocationID As Long
        Dim lTradeDebtors_GLAccountID_CustGroup, lTradeDebtors_GLLocationID_CustGroup As Long
        Dim lGLAccountID As Long
        Dim lStockSalesAccount, lCustGroupSalesAccount As Long
        Dim lSalesDiscGLAccount, lSalesDiscGLLocation, lSalesECDiscGLAccount, lSalesECDiscGLLocation As Long
        ' Filled only in the final loop, so every early jump to myExit before that returns the
        ' zero-length array set at the start of the Try.
        Dim tDistDetail() As cls_FMS_DistributionDetail = Nothing
        Dim decOnCostFreightTotal As Decimal
        Dim strDistLineID As String
        Dim iDistributionMethod As Long
        Dim eSalesDistMethod As eSalesInvoiceDistMethod
        Dim bActivateProductType_Distrib As Boolean
        Dim lTradeDebtors_GLAccountID_Use As Long
        Dim lTradeDebtors_GLLocationID_Use As Long
        Dim nCustomerGroupID As Long
        Dim strMsg As String
        Dim lGLAccountID_COGS As Long
        Dim lGLAccountID_RAW As Long
        Dim lGLAccountID_COGS_LABOUR As Long
        Dim lGLAccountID_COGS_LABOUR_VARIANCE As Long
        Dim lSO_OrderType_Id As Long
        Dim lCustomerGroupID As Long
        Dim lCustomerGroup As Long

        Try
            ' A zero-length array rather than Nothing, so callers can read Length on every return
            ' path.
            ReDim tDistDetail(-1)

            Initialise()

            ' Keys are "PREFIX.account.location", with a fourth ".currency" part on trade debtors
            ' only. Each key's value is the running signed total for that line. The prefix keeps
            ' lines apart even when they share an account and location: "SERVICES.500.3" and
            ' "SALES_COGS.500.3" become two separate details.
            Dim dicDistDetail As New Dictionary(Of String, Decimal)
            Dim rsExtraChargeGLAccount As DataSet = Nothing
            Dim strParams As String = ""
            Dim typDefaultValueVar As New clsDefaultValueVar(gtypConnection, "SALES_ORDER")
            Dim lGLAccountID_by_ProdType As Long = -1
            Dim tDebtorDefaults As New clsDefaultValueVar(gtypConnection, "DEBTOR")
            Dim bCOGSMatricesSet As Boolean = False
            Dim bLabourMatricesSet As Boolean = False
            Dim tSalesOrder As New cls_SalesOrder
            Dim decAmount As Decimal
            Dim iCnt As Integer
            Dim rsProducts As DataSet
            Dim decSOLineAmount_All_Rate As Decimal
            Dim decSOLineDisc_All_Rate As Decimal
            Dim bForeignCurrencyAndRates As Boolean
            Dim decCostPrice As Decimal
            Dim lWhseLocationID As Long
            Dim typWarehouse As cls_WMS_Warehouse
            Dim sKeyArr() As String
            Dim decLabourAmount As Decimal
            Dim decQtySOHq As Decimal
            Dim strKeyDist As String
            Dim lNewCurrencyID As Long
            Dim decTotalDistDetail As Decimal

            ' The sales order whose ID is in NumField1 supplies the order type, currency and
            ' exchange rate used throughout.
            tSalesOrder = clsSalesOrder.GetSalesOrder(typInvDetail.NumField1, gtypConnection, True)

            lSO_OrderType_Id = tSalesOrder.OrderTypeID

            ' Created lazily and kept in the field, so later calls reuse the same preference
            ' object.
            If _typClientPref_SalesOrder Is Nothing Then _typClientPref_SalesOrder = New clsDefaultValueVar(gtypConnection, "SALES_ORDER")

            ' COGS postings need both the COGS and raw stock matrices. Labour postings also need
            ' both labour matrices, so bLabourMatricesSet can only be True when bCOGSMatricesSet
            ' is.
            If _lSalesCogsMatrixID > 0 And _lSalesRawStockMatrixID > 0 Then bCOGSMatricesSet = True
            If bCOGSMatricesSet = True And _lSalesLabourMatrixID > 0 And _lSalesLabourVarianceMatrixID > 0 Then bLabourMatricesSet = True

            ' Read once per instance. _lRoundingChargeID is set only when rounding goes to sales,
            ' and it is compared only when the flag is Yes.
            If _ynDistrRoundingToSales = YesNoType.Uninitialised Then
                Dim typPos As New clsDefaultValueVar(gtypConnection, "POS")
                Dim iDistRoundingToSales = typPos.GetValue_DefaultValue("DIST_ROUDING_SALES")
                If iDistRoundingToSales = clsYesNoVar.Yes(gtypConnection) Then
                    _ynDistrRoundingToSales = YesNoType.Yes
                    _lRoundingChargeID = typPos.GetValue_DefaultValue("GLACCOUNT_ROUNDING")
                Else
                    _ynDistrRoundingToSales = YesNoType.No
                End If
            End If

            ' Get the override product type distribution flag from Client Pref
            bActivateProductType_Distrib = (_typClientPref_DebtorInvDist.GetValue_DefaultValue("OVR_PRODTYPE_DISTRIBUTION") = clsYesNoVar.Yes(gtypConnection))

            ' Cached like the rounding flag. Any value other than the Yes code counts as No.
            If _ynDistrDiscount = YesNoType.Uninitialised Then
                iDistributionMethod = _typClientPref_DebtorInvDist.GetValue_DefaultValue("DISTRIB_DISCOUNT")
                If iDistributionMethod = clsYesNoVar.Yes(gtypConnection) Then
                    _ynDistrDiscount = YesNoType.Yes
                Else
                    _ynDistrDiscount = YesNoType.No
                End If
            End If

            ' Only looked up when discount distribution is on, so with discounts off this flag can
            ' stay Uninitialised and the check further down does not fire.
            If _ynDistrDiscountByCustGroup = YesNoType.Uninitialised And _ynDistrDiscount = YesNoType.Yes Then
                iDistributionMethod = New clsDefaultValueVar(gtypConnection, "CASH_RECEIPTS").GetValue_DefaultValue("DISTRIB_DISCOUNT_BY_CUSTGROUP")
                If iDistributionMethod = clsYesNoVar.Yes(gtypConnection) Then
                    _ynDistrDiscountByCustGroup = YesNoType.Yes
                Else
                    _ynDistrDiscountByCustGroup = YesNoType.No
                End If
            End If

            ' When discounts go by customer group, the discount account is left unset here and is
            ' fetched from the group in the SalesOrderCustGroup branch below.
            If _ynDistrDiscount = YesNoType.Yes Then
                If _ynDistrDiscountByCustGroup = YesNoType.No Then
                    If SetSalesDiscount_GLAccountID(lSalesDiscGLAccount, lSalesDiscGLLocation) = False Then
                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_12", MsgBoxStyle.Exclamation)
                        GoTo myExit
                    End If
                End If

                ' The preference is stored as a code, so Val turns it into a number before
                ' comparing it with the Yes code.
                If _ynExtraChargeDiscount = YesNoType.Uninitialised Then
                    iDistributionMethod = Val(_typClientPref_SalesOrder.GetValue("EXTRACHARGE_DISCOUNTS", clsDefaultValueVar.EnumReturnValue.Code))
                    If iDistributionMethod = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ManageParameters.ReturnTypes.Code) Then
                        _ynExtraChargeDiscount = YesNoType.Yes
                    Else
                        _ynExtraChargeDiscount = YesNoType.No
                    End If
                End If

                ' Only needed when extra charge discounts are split out; otherwise
                ' lSalesECDiscGLAccount stays 0 and is never used in a key.
                If _ynExtraChargeDiscount = YesNoType.Yes Then
                    If SetSalesECDiscount_GLAccountID(lSalesECDiscGLAccount, lSalesECDiscGLLocation) = False Then
                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_13", MsgBoxStyle.Exclamation)
                        GoTo myExit
                    End If
                End If

            End If

            ' Set only when the order has a currency that differs from the company's operating
            ' currency. A currency ID of 0 means home currency.
            If tSalesOrder.CurrencyID > 0 And tSalesOrder.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then
                bForeignCurrencyAndRates = True
            End If

            ' Get the distribution method
            iDistributionMethod = Val(typDefaultValueVar.GetValue("DISTRIBUTION_METHOD", 1))

            ' A stored method of 0 selects SalesOrderDefault directly. Any other value is looked
            ' up by code in the SALES_DIST_METHOD parameters to get the enum value.
            If iDistributionMethod = 0 Then
                eSalesDistMethod = eSalesInvoiceDistMethod.SalesOrderDefault
            Else
                eSalesDistMethod = Val(gprmParam.GetParamID("SALES_DIST_METHOD", ManageParameters.SearchParam_Types.Code, iDistributionMethod, ManageParameters.SearchParam_SortByTypes.ID))
            End If

            ' With this method, one stock sales account is used for every product line and for the
            ' rounding charge.
            If eSalesDistMethod = eSalesInvoiceDistMethod.DefaultGLAccount Then
                ' From Default GL Account
                If SetStockSalesAccount(lStockSalesAccount) = False Then
                    GoTo myExit
                End If
            ElseIf eSalesDistMethod = eSalesInvoiceDistMethod.SalesOrderCustGroup Then
                ' Get the GL Account from the linked Customer Group
                strMsg = ""

                ' A negative value means an error (which would have already gone through the error handler).
                nCustomerGroupID = GetCustomerGroupID(typInvDetail.CustID)

                ' GetCustomerGroupID has already reported its own error when it returns a negative
                ' value, so the method exits here without another message.
                If (nCustomerGroupID < 0) Then
                    GoTo myExit
                End If

                lCustGroupSalesAccount = GetCustomerGroupSalesAccount(nCustomerGroupID)

                ' An account of 0 means the group has none. The group's name is fetched so the
                ' message can say which group needs setting up.
                If (lCustGroupSalesAccount = 0) Then

                    strMsg = gprmParam.GetParamID("CUSTOMER_GROUP", ManageParameters.SearchParam_Types.Code, nCustomerGroupID, ManageParameters.SearchParam_SortByTypes.Name)

                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_9", MsgBoxStyle.Exclamation, New String() {strMsg})

                    GoTo myExit
                End If

                ' Both flags must be Yes. This is the only place where the sales discount account
                ' is filled when discounts go by customer group.
                If _ynDistrDiscount = YesNoType.Yes And _ynDistrDiscountByCustGroup = YesNoType.Yes Then

                    ' Get the Sales Discount GL Account from the linked Customer Group
                    If Not GetCustomerGroupDiscountAccount(nCustomerGroupID, lSalesDiscGLAccount, lSalesDiscGLLocation) Then
                        strMsg = gprmParam.GetParamID("CUSTOMER_GROUP", ManageParameters.SearchParam_Types.Code, nCustomerGroupID, ManageParameters.SearchParam_SortByTypes.Name)

                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_10", MsgBoxStyle.Exclamation, New String() {strMsg})

                        GoTo myExit
                    End If
                End If

            End If

            ' Discount by customer group only has an account source under the customer group
            ' method, so any other method with that flag on is rejected.
            If eSalesDistMethod <> eSalesInvoiceDistMethod.SalesOrderCustGroup And _ynDistrDiscountByCustGroup = YesNoType.Yes Then
                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_11", MsgBoxStyle.Exclamation)
                GoTo myExit
            End If

            ' Get Tax GL Account
            If SetTax_GLAccountID_GLLocationID(lDebtor_TaxGLAccountID, lDebtor_TaxGLLocationID) = False Then GoTo myExit

            'Get Trade Debtors GL Account
            If SetTradeDebtors_GLAccountID_GLLocationID(lTradeDebtors_GLAccountID, lTradeDebtors_GLLocationID) = False Then GoTo myExit

            ' Get Trade Debtors By Customer Group GL Account
            If Val(tDebtorDefaults.GetValue("TRADEDEBTOR_BY_CUSTGROUP", 1)) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ManageParameters.ReturnTypes.Code) Then
                ' Reads the debtor to get its customer group, which selects the group-specific
                ' trade debtors account.
                lCustomerGroup = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID

                SetTradeDebtors_ByCustGroup(lCustomerGroup, lTradeDebtors_GLAccountID_CustGroup, lTradeDebtors_GLLocationID_CustGroup)

                ' The group account replaces the default only when both its account and location
                ' are positive; otherwise the default trade debtors pair is used.
                If lTradeDebtors_GLAccountID_CustGroup > 0 And lTradeDebtors_GLLocationID_CustGroup > 0 Then
                    lTradeDebtors_GLAccountID_Use = lTradeDebtors_GLAccountID_CustGroup
                    lTradeDebtors_GLLocationID_Use = lTradeDebtors_GLLocationID_CustGroup
                Else
                    lTradeDebtors_GLAccountID_Use = lTradeDebtors_GLAccountID
                    lTradeDebtors_GLLocationID_Use = lTradeDebtors_GLLocationID
                End If
            Else
                lTradeDebtors_GLAccountID_Use = lTradeDebtors_GLAccountID
                lTradeDebtors_GLLocationID_Use = lTradeDebtors_GLLocationID
            End If

            ' Get the Cost Centre of the Customer
            ' We will NOT get the Cost Centre from the Supplier, regardless of the client pref.
            lDebtorCostCentreID = GetCustomerCostCentre(typInvDetail.CustID)

            ' NumField3 holds the warehouse, NumField1 the sales order and DateField1 the date
            ' used for product lookups and distribution dates.
            With typInvDetail

                ' This function gets the GL Location ID from the Warehouse
                lWhseLocationID = GetWarehouseLocationID(.NumField3)
                ' Every sales, COGS and labour key uses this location, so a warehouse without a GL
                ' location stops the whole invoice.
                If lWhseLocationID = 0 Then
                    typWarehouse = clsWarehouse.GetWarehouse(gtypConnection, .NumField3, False, False)
                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_4", MsgBoxStyle.Exclamation, New String() {typWarehouse.Description, .TextField1, typInvDetail.InvoiceNo})
                    ReDim tDistDetail(-1)
                    GoTo myExit
                End If

                ' Get the set of extra charge GL Accounts associated with the Sales Order
                rsExtraChargeGLAccount = GetExtraChargeGLAccounts(.NumField1, lDebtorCostCentreID, decOnCostFreightTotal, bForeignCurrencyAndRates)

                ' Nothing signals a failure. An empty result still allows the loop below to run
                ' zero times.
                If rsExtraChargeGLAccount Is Nothing Then
                    ' error occurred in GetExtraChargeGLAccounts
                    GoTo myExit
                End If


                ' decOnCostFreightTotal stays zero unless GetExtraChargeGLAccounts sets it. The
                ' freight accounts are looked up only when there is freight to post, so a missing
                ' freight account stops only invoices that carry freight.
                If decOnCostFreightTotal <> CDec(0.0) Then
                    ' set sales freight charge to GL account/location

                    If Not Set_GLAccountID_GLLocationID(_lCOGSSalesFreightAccountMatrixID, lSales_COGSFreightGLAccountID, lSales_COGSFreightGLLocationID) Then
                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_5", MsgBoxStyle.Exclamation, New String() {"COGS Sales Freight"})
                        GoTo myExit
                    End If

                    ' set Provision Freight account (where included in autopurch. SO - ie. not provided by client)

                    If Not Set_GLAccountID_GLLocationID(_lSalesFreightProvisionAccountMatrixID, lFreightProvisionGLAccountID, lFreightProvisionGLLocationID) Then
                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_5", MsgBoxStyle.Exclamation, New String() {"Freight Cost Provision"})
                        GoTo myExit
                    End If

                    ' Distribution Detail Array Construct (ONCOST_FREIGHT)
                    strDistLineID = "ONCOST_FREIGHT" & "." & lSales_COGSFreightGLAccountID & "." & lSales_COGSFreightGLLocationID

                    ' Add-then-accumulate pattern used for every key: the entry is created at 0 on
                    ' first use so several sources can add into the same line.
                    If Not dicDistDetail.ContainsKey(strDistLineID) Then
                        dicDistDetail.Add(strDistLineID, 0)
                    End If

                    decAmount = dicDistDetail.Item(strDistLineID)
                    decAmount = decAmount + decOnCostFreightTotal
                    dicDistDetail.Item(strDistLineID) = decAmount

                    ' The provision is credited by the same amount the COGS freight account was
                    ' debited. If both matrices return the same account and location, the two
                    ' amounts land on one key and cancel to zero.
                    strDistLineID = "ONCOST_FREIGHT" & "." & lFreightProvisionGLAccountID & "." & lFreightProvisionGLLocationID
                    If Not dicDistDetail.ContainsKey(strDistLineID) Then
                        dicDistDetail.Add(strDistLineID, 0)
                    End If

                    decAmount = dicDistDetail.Item(strDistLineID)
                    decAmount = decAmount + decOnCostFreightTotal * -1
                    dicDistDetail.Item(strDistLineID) = decAmount

                End If

                ' can now process all other extra charges & linked GL Accounts
                ' if a discount has been applied to the extra charges the a distribution line will be required
                ' for both goods and services (for the sales and discount allowed accounts).  Note that the
                '  Discount on charges will reference the (Service) Sales Discount account
                '  thw Sales Discount account is 'Services' domain, with no Location reference 
                For iCnt = 0 To rsExtraChargeGLAccount.Tables(0).Rows.Count - 1
                    ' Each row is one extra charge on the order, with its ChargeID, GLAccountID,
                    ' ChargeTotal and DiscAmount.
                    With rsExtraChargeGLAccount.Tables(0).Rows(iCnt)
                        ' The rounding charge is moved from its own account to the sales account
                        ' of the active method. SalesOrderDefault has no single sales account, so
                        ' that method aborts here.
                        If _ynDistrRoundingToSales = YesNoType.Yes And Val(.Item("ChargeID")) = _lRoundingChargeID Then
                            Select Case eSalesDistMethod
                                Case eSalesInvoiceDistMethod.DefaultGLAccount
                                    lGLAccountID = lStockSalesAccount
                                Case eSalesInvoiceDistMethod.SalesOrderCustGroup
                                    lGLAccountID = lCustGroupSalesAccount
                                Case Else
                                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_8", MsgBoxStyle.Exclamation)
                                    ReDim tDistDetail(-1)
                                    GoTo myExit
                            End Select
                        Else
                            ' Any other charge posts to the GL account linked to the charge
                            ' itself.
                            lGLAccountID = .Item("GLAccountID")
                        End If
                        ' distribution detail array construct
                        strDistLineID = "SERVICES" & "." & lGLAccountID & "." & lWhseLocationID

                        ' With discount distribution and extra charge discounts on, the charge
                        ' account is credited the full ChargeTotal and the extra charge discount
                        ' account is debited DiscAmount; otherwise only the net is credited. For
                        ' example, total 100 with discount 10 gives -100 and +10, or -90 alone.
                        If _ynDistrDiscount = YesNoType.Yes And _ynExtraChargeDiscount = YesNoType.Yes And Val(.Item("DiscAmount")) <> 0 Then

                            ' Full charge credited here; the discount is posted separately just
                            ' below.
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            decAmount = dicDistDetail.Item(strDistLineID)
                            decAmount = decAmount + CDec(.Item("ChargeTotal")) * -1
                            dicDistDetail.Item(strDistLineID) = decAmount

                            ' The extra charge discount key uses that account's own location
                            ' rather than the warehouse location.
                            strDistLineID = "SERVICES" & "." & lSalesECDiscGLAccount & "." & lSalesECDiscGLLocation

                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            decAmount = dicDistDetail.Item(strDistLineID)
                            decAmount = decAmount + CDec(.Item("DiscAmount"))
                            dicDistDetail.Item(strDistLineID) = decAmount

                        Else
                            ' excluding any discounts
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            decAmount = dicDistDetail.Item(strDistLineID)
                            ' With discount splitting off, a charge with no discount is credited
                            ' its full ChargeTotal because DiscAmount is 0.
                            decAmount = decAmount + (CDec(.Item("ChargeTotal")) - CDec(.Item("DiscAmount"))) * -1
                            dicDistDetail.Item(strDistLineID) = decAmount
                        End If

                    End With
                Next iCnt

                ' Sales Order Lines
                rsProducts = GetSalesOrderProductTypes(.NumField1, .DateField1)

                ' An invoice whose order yields no product rows is treated as an error, reported
                ' with the connector's last exception.
                If gdbcConnector.DatasetIsEmpty(rsProducts) = True Then
                    gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ReDim tDistDetail(-1)
                    GoTo myExit
                End If

                ' Only SalesOrderDefault with the product type override on searches for one
                ' account to use for all lines.
                If eSalesDistMethod = eSalesInvoiceDistMethod.SalesOrderDefault Then
                    If bActivateProductType_Distrib = True Then
                        For iCnt = 0 To rsProducts.Tables(0).Rows.Count - 1
                            With rsProducts.Tables(0).Rows(iCnt)
                                ' The first product row whose type has a non-zero FlagField2
                                ' decides the account. A result of 0 or less leaves per-line
                                ' lookup in force below.
                                If clsProduct_Cached.GetProductType(.Item("ProductTypeID"), gtypConnection).FlagField2 <> 0 Then

                                    lGLAccountID_by_ProdType = GetSalesProductTypeSOTypeAccount(_lSalesProductTypeCodeMatrixID, .Item("ProductTypeID"), lSO_OrderType_Id, GetCustomerGroupID(typInvDetail.CustID))

                                    ' Stops at the first matching row, so later rows with the flag
                                    ' never change the chosen account.
                                    Exit For
                                End If

                            End With
                        Next iCnt
                    End If
                End If

                ' Each row is one sales order line with its product type, amounts, shipped
                ' quantity, cost and labour cost.
                For iCnt = 0 To rsProducts.Tables(0).Rows.Count - 1

                    ' Reset before each row; the error messages below add SO type and customer
                    ' group text only when these are True.
                    _bSOTypeUsed = False
                    _bCustGroupUsed = False

                    With rsProducts.Tables(0).Rows(iCnt)

                        ' Get the Sales Account GL Account
                        If eSalesDistMethod = eSalesInvoiceDistMethod.DefaultGLAccount Then
                            lGLAccountID = lStockSalesAccount
                        ElseIf eSalesDistMethod = eSalesInvoiceDistMethod.SalesOrderCustGroup Then
                            lGLAccountID = lCustGroupSalesAccount
                        Else
                            ' A positive override account from the search above wins for every
                            ' line.
                            If (lGLAccountID_by_ProdType > 0) Then
                                ' We already have the account if we are using SOtype account.
                                lGLAccountID = lGLAccountID_by_ProdType
                            Else
                                lGLAccountID = GetSalesProductTypeSOTypeAccount(_lSalesProductTypeCodeMatrixID, .Item("ProductTypeID"), lSO_OrderType_Id, GetCustomerGroupID(typInvDetail.CustID))

                                ' A lookup with the customer group that returns 0 is retried with
                                ' group 0 to find a matrix entry that does not depend on the
                                ' group.
                                If (lGLAccountID = 0) Then
                                    ' Look for a match with no customer group.
                                    lGLAccountID = GetSalesProductTypeSOTypeAccount(_lSalesProductTypeCodeMatrixID, .Item("ProductTypeID"), lSO_OrderType_Id, 0)
                                End If
                            End If
                        End If

                        ' No sales account for this line aborts the invoice. The message names the
                        ' product type, plus the SO type and customer group when those took part
                        ' in the lookup.
                        If lGLAccountID = 0 Then
                            ' Get description of matrix parameter
                            strParams = ""
                            strParams = gprmParam.GetParamID("PRODUCT_TYPE", ManageParameters.SearchParam_Types.Code, .Item("ProductTypeID"), ManageParameters.SearchParam_SortByTypes.Name)
                            If _bSOTypeUsed = True Then
                                strParams = strParams & " SOType:" & gprmParam.GetParamID(sMATRIX_TABLE_SALES_ORDER_TYPE, ManageParameters.SearchParam_Types.Code, tSalesOrder.OrderTypeID, ManageParameters.SearchParam_SortByTypes.Name)
                            End If
                            ' Get Debtor Customer Group
                            If _bCustGroupUsed = True Then
                                lCustomerGroupID = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID
                                strParams = strParams & " CustGroup:" & gprmParam.GetParamID("CUSTOMER_GROUP", ManageParameters.SearchParam_Types.Code, lCustomerGroupID, ManageParameters.SearchParam_SortByTypes.Name)
                            End If
                            gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_6", MsgBoxStyle.Exclamation, New String() {strParams})
                            ReDim tDistDetail(-1)
                            GoTo myExit
                        End If

                        strDistLineID = "SERVICES" & "." & lGLAccountID & "." & lWhseLocationID

                        ' For foreign orders the local line extension is used directly. The
                        ' discount is divided by the exchange rate, so discount 20 at rate 2
                        ' becomes 10 before rounding.
                        If bForeignCurrencyAndRates Then
                            decSOLineAmount_All_Rate = CDec(.Item("LocalLineExtension"))
                            decSOLineDisc_All_Rate = gcmlFunction.RoundNumber(CDec(.Item("DiscountAmount")) / tSalesOrder.ExchangeRate, -1)
                        Else
                            decSOLineAmount_All_Rate = CDec(.Item("LineExtension"))
                            decSOLineDisc_All_Rate = CDec(.Item("DiscountAmount"))
                        End If

                        ' Discount
                        If _ynDistrDiscount = YesNoType.Yes And CDec(.Item("DiscountAmount")) <> 0 Then

                            ' Same key as the sales account, so several lines on the same account
                            ' and location add together.
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then dicDistDetail.Add(strDistLineID, 0)

                            decAmount = dicDistDetail.Item(strDistLineID)

                            ' The sales account is credited gross. Line amount 90 with discount 10
                            ' gives -100 here and +10 on the discount account, a net credit of 90.
                            decAmount = decAmount + (decSOLineAmount_All_Rate + decSOLineDisc_All_Rate) * -1

                            dicDistDetail.Item(strDistLineID) = decAmount

                            ' The discount key uses the discount account's own location, not the
                            ' warehouse location.
                            strDistLineID = "SERVICES" & "." & lSalesDiscGLAccount & "." & lSalesDiscGLLocation

                            If Not dicDistDetail.ContainsKey(strDistLineID) Then dicDistDetail.Add(strDistLineID, 0)

                            decAmount = dicDistDetail.Item(strDistLineID)

                            decAmount = decAmount + decSOLineDisc_All_Rate

                            dicDistDetail.Item(strDistLineID) = decAmount

                        Else
                            ' Without discount splitting, or when the line has no discount, only
                            ' the line amount is credited.
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then dicDistDetail.Add(strDistLineID, 0)

                            decAmount = dicDistDetail.Item(strDistLineID)

                            decAmount = decAmount + (decSOLineAmount_All_Rate) * -1

                            dicDistDetail.Item(strDistLineID) = decAmount
                        End If

                        ' Cost is based on the quantity shipped, so an unshipped line has zero
                        ' cost and skips the COGS postings.
                        decQtySOHq = CDec(.Item("SOHQtyShipped"))

                        decCostPrice = CDec(.Item("CostPrice"))
                        decCostPrice = decCostPrice * decQtySOHq
                        ' Example: cost 2.50 times 4 shipped gives 10.00, rounded to two places.
                        decCostPrice = gcmlFunction.RoundNumber(decCostPrice, 2)

                        ' Labour is taken out of the cost only when all four matrices are set.
                        ' Otherwise the full cost goes to COGS and raw stock.
                        If bLabourMatricesSet Then
                            'Calculate the cost price by removing the labour element
                            decLabourAmount = CDec(.Item("LabourCost"))
                            decLabourAmount = decLabourAmount * decQtySOHq

                            decLabourAmount = gcmlFunction.RoundNumber(decLabourAmount, 2)

                            ' Continuing the example, labour 0.50 times 4 is 2.00, leaving 8.00
                            ' for COGS and raw stock.
                            decCostPrice = decCostPrice - decLabourAmount

                        End If

                        ' COGS and raw stock are looked up per line with the order type and
                        ' customer group, and both must resolve before anything is posted.
                        If decCostPrice <> 0 And bCOGSMatricesSet Then
                            lGLAccountID_COGS = GetSalesProductTypeSOTypeAccount(_lSalesCogsMatrixID, .Item("ProductTypeID"), tSalesOrder.OrderTypeID, GetCustomerGroupID(typInvDetail.CustID))
                            lGLAccountID_RAW = GetSalesProductTypeSOTypeAccount(_lSalesRawStockMatrixID, .Item("ProductTypeID"), tSalesOrder.OrderTypeID, GetCustomerGroupID(typInvDetail.CustID))

                            ' The message lists which of the two matrices had no account in
                            ' parentheses after the product type text.
                            If lGLAccountID_COGS = 0 Or lGLAccountID_RAW = 0 Then
                                strParams = ""
                                strParams = gprmParam.GetParamID("PRODUCT_TYPE", ManageParameters.SearchParam_Types.Code, .Item("ProductTypeID"), ManageParameters.SearchParam_SortByTypes.Name)
                                If _bSOTypeUsed = True Then
                                    strParams = strParams & " SOType:" & gprmParam.GetParamID(sMATRIX_TABLE_SALES_ORDER_TYPE, ManageParameters.SearchParam_Types.Code, tSalesOrder.OrderTypeID, ManageParameters.SearchParam_SortByTypes.Name)
                                End If

                                If _bCustGroupUsed = True Then
                                    ' Get Debtor Customer Group
                                    lCustomerGroup = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID
                                    strParams = strParams & " CustGroup:" & gprmParam.GetParamID("CUSTOMER_GROUP", ManageParameters.SearchParam_Types.Code, lCustomerGroup, ManageParameters.SearchParam_SortByTypes.Name)
                                End If

                                strParams = strParams & "("

                                If lGLAccountID_COGS = 0 Then
                                    strParams = strParams & "SALES_COGS "
                                End If

                                If lGLAccountID_RAW = 0 Then
                                    strParams = strParams & "SALES_COGS_RAW"
                                End If

                                strParams = strParams & ")"

                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_6", MsgBoxStyle.Exclamation, New String() {strParams})
                                ReDim tDistDetail(-1)
                                GoTo myExit
                            End If

                            ' COGS is debited and raw stock credited by the same amount, so this
                            ' pair never changes the balance total.
                            strDistLineID = "SALES_COGS" & "." & lGLAccountID_COGS & "." & lWhseLocationID
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            dicDistDetail.Item(strDistLineID) += decCostPrice

                            'Raw stock
                            strDistLineID = "SALES_COGS_RAW" & "." & lGLAccountID_RAW & "." & lWhseLocationID
                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            dicDistDetail.Item(strDistLineID) -= decCostPrice
                        End If

                        ' new lines for LABOUR Accounts
                        If decLabourAmount <> 0 And bCOGSMatricesSet And bLabourMatricesSet Then
                            ' Labour and labour variance use the same lookup keys as COGS, but
                            ' with their own matrices.
                            lGLAccountID_COGS_LABOUR = GetSalesProductTypeSOTypeAccount(_lSalesLabourMatrixID, .Item("ProductTypeID"), tSalesOrder.OrderTypeID, GetCustomerGroupID(typInvDetail.CustID))
                            lGLAccountID_COGS_LABOUR_VARIANCE = GetSalesProductTypeSOTypeAccount(_lSalesLabourVarianceMatrixID, .Item("ProductTypeID"), tSalesOrder.OrderTypeID, GetCustomerGroupID(typInvDetail.CustID))

                            ' Same error pattern as COGS, naming whichever labour matrix had no
                            ' account.
                            If lGLAccountID_COGS_LABOUR = 0 Or lGLAccountID_COGS_LABOUR_VARIANCE = 0 Then
                                strParams = ""
                                strParams = gprmParam.GetParamID("PRODUCT_TYPE", ManageParameters.SearchParam_Types.Code, .Item("ProductTypeID"), ManageParameters.SearchParam_SortByTypes.Name)
                                If _bSOTypeUsed = True Then
                                    strParams = strParams & " SOType:" & gprmParam.GetParamID(sMATRIX_TABLE_SALES_ORDER_TYPE, ManageParameters.SearchParam_Types.Code, tSalesOrder.OrderTypeID, ManageParameters.SearchParam_SortByTypes.Name)
                                End If
                                If _bCustGroupUsed = True Then
                                    ' Get Debtor Customer Group
                                    lCustomerGroup = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID
                                    strParams = strParams & " CustGroup:" & gprmParam.GetParamID("CUSTOMER_GROUP", ManageParameters.SearchParam_Types.Code, lCustomerGroup, ManageParameters.SearchParam_SortByTypes.Name)
                                End If

                                strParams = strParams & "("

                                If lGLAccountID_COGS_LABOUR = 0 Then
                                    strParams = strParams & "SALES_COGS_LABOUR "
                                End If

                                If lGLAccountID_COGS_LABOUR_VARIANCE = 0 Then
                                    strParams = strParams & "SALES_COGS_LABOUR_VARIANCE"
                                End If

                                strParams = strParams & ")"

                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_6", MsgBoxStyle.Exclamation, New String() {strParams})
                                ReDim tDistDetail(-1)
                                GoTo myExit
                            End If

                            ' Labour is debited and variance credited by the same amount: 2.00 in
                            ' the example above.
                            strDistLineID = "SALES_COGS_LABOUR" & "." & lGLAccountID_COGS_LABOUR & "." & lWhseLocationID

                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            dicDistDetail.Item(strDistLineID) += decLabourAmount

                            ' COGS LABOUR VARIANCE
                            strDistLineID = "SALES_COGS_LABOUR_VARIANCE" & "." & lGLAccountID_COGS_LABOUR_VARIANCE & "." & lWhseLocationID

                            If Not dicDistDetail.ContainsKey(strDistLineID) Then
                                dicDistDetail.Add(strDistLineID, 0)
                            End If

                            dicDistDetail.Item(strDistLineID) -= decLabourAmount

                        End If
                    End With
                Next iCnt

                ' Tax
                strDistLineID = "TAX" & "." & lDebtor_TaxGLAccountID & "." & lDebtor_TaxGLLocationID

                ' One tax line for the whole invoice, built from the header's TotalTax rather than
                ' per line.
                If Not dicDistDetail.ContainsKey(strDistLineID) Then dicDistDetail.Add(strDistLineID, 0)

                decAmount = dicDistDetail.Item(strDistLineID)

                ' Tax is credited, so the header tax is added as a negative amount.
                decAmount = decAmount + .TotalTax * -1
                dicDistDetail.Item(strDistLineID) = decAmount

                ' consolidated debtors account.
                If tSalesOrder.CurrencyID > 0 And tSalesOrder.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then
                    ' The currency ID goes into the trade debtors key only for foreign orders. For
                    ' home currency lNewCurrencyID stays 0 and the key's fourth part is 0.
                    lNewCurrencyID = tSalesOrder.CurrencyID
                    ' Replaces the account chosen earlier with the currency's own trade debtors
                    ' account.
                    If Not SetForeignTradeDebtors_GLAccountID_GLLocationID(tSalesOrder.CurrencyID, lTradeDebtors_GLAccountID_Use, lTradeDebtors_GLLocationID_Use) Then
                        ReDim tDistDetail(-1)
                        GoTo myExit
                    End If
                End If

                ' The only four-part key. The final loop reads the fourth part as the currency of
                ' the detail.
                strDistLineID = "TRADE_DEBTORS" & "." & lTradeDebtors_GLAccountID_Use & "." & lTradeDebtors_GLLocationID_Use & "." & lNewCurrencyID

                If Not dicDistDetail.ContainsKey(strDistLineID) Then dicDistDetail.Add(strDistLineID, 0)

                decAmount = dicDistDetail.Item(strDistLineID)

                ' Debtors are debited with the invoice total. With a line of 100 and tax 15 the
                ' total is 115, which balances -100 and -15.
                decAmount = decAmount + .TotalAmount
                dicDistDetail.Item(strDistLineID) = decAmount

            End With

            ' theoretically this could cause the distribution array to be returned empty (because nothing was added)
            If Not IsNothing(dicDistDetail) Then

                ' The sum of all lines in home currency, used to refuse an unbalanced
                ' distribution.
                decTotalDistDetail = 0

                For Each strKeyDist In dicDistDetail.Keys
                    decAmount = dicDistDetail.Item(strKeyDist)

                    ' Splitting on "." gives prefix, account, location and, for trade debtors
                    ' only, currency. The prefix is not passed on.
                    sKeyArr = strKeyDist.Split("."c)
                    lGLAccountID = Val(sKeyArr(1))
                    lWhseLocationID = Val(sKeyArr(2))
                    If sKeyArr.Length > 3 Then
                        lNewCurrencyID = Val(sKeyArr(3))
                    Else
                        lNewCurrencyID = 0
                    End If

                    ' Grows the array by one for each key, keeping the order in which keys were
                    ' added.
                    ReDim Preserve tDistDetail(tDistDetail.Length)

                    tDistDetail(tDistDetail.Length - 1) = MyBase.GetDistDetail(decAmount, typInvDetail.DateField1, typInvDetail.ID, lDocTypeID, lWhseLocationID, lGLAccountID, lJournalHeaderID, lGL_PeriodID, lNewCurrencyID)

                    ' Only lines carrying a currency get the order's exchange rate. Their amount
                    ' is divided by the rate before it is added to the total, so a foreign total
                    ' of 230 at rate 2 counts as 115.
                    If lNewCurrencyID > 0 Then
                        tDistDetail(tDistDetail.Length - 1).ExchangeRate = tSalesOrder.ExchangeRate

                        decTotalDistDetail = decTotalDistDetail + gcmlFunction.RoundNumber(decAmount / tSalesOrder.ExchangeRate, -1)
                    Else
                        decTotalDistDetail = decTotalDistDetail + decAmount
                    End If

                Next

                ' Any non-zero remainder, including one from rounding the converted debtors
                ' amount, discards all lines and reports the invoice number.
                If decTotalDistDetail <> 0 Then
                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_15", MsgBoxStyle.Exclamation, New String() {typInvDetail.InvoiceNo})
                    ReDim tDistDetail(-1)
                    GoTo myExit
                End If

            End If

        Catch ex As Exception
            ' Reported through the common error handler; the method then falls through to return
            ' tDistDetail.
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

' Shared exit for every failure path and for normal completion.
myExit:
        Return tDistDetail

    End Function


End Class
