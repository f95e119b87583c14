' Builds the general ledger distribution lines for a cash receipt, and looks up the GL accounts
' for creditor tax, creditor discount, trade creditors and line haul subcontractor costs. These
' methods override ones in the client-specific base class. Most lookups follow one pattern: call
' Initialise while _bInitialised is false, zero the ByRef outputs, fill a cls_GL_MatrixSearch with
' a matrix code and optional table filters, then read the IDs through GetGL_AccountID and
' GetGL_LocationID. The cash receipt method uses such lookups to choose its accounts, sums signed
' amounts per account key in a Hashtable, and then turns each key into one line. Errors go to
' gchlHandler.
Imports ClientSpecificInterface
Imports ManageParameters
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBStructure
Imports DBConnector
Imports ICS_Enums

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

#Region " Class Variables "

#End Region

#Region " Cash Receipts "

    ''' <summary> Get the distribution details for the Cash Receipt document type </summary>
    ''' <param name="lDocTypeID">Document Type ID</param>
    ''' <param name="lJournalHeaderID">Journal Header ID</param>
    ''' <param name="lGL_PeriodID">GL Period ID</param>
    ''' <param name="typCashReceipt">Cash Receipt structure containing cash receipt id</param>
    Public Overrides Function GetDistributionDetail_CashReceipt(ByVal lDocTypeID As Long, _
                                                                ByVal lJournalHeaderID As Long, _
                                                                ByVal lGL_PeriodID As Long, _
                                                                ByVal typCashReceipt As cls_FMS_CashReceiptsHeader) _
                                                                As cls_FMS_DistributionDetail()

        Dim lBankAccountID, lBankLocationID As Long

        Dim lReceiptWTaxGLAccountID, lReceiptWTaxGLLocationID As Long
        Dim lDebtorTradeAccountID As Long
        Dim lDebtorTradeLocationID As Long
        Dim lForeignCurrencyRealisedLoss_AccountID As Long
        Dim lForeignCurrencyRealisedLoss_LocationID As Long

        Dim lReceiptAdjustmentsGLAccountID As Long
        Dim lReceiptAdjustmentsGLLocationID As Long
        Dim lCustomerGroupID As Long
        Dim lDiscountAcctID, lDiscountLocationID As Long
        Dim bCurrencyIsBank As Boolean
        Dim bReceiptAdjOn As Boolean = False

        Dim lDebtor_GLAccountID As Long, lDebtor_GLLocationID As Long
        Dim dblAmount As Decimal, dblFORCurVal As Decimal
        Dim dblAdjustments As Decimal, dblDiscount As Decimal

        Dim lForeignTrade_CurrencyID As Long
        Dim strArray() As String

        Dim lGLAccountID As Long, lGLLocationID As Long
        Dim lCurrencyID As Long, strKey As String

        Dim typAdjustment As cls_PaymentAdjustments

        Dim lAdjAcctCodeID As Long
        Dim lAdjAcctLocationID As Long

        ' Start with an empty array so that every early Exit Function below returns no lines.
        ' Lines are appended only in the final loop, so an exception raised there leaves the lines
        ' added before it as the result.
        GetDistributionDetail_CashReceipt = New cls_FMS_DistributionDetail() {}

        Try

            ' Accumulates signed amounts per account under keys of the form
            ' PREFIX.accountID.locationID, with an optional .currencyID. Repeated postings to one
            ' key are summed, and a key not yet present reads as zero through Val. Each amount
            ' added to a bank, discount, adjustment, tax or realised-loss key is subtracted from a
            ' trade debtors key, or from another adjustment or bank key.
            Dim typAccountTable As New Hashtable

            Dim oDefaultVar As New clsDefaultValueVar(gtypConnection, "CASH_RECEIPTS")
            Dim oDefaultVarDebtor As New clsDefaultValueVar(gtypConnection, "DEBTOR")

            'Get most of the accounts in class variable

            If Not _bInitialised Then
                Call Initialise()
            End If

            ' If no bank account is found for the receipt's BankAccountID, the method ends with no
            ' lines. Each lookup below that returns False ends it the same way.
            If SetBank_GLAccountID_GLLocationID(lBankAccountID, lBankLocationID, typCashReceipt.BankAccountID) = False Then
                Exit Function
            End If

            ' This is the default trade debtors account. The blocks below may replace it, first by
            ' customer group and then by currency, so the last rule that applies wins.
            If Not SetTradeDebtors_GLAccountID_GLLocationID(lDebtorTradeAccountID, lDebtorTradeLocationID) Then Exit Function

            ' When trade debtors are split by customer group, the group's account replaces the
            ' default only if both its account ID and location ID are above zero. Otherwise the
            ' default stays.
            If Val(oDefaultVarDebtor.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.Value)) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ReturnTypes.String) Then
                Dim typDebtor As cls_DB_Debtor
                Dim lDebtorGroupID As Long

                'Get the debtor group for the debtor
                typDebtor = clsDebtor.GetDebtor(typCashReceipt.CustomerID, gtypConnection, True, False)

                lDebtorGroupID = typDebtor.CustomGroupID

                Call SetTradeDebtors_ByCustGroup(lDebtorGroupID, lDebtor_GLAccountID, lDebtor_GLLocationID)

                If lDebtor_GLAccountID > 0 And lDebtor_GLLocationID > 0 Then
                    lDebtorTradeAccountID = lDebtor_GLAccountID
                    lDebtorTradeLocationID = lDebtor_GLLocationID
                End If

            End If


            'Get the withholding tax account and location
            If clsModulesInstalled.IsModuleInst(enumICSModules.Taxes, gtypConnection, False) Then
                ' The withholding tax account is resolved only when the Taxes module is installed.
                If SetCashReceipt_WTax_GLAccountID_GLLocationID(lReceiptWTaxGLAccountID, lReceiptWTaxGLLocationID) = False Then
                    Exit Function
                End If

            End If

            ' With the Currencies module installed, the realised loss account is always required.
            ' A receipt in a currency other than the company's operating currency also switches
            ' trade debtors to the foreign-currency account for that currency.
            If clsModulesInstalled.IsModuleInst(enumICSModules.Currencies, gtypConnection, False) Then 'Forex Installed


                If Not SetForeignCurrencyRealisedLoss_GLAccountID_GLLocationID(lForeignCurrencyRealisedLoss_AccountID, lForeignCurrencyRealisedLoss_LocationID) Then
                    Exit Function
                End If

                If typCashReceipt.CurrencyID > 0 And typCashReceipt.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then
                    ' This stays 0 for operating-currency receipts, so their debtor and discount
                    ' keys end in .0 and their lines carry currency 0.
                    lForeignTrade_CurrencyID = typCashReceipt.CurrencyID

                    If Not SetForeignTradeDebtors_GLAccountID_GLLocationID(typCashReceipt.CurrencyID, lDebtorTradeAccountID, lDebtorTradeLocationID) Then
                        Exit Function
                    End If

                    Dim typFMSbankAcc As cls_FMS_BankAccount = clsBankAccount.GetFMS_BankAccount(typCashReceipt.BankAccountID, gtypConnection)

                    ' This is the only place bCurrencyIsBank is set: a foreign receipt paid into a
                    ' bank account with no currency or with the operating currency. It makes the
                    ' bank line post the converted amount under a key with no currency.
                    If typFMSbankAcc.CurrencyID = 0 Or typFMSbankAcc.CurrencyID = clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then bCurrencyIsBank = True

                End If
            End If

            'Get the Adjustments acc id and location id.
            If CLng(Val(oDefaultVar.GetValue("CASHRCPT_ADJUSTMENTS", clsDefaultValueVar.EnumReturnValue.Value))) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ReturnTypes.String) Then
                bReceiptAdjOn = True
                If SetCashReceipt_Adjustments_GLAccountID_GLLocationID(lReceiptAdjustmentsGLAccountID, lReceiptAdjustmentsGLLocationID) = False Then
                    Exit Function
                End If

            End If

            ' When DISTRIB_DISCOUNT_BY_CUSTGROUP is Yes, the discount account comes from the
            ' customer's group; otherwise it comes from the settlement discount default. A
            ' negative group ID ends the method. A group with no discount account shows a message
            ' built from the CUSTOMER_GROUP parameter lookup for that group, and also ends it.
            If CLng(Val(oDefaultVar.GetValue("DISTRIB_DISCOUNT_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.Value))) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ReturnTypes.String) Then

                lCustomerGroupID = GetCustomerGroupID(typCashReceipt.CustomerID)

                If lCustomerGroupID < 0 Then
                    Exit Function
                End If

                If Not GetCustomerGroupDiscountAccount(lCustomerGroupID, lDiscountAcctID, lDiscountLocationID) Then
                    Dim strErr As String = ""
                    strErr = gprmParam.GetParamID("CUSTOMER_GROUP", SearchParam_Types.IsNUM, lCustomerGroupID, SearchParam_SortByTypes.Code)

                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_10", MsgBoxStyle.Exclamation, New String() {strErr})
                    Exit Function
                End If

            Else
                If Not SetSettlementDiscount_GLAccountID_GLLocationID(lDiscountAcctID, lDiscountLocationID) Then
                    Exit Function
                End If

            End If


            ' Example with bCurrencyIsBank set: TotalAmount 110 and ExchangeRate 1.1 give 110 /
            ' 1.1 = 100 before RoundNumber, posted under a key with no currency. Otherwise the
            ' receipt total is posted unchanged, under a key carrying the receipt's foreign
            ' currency ID or 0.
            If bCurrencyIsBank Then
                strKey = "BANK." & lBankAccountID & "." & lBankLocationID
                dblAmount = Val(typAccountTable.Item(strKey)) + gcmlFunction.RoundNumber(typCashReceipt.TotalAmount / typCashReceipt.ExchangeRate, -1)
            Else
                strKey = "BANK." & lBankAccountID & "." & lBankLocationID & "." & lForeignTrade_CurrencyID
                dblAmount = Val(typAccountTable.Item(strKey)) + typCashReceipt.TotalAmount
            End If
            typAccountTable.Item(strKey) = dblAmount


            'Total of all the customer accounts
            strKey = "TRADE_DEBTORS." & lDebtorTradeAccountID & "." & lDebtorTradeLocationID & "." & lForeignTrade_CurrencyID
            ' The receipt total comes off trade debtors in the receipt currency and is never
            ' converted, even when the bank line is.
            dblAmount = Val(typAccountTable.Item(strKey)) - typCashReceipt.TotalAmount
            typAccountTable.Item(strKey) = dblAmount

            ' Settlement Discount
            If typCashReceipt.UnAllocatedDiscount <> 0 Then

                ' Discount not tied to any detail line goes to the discount account and comes off
                ' trade debtors by the same amount.
                strKey = "SETTLEMENT_DISCOUNT." & lDiscountAcctID & "." & lDiscountLocationID & "." & lForeignTrade_CurrencyID

                dblAmount = Val(typAccountTable.Item(strKey)) + typCashReceipt.UnAllocatedDiscount
                typAccountTable.Item(strKey) = dblAmount

                strKey = "TRADE_DEBTORS." & lDebtorTradeAccountID & "." & lDebtorTradeLocationID & "." & lForeignTrade_CurrencyID
                dblAmount = Val(typAccountTable.Item(strKey)) - typCashReceipt.UnAllocatedDiscount
                typAccountTable.Item(strKey) = dblAmount

            End If

            ' For each detail line, its discount, adjustment and withholding tax are added to
            ' their own keys, and their sum is taken off trade debtors in one step. A zero amount
            ' adds no key of its own.
            For lCtr As Integer = 0 To typCashReceipt.Details.Length - 1
                With typCashReceipt.Details(lCtr)

                    dblDiscount = .DiscountAllowed

                    If dblDiscount <> 0 Then 'Single Discount

                        ' This key is shared with the unallocated discount, so both end up on one
                        ' line.
                        strKey = "SETTLEMENT_DISCOUNT." & lDiscountAcctID & "." & lDiscountLocationID & "." & lForeignTrade_CurrencyID
                        dblAmount = Val(typAccountTable.Item(strKey)) + dblDiscount
                        typAccountTable.Item(strKey) = dblAmount

                    End If

                    dblAdjustments = .Adjustments

                    ' Detail adjustments go to the receipt adjustments account resolved above.
                    If _
                        dblAdjustments <> 0 Then

                        strKey = "ADJUSTMENTS." & lReceiptAdjustmentsGLAccountID & "." & lReceiptAdjustmentsGLLocationID
                        dblAmount = Val(typAccountTable.Item(strKey)) + dblAdjustments
                        typAccountTable.Item(strKey) = dblAmount

                    End If

                    If _
                         .WithholdingTaxAmount <> 0 Then

                        ' When the Taxes module is not installed, these IDs keep the 0 they were
                        ' declared with.
                        strKey = "WITHHOLDING_TAX." & lReceiptWTaxGLAccountID & "." & lReceiptWTaxGLLocationID
                        dblAmount = Val(typAccountTable.Item(strKey)) + .WithholdingTaxAmount
                        typAccountTable.Item(strKey) = dblAmount

                    End If


                    'Total of all the customer accounts
                    strKey = "TRADE_DEBTORS." & lDebtorTradeAccountID & "." & lDebtorTradeLocationID & "." & lForeignTrade_CurrencyID
                    ' Example: a discount of 2, withholding tax of 3 and an adjustment of 1 take 6
                    ' off trade debtors in one step.
                    dblAmount = Val(typAccountTable.Item(strKey)) - (dblDiscount + .WithholdingTaxAmount + dblAdjustments)
                    typAccountTable.Item(strKey) = dblAmount

                    'Forex
                    If _
                             typCashReceipt.CurrencyID > 0 AndAlso _
                             typCashReceipt.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID AndAlso _
                             ._OrigExchangeRate <> 0 Then

                        ' This is the realised difference in operating currency: AmountPaid
                        ' converted at the receipt rate minus AmountPaid converted at the line's
                        ' original rate. Example: AmountPaid 110, receipt rate 1.1 and original
                        ' rate 1.0 give 100 - 110 = -10 before RoundNumber. Lines whose original
                        ' rate is 0 are skipped, which also avoids dividing by it.
                        dblFORCurVal = gcmlFunction.RoundNumber((.AmountPaid / typCashReceipt.ExchangeRate) - (.AmountPaid / ._OrigExchangeRate), -1)

                        strKey = "REALISED_LOSS." & lForeignCurrencyRealisedLoss_AccountID & "." & lForeignCurrencyRealisedLoss_LocationID

                        dblAmount = Val(typAccountTable.Item(strKey)) + dblFORCurVal
                        typAccountTable.Item(strKey) = dblAmount


                        ' The same difference with the opposite sign goes to trade debtors, so -10
                        ' on realised loss becomes +10 there.
                        dblFORCurVal = dblFORCurVal * -1

                        ' This key has no currency field, so the offset becomes a separate
                        ' operating-currency line.
                        strKey = "TRADE_DEBTORS." & lDebtorTradeAccountID & "." & lDebtorTradeLocationID

                        dblAmount = Val(typAccountTable.Item(strKey)) + dblFORCurVal

                        typAccountTable.Item(strKey) = dblAmount

                    End If

                End With
            Next

            ' Add Unallocated Adjustments
            If bReceiptAdjOn Then
                ' Each nonzero unallocated adjustment is posted to the account of its adjustment
                ' type. The opposite amount goes to the bank when Additional is Yes, and to the
                ' receipt adjustments account otherwise. Example: Amount 5 gives +5 on the type's
                ' account and -5 on the offset account.
                For lAdjIdx As Integer = 0 To typCashReceipt.Adjustments.Count - 1

                    typAdjustment = typCashReceipt.Adjustments(lAdjIdx)

                    If Not typAdjustment.Amount = 0 Then

                        If Not SetCashReceipt_AdjParam_GLAccountID_GLLocationID(typAdjustment.AdjustmentTypeID, lAdjAcctCodeID, lAdjAcctLocationID) Then
                            Exit Function
                        End If

                        'Add the adjustment account
                        strKey = "ADJUSTMENTS." & lAdjAcctCodeID & "." & lAdjAcctLocationID

                        dblAmount = Val(typAccountTable.Item(strKey)) + typAdjustment.Amount
                        typAccountTable.Item(strKey) = dblAmount

                        If typAdjustment.Additional = YesNoType.Yes Then
                            ' This bank key has no currency part. It adds to the converted bank
                            ' line when bCurrencyIsBank is set, and otherwise forms its own line
                            ' apart from the currency-keyed bank line.
                            strKey = "BANK." & lBankAccountID & "." & lBankLocationID
                            dblAmount = Val(typAccountTable.Item(strKey)) + (-1 * typAdjustment.Amount)
                            typAccountTable.Item(strKey) = dblAmount
                        Else
                            strKey = "ADJUSTMENTS." & lReceiptAdjustmentsGLAccountID & "." & lReceiptAdjustmentsGLLocationID
                            dblAmount = Val(typAccountTable.Item(strKey)) + (-1 * typAdjustment.Amount)
                            typAccountTable.Item(strKey) = dblAmount
                        End If


                    End If

                Next
            End If

            If Not IsNothing(typAccountTable) Then
                ' Each key becomes one distribution line. Hashtable enumeration order is not
                ' defined, so line order does not follow posting order. Keys whose amounts net to
                ' zero still produce a line.
                For Each strKey In typAccountTable.Keys


                    dblAmount = Val(typAccountTable.Item(strKey))

                    ' A key splits into prefix, account, location and, when present, currency. The
                    ' prefix only keeps accounts of different roles apart when their IDs match.
                    strArray = Split(strKey, ".")

                    lGLAccountID = Val(strArray(1))
                    lGLLocationID = Val(strArray(2))
                    If strArray.Length > 3 Then
                        ' A four-part key supplies its currency ID; a three-part key gives 0.
                        lCurrencyID = strArray(3)
                    Else
                        lCurrencyID = 0
                    End If

                    'Add the distribution
                    Dim typLines() As cls_FMS_DistributionDetail = GetDistributionDetail_CashReceipt
                    ' Grows the result by one element and stores it back as the function result,
                    ' copying the array on each pass.
                    ReDim Preserve typLines(typLines.Length)
                    GetDistributionDetail_CashReceipt = typLines

                    typLines(typLines.Length - 1) = _
                        GetDistDetail(dblAmount, _
                                      typCashReceipt.ReceiptDate, _
                                      typCashReceipt.ID, _
                                      lDocTypeID, _
                                      lGLLocationID, _
                                      lGLAccountID, _
                                      lJournalHeaderID, _
                                      lGL_PeriodID, _
                                      lCurrencyID)

                    With typLines(typLines.Length - 1)
                        ' Only foreign-currency lines get the receipt's exchange rate; lines with
                        ' currency 0 or the operating currency keep whatever GetDistDetail set.
                        If lCurrencyID > 0 And lCurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then
                            .ExchangeRate = typCashReceipt.ExchangeRate
                        End If
                    End With

                Next
            End If

            Exit Function

        Catch ex As System.Exception

            ' After the handler reports the error, the function returns the lines added so far.
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

#Region "Line haul subbies Cost GL Distribution"

    ''' <summary>
    ''' Fills typDistParam from the DEFAULT entry of the SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION
    ''' parameter and from four account lookups. Because typDistParam is passed ByRef, it keeps any
    ''' values already written when a later lookup fails and the function returns False.
    ''' </summary>
    Public Overrides Function SetSubcontractorPaymentGLDistribution(ByRef typDistParam As cls_SubcontractorGLDistributionParameters) As Boolean

        SetSubcontractorPaymentGLDistribution = False

        Try
            If Not _bInitialised Then Call Initialise()

            Dim prmBasCat As cls_Param

            prmBasCat = gprmParam.GetParamClass_Code("SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION", "DEFAULT")

            With typDistParam

                ' NumField1 holds the BAS category, NumField2 the delivery account and NumField4
                ' the pickup account.
                .BASCategoryID = prmBasCat.NumField1
                .GLAccountID_Delivery = prmBasCat.NumField2
                .GLAccountID_Pickup = prmBasCat.NumField4

                If Not SetCreditorTax_GLDetails(.GLAccountID_Tax, .GLLocationID_Tax) Then Exit Function

                If Not SetCreditorDisc_GLDetails(.GLAccountID_Disc, .GLLocationID_Disc) Then Exit Function

                If Not SetLineHaulSubbiesCost_LinehaulChargeGLAccount(.GLAccountID_LinehaulSubcontractor) Then Exit Function
                If Not SetLineHaulSubbiesCost_AdminFeeGLAccount(.GLAccountID_LinehaulAdminFee) Then Exit Function

                ' True requires the BAS category and these four account IDs to be above zero. The
                ' tax and discount IDs and all location IDs are not checked here.
                If .BASCategoryID > 0 And .GLAccountID_Delivery > 0 And .GLAccountID_Pickup > 0 And .GLAccountID_LinehaulSubcontractor > 0 And .GLAccountID_LinehaulAdminFee > 0 Then
                    SetSubcontractorPaymentGLDistribution = True
                Else
                    SetSubcontractorPaymentGLDistribution = False
                End If

            End With

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Overrides Parameters"

    ''' <summary>
    ''' Finds the GL matrix whose GL_MATRIX_NAME description is MANIFEST_INV_COST and returns only
    ''' its account ID. It returns True whenever no exception occurs, even if the ID is 0, so
    ''' callers check the ID themselves, as SetSubcontractorPaymentGLDistribution does.
    ''' </summary>
    Public Overrides Function SetLineHaulSubbiesCost_LinehaulChargeGLAccount(ByRef lGLAccountID As Long) As Boolean
        Try

            If Not _bInitialised Then Call Initialise()

            Dim lGL_MatrixCodeID As Long = Val(gprmParam.GetParamID("GL_MATRIX_NAME", SearchParam_Types.IsCHAR, "MANIFEST_INV_COST", SearchParam_SortByTypes.Description))

            lGLAccountID = 0
            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = lGL_MatrixCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            Return True

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Does the same lookup as the linehaul charge method, for the matrix named
    ''' MANIFEST_INV_ADMIN_FEE, and also returns no location.
    ''' </summary>
    Public Overrides Function SetLineHaulSubbiesCost_AdminFeeGLAccount(ByRef lGLAccountID As Long) As Boolean
        Try

            If Not _bInitialised Then Call Initialise()

            Dim lGL_MatrixCodeID As Long = Val(gprmParam.GetParamID("GL_MATRIX_NAME", SearchParam_Types.IsCHAR, "MANIFEST_INV_ADMIN_FEE", SearchParam_SortByTypes.Description))

            lGLAccountID = 0
            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = lGL_MatrixCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            Return True

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary> Get the Creditor Tax GL Account/Location </summary>
    ''' <param name="lTaxGLAccountID">GL Account ID to check</param>
    ''' <param name="lTaxGLLocationID">GL Location ID of the GL Account ID</param>
    Public Overrides Function SetCreditorTax_GLDetails(ByRef lTaxGLAccountID As Long, _
                                                        ByRef lTaxGLLocationID As Long) As Boolean
        ' Looks up the account and location from the matrix code in _lCredTaxAcctCodeID with no
        ' table filters. True means only that no exception occurred; callers must check the IDs.
        Try

            If Not _bInitialised Then
                Call Initialise()
            End If

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0

            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = _lCredTaxAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lTaxGLAccountID = GetGL_AccountID(typSearch)
            lTaxGLLocationID = GetGL_LocationID(typSearch)

            Return True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

    ''' <summary> Get the Creditor Service Tax GL Account/Location </summary>
    ''' <param name="lTaxGLAccountID">GL Account ID to check</param>
    ''' <param name="lTaxGLLocationID">GL Location ID of the GL Account ID</param>
    Public Overrides Function SetCreditorService_GLDetails(ByRef lTaxGLAccountID As Long, _
                                                        ByRef lTaxGLLocationID As Long) As Boolean
        ' Follows the same pattern as the creditor tax lookup, using the matrix code in
        ' _lCredServiceTaxAcctCodeID.
        Try

            If Not _bInitialised Then
                Call Initialise()
            End If

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0

            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = _lCredServiceTaxAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lTaxGLAccountID = GetGL_AccountID(typSearch)
            lTaxGLLocationID = GetGL_LocationID(typSearch)

            Return True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

    ''' <summary> Get the Creditor Discount GL Account/Location</summary>
    ''' <param name="lDiscGLAccountID">GL Account ID to check</param>
    ''' <param name="lDiscGLLocationID">GL Location ID of the GL Account ID</param>
    Public Overrides Function SetCreditorDisc_GLDetails(ByRef lDiscGLAccountID As Long, _
                                                         ByRef lDiscGLLocationID As Long) As Boolean

        Dim typSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        ' Follows the same pattern, using the matrix code in _lCredDiscAcctCodeID; on an exception
        ' it returns False.
        Try

            If Not _bInitialised Then
                Call Initialise()
            End If

            lDiscGLAccountID = 0
            lDiscGLLocationID = 0

            typSearch = New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = _lCredDiscAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lDiscGLAccountID = GetGL_AccountID(typSearch)
            lDiscGLLocationID = GetGL_LocationID(typSearch)

            Return True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

#End Region

#Region "Trade Creditor / By Credit Group / Foreign Currency "

    Public Overrides Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, _
                                                         ByRef lGLLocationID As Long) As Boolean
        ' Looks up the trade creditors account and location from _lTradeCreditorsAcctCodeID with
        ' no table filters, returning True unless an exception occurs.
        Try

            If Not _bInitialised Then
                Call Initialise()
            End If

            lGLAccountID = 0
            lGLLocationID = 0

            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = _lTradeCreditorsAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGLLocationID = GetGL_LocationID(typSearch)

            Return True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

    Public Overrides Function SetTradeCreditors_ByCreditorGroup(ByVal lCreditorGroupID As Long,
                                                                 ByRef lGLAccountID As Long,
                                                                 ByRef lGLLocationID As Long) As Boolean
        ' Filters the trade-creditors-by-group matrix on the creditor group through table slot 1,
        ' whose type is _lMatrixTable_CreditorGroupID. The result starts as False, so an exception
        ' returns False; otherwise it is True whatever IDs come back.
        Try

            SetTradeCreditors_ByCreditorGroup = False

            lGLAccountID = 0
            lGLLocationID = 0

            If Not _bInitialised Then
                Call Initialise()
            End If

            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            typSearch.GL_MatrixCodeID = _lTradeCreditorsByCredGroupAcctCodeID
            typSearch.GLMatrixTableTypeID_1 = _lMatrixTable_CreditorGroupID 'Creditor group
            typSearch.GL_MatrixTableID_1 = lCreditorGroupID

            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGLLocationID = GetGL_LocationID(typSearch)

            SetTradeCreditors_ByCreditorGroup = True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

        End Try

    End Function

#Region "Foreign Currency Trade Creditors "

    Public Overrides Function SetForeignTradeCreditor_GLAccountID_GLLocationID(ByVal lCurrencyID As Long,
                                                                                ByRef lGLAccountID As Long,
                                                                                ByRef lGL_LocationID As Long) As Boolean
        ' Searches the foreign trade creditor matrix with slot 1 set to the MATRIX_TABLE parameter
        ' for CURRENCY plus the given currency ID, and slots 2 to 5 cleared. Unlike the other
        ' lookups here, it returns True only when both the location ID and the account ID are at
        ' least 1.
        Try

            SetForeignTradeCreditor_GLAccountID_GLLocationID = False

            lGLAccountID = 0
            lGL_LocationID = 0

            Dim strCurrencyType As String

            If Not _bInitialised Then
                Call Initialise()
            End If

            Dim typSearch As New ClientSpecificInterface.cls_GL_MatrixSearch

            strCurrencyType = ""
            typSearch.GL_MatrixCodeID = _lForeignTradeCreditorCodeID
            typSearch.GLMatrixTableTypeID_1 = CLng(clsParamVar.GetNumericValue(gtypConnection, "MATRIX_TABLE", ReturnTypes.Integer, "CURRENCY", ReturnTypes.String, False, False))
            typSearch.GLMatrixTableTypeID_2 = 0
            typSearch.GLMatrixTableTypeID_3 = 0
            typSearch.GLMatrixTableTypeID_4 = 0
            typSearch.GLMatrixTableTypeID_5 = 0

            typSearch.GL_MatrixTableID_1 = lCurrencyID

            typSearch.GL_MatrixTableID_2 = 0
            typSearch.GL_MatrixTableID_3 = 0
            typSearch.GL_MatrixTableID_4 = 0
            typSearch.GL_MatrixTableID_5 = 0

            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGL_LocationID = GetGL_LocationID(typSearch)

            ' The location is checked before the account. Each failure shows its own message
            ' naming the currency's CURRENCY_TYPE value and returns False, leaving the IDs that
            ' were found in the outputs.
            If lGL_LocationID < 1 Then

                strCurrencyType = clsParamVar.GetValue(gtypConnection, "CURRENCY_TYPE", ReturnTypes.String, lCurrencyID, ReturnTypes.Integer, False, False)

                gchlHandler.MLMsg_Handler("ForeignTradeCreditor_1", MsgBoxStyle.Exclamation, New String() {strCurrencyType})
                Exit Function

            End If

            If lGLAccountID < 1 Then

                strCurrencyType = clsParamVar.GetValue(gtypConnection, "CURRENCY_TYPE", ReturnTypes.String, lCurrencyID, ReturnTypes.Integer, False, False)

                gchlHandler.MLMsg_Handler("ForeignTradeCreditor_2", MsgBoxStyle.Exclamation, New String() {strCurrencyType})
                Exit Function

            End If

            SetForeignTradeCreditor_GLAccountID_GLLocationID = True

        Catch ex As System.Exception

            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)

            SetForeignTradeCreditor_GLAccountID_GLLocationID = False

        End Try
    End Function

#End Region

#End Region

End Class
