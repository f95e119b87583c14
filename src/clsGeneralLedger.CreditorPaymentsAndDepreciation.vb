' Looks up general ledger account and location pairs through GL matrix searches and builds
' distribution detail lines for creditor payments and for asset depreciation. Each Set helper
' zeroes its ByRef outputs, runs the search, and reports a missing value through gchlHandler
' before returning False. The two distribution builders call these helpers first and give back an
' empty result as soon as one fails. Next they sum signed amounts in a Hashtable whose keys read
' "ROLE.account.location", sometimes with a fourth currency field. Finally they split each key
' back apart and pass the parts to GetDistDetail. Exceptions are caught and reported, so callers
' always get a return value.
Imports System.Reflection
Imports ClientSpecificInterface
Imports DBConnector
Imports DBStructure

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

#Region "Distributions and matrix account codes"
#End Region

#Region "Matrix & Distribution functions"

    ''' <summary>
    ''' Resolves the account and location for realised foreign-currency losses from the
    ''' _lForeignCurrencyRealisedLoss matrix code. It returns True only when both values are at
    ''' least 1, and shows a message otherwise.
    ''' </summary>
    Private Function SetForeignCurrencyRealisedLoss_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, _
                              ByRef lGL_LocationID As Long) As Boolean
        Dim bResult As Boolean = False

        Try

            ' The outputs are reset first, so a failed or thrown lookup hands the caller zeros
            ' rather than the values the caller passed in.
            lGLAccountID = 0
            lGL_LocationID = 0

            If Not _bInitialised Then Initialise()

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lForeignCurrencyRealisedLoss
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGL_LocationID = GetGL_LocationID(typSearch)
            ' The location is checked before the account, so when both are missing only the
            ' location message is shown.
            If lGL_LocationID < 1 Then
                gchlHandler.MLMsg_Handler("ForeignCurrencyRealisedLoss_1", MsgBoxStyle.Exclamation)
                Return bResult
            End If
            If lGLAccountID < 1 Then
                gchlHandler.MLMsg_Handler("ForeignCurrencyRealisedLoss_2", MsgBoxStyle.Exclamation)
                Return bResult
            End If

            bResult = True
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns True whenever the searches run without an exception, even if either output comes
    ''' back 0. Callers must check the values themselves.
    ''' </summary>
    Public Overrides Function SetWarrantyClaim_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean

        Try

            If Not _bInitialised Then Initialise()

            lGLAccountID = 0
            lGLLocationID = 0

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lWarrantyClaimAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGLLocationID = GetGL_LocationID(typSearch)
            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the withholding-tax pair. Only an exact 0 in either output counts as missing here,
    ''' unlike the realised-loss helper, which rejects anything below 1.
    ''' </summary>
    Public Overrides Function SetCredPayment_WTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean

        Dim bResult As Boolean

        Try

            If Not _bInitialised Then Initialise()

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lCredPayment_WTaxAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lTaxGLAccountID = GetGL_AccountID(typSearch)
            lTaxGLLocationID = GetGL_LocationID(typSearch)
            If lTaxGLAccountID = 0 Or lTaxGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Creditors_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            bResult = True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Does not call Initialise itself, so the matrix code must already be set up.
    ''' GetDistributionDetail_CreditorPayments does this before calling it.
    ''' </summary>
    Public Overrides Function SetCredPayment_Adjustments_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, _
                                                        ByRef lGLLocationID As Long) As Boolean

        Dim bResult As Boolean = False

        Try

            lGLAccountID = 0
            lGLLocationID = 0

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lCredPayment_AdjustmentsAcctCodeID
            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            lGLLocationID = GetGL_LocationID(typSearch)
            If lGLAccountID = 0 Or lGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Creditors_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            bResult = True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Reads the pair from the ADJUSTMENTTYPE parameter with the given ID instead of from the GL
    ''' matrix. The location comes from NumField1 and the account from NumField2. An unknown ID (ID
    ''' not above 0) leaves both at 0 and shows the message.
    ''' </summary>
    Public Overrides Function SetCredPayment_AdjParam_GLAccountID_GLLocationID(ByVal lParamID As Long, _
                                                        ByRef lGLAccountID As Long, _
                                                        ByRef lGLLocationID As Long) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim typParam As ManageParameters.cls_Param

            lGLAccountID = 0
            lGLLocationID = 0

            typParam = GetParamClass("ADJUSTMENTTYPE", lParamID)
            If typParam.ID > 0 Then
                lGLLocationID = typParam.NumField1
                lGLAccountID = typParam.NumField2
            End If

            If lGLAccountID = 0 Or lGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Creditors_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            bResult = True
        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Builds the journal distribution for one creditor payment. First it resolves, in order, the
    ''' bank pair and the trade-creditor pair (or the creditor group's pair). Then, only if their
    ''' options are on, it resolves the withholding tax, realised loss and foreign trade-creditor
    ''' pairs, and the default adjustments pair. After that it sums every payment line and header
    ''' adjustment into per-key totals. Last, it turns each key into one detail line.
    ''' </summary>
    Public Overrides Function GetDistributionDetail_CreditorPayments(ByVal lDocTypeID As Long, _
                                       ByVal lJournalHeaderID As Long, _
                                       ByVal lGL_PeriodID As Long, _
                                       ByVal typCreditorPayments As cls_FMS_CreditorPaymentsHeader) As cls_FMS_DistributionDetail()

        ' Starts as an empty array rather than Nothing, so every early return gives the caller a
        ' zero-length result.
        Dim typDistribution() As cls_FMS_DistributionDetail = New cls_FMS_DistributionDetail() {}

        Try

            Dim lBankGLAccountID As Long
            Dim lBankGLLocationID As Long
            Dim lWTaxGLAccountID As Long
            Dim lWTaxGLLocationID As Long
            Dim lCreditorsAccountID As Long
            Dim lCreditorsLocationID As Long
            Dim lMainCreditorsAccountID As Long
            Dim lMainCreditorsLocationID As Long
            Dim lAdjustmentsGLAccountID As Long
            Dim lAdjustmentsGLLocationID As Long
            Dim lRealisedLoss_GLAccountID As Long
            Dim lRealisedLoss_GLLocationID As Long
            Dim bForeignBankAccount As Boolean = False
            Dim typAccount As cls_FMS_BankAccount
            ' Keys start with a role prefix, so bank, tax and creditor totals stay on separate
            ' lines even if two roles resolve to the same account and location.
            Dim htAmount As New Hashtable
            Dim dAmount As Decimal
            Dim typDefault As New clsDefaultValueVar(gtypConnection, "CREDITOR_PAYMENT")
            Dim typTradeCreditorDef As New clsDefaultValueVar(gtypConnection, "CREDITOR")

            Dim bAdjustments As Boolean = False
            Dim strDistKey As String = ""

            If Not _bInitialised Then Initialise()

            If Not SetBank_GLAccountID_GLLocationID(lBankGLAccountID, lBankGLLocationID, typCreditorPayments.BankAccountID) Then Return typDistribution
            If Not SetTradeCreditor_GLDetails(lCreditorsAccountID, lCreditorsLocationID) Then Return typDistribution

            Dim lCreditorGroupID As Long
            ' When the creditor default TRADECREDITOR_BY_CREDGROUP holds the ID of the Yes
            ' parameter, the creditor group's pair replaces the standard trade-creditor pair. This
            ' happens only if both of the group's values are positive; otherwise the pair from
            ' SetTradeCreditor_GLDetails stays.
            If Val(typTradeCreditorDef.GetValue("TRADECREDITOR_BY_CREDGROUP", clsDefaultValueVar.EnumReturnValue.Value)) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then

                lCreditorGroupID = clsCreditor.GetCreditor(typCreditorPayments.CreditorID, gtypConnection, True).CreditorGroupID
                SetTradeCreditors_ByCreditorGroup(lCreditorGroupID, lMainCreditorsAccountID, lMainCreditorsLocationID)

                If lMainCreditorsAccountID > 0 And lMainCreditorsLocationID > 0 Then
                    lCreditorsAccountID = lMainCreditorsAccountID
                    lCreditorsLocationID = lMainCreditorsLocationID
                End If

            End If

            ' Without the Taxes module the withholding-tax pair stays 0.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Taxes, gtypConnection, False) Then
                If Not SetCredPayment_WTax_GLAccountID_GLLocationID(lWTaxGLAccountID, lWTaxGLLocationID) Then Return typDistribution
            End If

            Dim lCurrencyID As Long
            ' The realised-loss pair is required whenever the Currencies module is installed, even
            ' for home-currency payments. Only payments whose currency is set and differs from the
            ' company's operating currency take the foreign path. That path sets lCurrencyID and
            ' swaps in the foreign trade-creditor pair.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Currencies, gtypConnection, False) = True Then

                If Not SetForeignCurrencyRealisedLoss_GLAccountID_GLLocationID(lRealisedLoss_GLAccountID, lRealisedLoss_GLLocationID) Then Return typDistribution

                If typCreditorPayments.CurrencyID > 0 And typCreditorPayments.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then

                    lCurrencyID = typCreditorPayments.CurrencyID

                    If Not (SetForeignTradeCreditor_GLAccountID_GLLocationID(typCreditorPayments.CurrencyID, lCreditorsAccountID, lCreditorsLocationID)) Then Return typDistribution

                    typAccount = clsBankAccount.GetFMS_BankAccount(typCreditorPayments.BankAccountID, gtypConnection)

                    ' The flag is set when the bank account has no currency or uses the operating
                    ' currency. The loop then converts the bank amount and leaves the currency out
                    ' of the bank key.
                    If typAccount.CurrencyID = 0 Or typAccount.CurrencyID = clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID Then
                        bForeignBankAccount = True
                    End If

                End If
            End If

            If CLng(Val(typDefault.GetValue("CRPAY_ADJUSTMENTS", clsDefaultValueVar.EnumReturnValue.Value))) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                bAdjustments = True

                If Not SetCredPayment_Adjustments_GLAccountID_GLLocationID(lAdjustmentsGLAccountID, lAdjustmentsGLLocationID) Then
                    Return typDistribution
                End If
            End If



            With typCreditorPayments

                strDistKey = ""

                ' For a payment line paying 90 with 10 withheld and no adjustment, the bank gets
                ' -90, withholding tax -10 and trade creditors +100, so the line nets to zero.
                For Each typLine As cls_FMS_CreditorPaymentsLines In .Details

                    ' With the flag set and AmountPaid 100 at exchange rate 2, the bank key has no
                    ' currency and receives -(100 / 2) = -50 after rounding. Otherwise the key
                    ' carries lCurrencyID, which is 0 for home-currency payments, and the
                    ' unconverted -100.
                    If bForeignBankAccount Then

                        strDistKey = "BANK." & lBankGLAccountID & "." & lBankGLLocationID
                        dAmount = gcmlFunction.RoundNumber((-1 * typLine.AmountPaid) / typCreditorPayments.ExchangeRate, -1)

                    Else

                        strDistKey = "BANK." & lBankGLAccountID & "." & lBankGLLocationID & "." & lCurrencyID
                        dAmount = -1 * typLine.AmountPaid

                    End If

                    ' Add-then-store pattern used for every key: a new key takes the line's
                    ' amount, and an existing key adds to its running total, so many lines
                    ' collapse into one entry.
                    If htAmount.ContainsKey(strDistKey) Then
                        dAmount += CDec(htAmount(strDistKey))
                    End If

                    htAmount(strDistKey) = dAmount

                    ' Line-level adjustments are credited to the default adjustments pair.
                    If Not typLine.Adjustments = 0 Then

                        strDistKey = "ADJUSTMENTS." & lAdjustmentsGLAccountID & "." & lAdjustmentsGLLocationID
                        dAmount = -1 * typLine.Adjustments

                        If htAmount.ContainsKey(strDistKey) Then
                            dAmount += CDec(htAmount(strDistKey))
                        End If

                        htAmount(strDistKey) = dAmount

                    End If

                    If Not typLine.WithholdingTaxAmount = 0 Then

                        strDistKey = "WITHHOLDING_TAX." & lWTaxGLAccountID & "." & lWTaxGLLocationID
                        dAmount = -1 * typLine.WithholdingTaxAmount

                        If htAmount.ContainsKey(strDistKey) Then
                            dAmount += CDec(htAmount(strDistKey))
                        End If

                        htAmount(strDistKey) = dAmount

                    End If

                    ' The trade-creditor debit equals the sum of the credits posted above for this
                    ' line, which keeps the line balanced.
                    strDistKey = "TRADE_CREDITORS." & lCreditorsAccountID & "." & lCreditorsLocationID & "." & lCurrencyID
                    dAmount = typLine.AmountPaid + typLine.WithholdingTaxAmount + typLine.Adjustments
                    If htAmount.ContainsKey(strDistKey) Then
                        dAmount += CDec(htAmount(strDistKey))
                    End If
                    htAmount(strDistKey) = dAmount


                    ' The zero check on the original rate prevents division by zero. For
                    ' AmountPaid 100 at original rate 2 and current rate 2.5, the difference is 50
                    ' - 40 = 10. The realised-loss key gets +10 and the trade creditor gets -10.
                    If typCreditorPayments.CurrencyID > 0 AndAlso _
                    typCreditorPayments.CurrencyID <> clsCompanyInfo.GetCompanyInfo(gtypConnection).OperCurrencyID AndAlso _
                    typLine._OrigExchangeRate <> 0 Then

                        Dim dPayment As Decimal = gcmlFunction.RoundNumber((typLine.AmountPaid / typLine._OrigExchangeRate) - (typLine.AmountPaid / typCreditorPayments.ExchangeRate), -1)

                        strDistKey = "REALISED_LOSS." & lRealisedLoss_GLAccountID & "." & lRealisedLoss_GLLocationID
                        dAmount = dPayment

                        If htAmount.ContainsKey(strDistKey) Then
                            dAmount += CDec(htAmount(strDistKey))
                        End If

                        htAmount(strDistKey) = dAmount

                        Dim dCreditorPayment As Decimal = dPayment * -1

                        ' This trade-creditor key has no currency field, so it produces a separate
                        ' line with currency 0 next to the currency-bearing creditor line built
                        ' above.
                        strDistKey = "TRADE_CREDITORS." & lCreditorsAccountID & "." & lCreditorsLocationID
                        dAmount = dCreditorPayment

                        If htAmount.ContainsKey(strDistKey) Then
                            dAmount += CDec(htAmount(strDistKey))
                        End If

                        htAmount(strDistKey) = dAmount

                    End If

                Next

                ' Each nonzero header adjustment is credited to its adjustment type's account.
                ' With Additional = Yes the bank is debited; otherwise the default adjustments
                ' pair is debited. If that default pair equals the type's pair, both amounts fall
                ' under one key and cancel to 0.
                If bAdjustments Then
                    For Each typAdjustment As cls_PaymentAdjustments In .Adjustments

                        If Not typAdjustment.Amount = 0 Then

                            Dim lAdjGLAccount As Long
                            Dim lAdjGLLocation As Long

                            ' The array is still empty at this point, because detail lines are
                            ' only created after all summing, so this return gives the caller
                            ' nothing.
                            If Not SetCredPayment_AdjParam_GLAccountID_GLLocationID(typAdjustment.AdjustmentTypeID, lAdjGLAccount, lAdjGLLocation) Then
                                Return typDistribution
                            End If

                            strDistKey = "ADJUSTMENTS." & lAdjGLAccount & "." & lAdjGLLocation
                            dAmount = -1 * typAdjustment.Amount

                            If htAmount.ContainsKey(strDistKey) Then
                                dAmount += CDec(htAmount(strDistKey))
                            End If

                            htAmount(strDistKey) = dAmount

                            If typAdjustment.Additional = YesNoType.Yes Then
                                strDistKey = "BANK." & lBankGLAccountID & "." & lBankGLLocationID
                                dAmount = typAdjustment.Amount

                                If htAmount.ContainsKey(strDistKey) Then
                                    dAmount += CDec(htAmount(strDistKey))
                                End If

                                htAmount(strDistKey) = dAmount

                            Else

                                strDistKey = "ADJUSTMENTS." & lAdjustmentsGLAccountID & "." & lAdjustmentsGLLocationID
                                dAmount = typAdjustment.Amount

                                If htAmount.ContainsKey(strDistKey) Then
                                    dAmount += CDec(htAmount(strDistKey))
                                End If

                                htAmount(strDistKey) = dAmount

                            End If

                        End If

                    Next
                End If


                If Not IsNothing(htAmount) Then

                    ' Hashtable enumeration order is not insertion order, so the order of the
                    ' detail lines is not fixed.
                    For Each strDistKey In htAmount.Keys

                        dAmount = htAmount(strDistKey)

                        Dim strDetails() As String = strDistKey.Split("."c)

                        ' Field 1 is the account and field 2 the location. GetDistDetail
                        ' receives the location before the account, as the depreciation path
                        ' passes them.
                        Dim lAccountID As Long = Val(strDetails(1))
                        Dim lLocationID As Long = Val(strDetails(2))
                        ' Overwrites lCurrencyID, which is no longer read once summing is
                        ' finished. Keys without a fourth field get currency 0, and a ".0" field
                        ' gives 0 as well.
                        If strDetails.Length > 3 Then
                            lCurrencyID = strDetails(3)
                        Else
                            lCurrencyID = 0
                        End If

                        ' Grows the array by one slot per key, starting from length 0.
                        ReDim Preserve typDistribution(typDistribution.Length)
                        typDistribution(typDistribution.Length - 1) = GetDistDetail(dAmount, typCreditorPayments.PaymentDate, typCreditorPayments.ID, lDocTypeID, lLocationID, lAccountID, lJournalHeaderID, lGL_PeriodID, lCurrencyID)

                        ' Only lines whose key carried a currency above 0 get the payment's
                        ' exchange rate.
                        If lCurrencyID > 0 Then
                            typDistribution(typDistribution.Length - 1).ExchangeRate = typCreditorPayments.ExchangeRate
                        End If

                    Next

                End If

            End With
        Catch ex As Exception
            ' Any exception during summing leaves the result empty. An exception while building
            ' detail lines returns the lines made so far.
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDistribution
    End Function

    ''' <summary>
    ''' Produces a two-line depreciation entry for one asset distribution. The
    ''' accumulated-depreciation account (the category's, or the default) is credited with -Amount.
    ''' The detail's GLAccountID is debited with +Amount. Both use the detail's GLLocationID. For
    ''' Amount 250 the lines are -250 and +250.
    ''' </summary>
    Public Overrides Function GetDistributionDetail_Depreciation(ByVal lDocTypeID As Long, _
                                                        ByVal lJournalHeaderID As Long, _
                                                        ByVal lGL_PeriodID As Long, _
                                                        ByVal dteDeprDate As Date, _
                                                        ByVal typDistributionDetail As cls_AMSDistribution) As List(Of cls_FMS_DistributionDetail)

        Dim typDistribution As New List(Of cls_FMS_DistributionDetail)

        Try

            Dim lCategoryAccumAccount As Long
            Dim lDefaultAccumAccount As Long
            Dim htAmount As New Hashtable
            Dim dAmount As Double

            'IF YOU CHANGE THE DISTRIBUTION DETAIL KEY STRING, YOU MUST CHANGE THE CODE FROM THE (For Each strDistKey In htAmount.Keys) PART OF THE FUNCTION DOWNWARDS

            Dim strDistKey As String = ""

            If Not _bInitialised Then Initialise()

            ' SetAccumDepr_GLAccountID fails only on an exception, so a default of 0 is caught by
            ' the later check instead.
            If Not SetAccumDepr_GLAccountID(lDefaultAccumAccount) Then
                gchlHandler.MLMsg_Handler("AMS_DeprDistribution_1", MsgBoxStyle.Exclamation)
                Return typDistribution
            End If

            With typDistributionDetail
                ' A category with no account of its own falls back to the default. The entry is
                ' abandoned only when the fallback is also 0.
                If Not SetAccumDepr_Category_GLAccountID(.CategoryID, lCategoryAccumAccount) Then
                    lCategoryAccumAccount = lDefaultAccumAccount
                End If
                If lCategoryAccumAccount = 0 Then lCategoryAccumAccount = lDefaultAccumAccount

                If lCategoryAccumAccount = 0 Then
                    gchlHandler.MLMsg_Handler("AMS_DeprDistribution_1", MsgBoxStyle.Exclamation)
                    Return typDistribution
                End If

                ' The role prefixes keep the two keys distinct even when both accounts are equal,
                ' so a successful run always yields exactly two lines.
                strDistKey = "ACCUM_DEPR." & lCategoryAccumAccount & "." & .GLLocationID
                dAmount = (Val(htAmount(strDistKey)) + (-1 * .Amount))
                htAmount(strDistKey) = dAmount

                strDistKey = "DEPR_EXP." & .GLAccountID & "." & .GLLocationID
                dAmount = (Val(htAmount(strDistKey)) + (.Amount))
                htAmount(strDistKey) = dAmount

            End With

            If Not IsNothing(htAmount) Then

                Dim lAccountID As Long
                Dim lLocationID As Long

                For Each strDistKey In htAmount.Keys

                    dAmount = Val(htAmount(strDistKey))

                    ' Field 1 is the account and field 2 the location, matching the key layout
                    ' above. No currency field exists, so 0 is passed.
                    lAccountID = Val(Split(strDistKey, ".")(1))
                    lLocationID = Val(Split(strDistKey, ".")(2))

                    ' The asset's AssetDeprID is used as the document ID, and the depreciation
                    ' date as the posting date.
                    typDistribution.Add(GetDistDetail(dAmount, dteDeprDate, typDistributionDetail.AssetDeprID, lDocTypeID, lLocationID, lAccountID, lJournalHeaderID, lGL_PeriodID, 0))

                Next
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDistribution

    End Function

    ''' <summary>
    ''' Searches the category-specific matrix code with the asset category as table 1. It returns
    ''' True only for an account above 0. On no match or an exception the function ends without a
    ''' Return and gives False.
    ''' </summary>
    Private Function SetAccumDepr_Category_GLAccountID(ByVal lCategoryID As Long, ByRef lGLAccountID As Long) As Boolean

        Try

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lAssetDeprCategID
            typSearch.GLMatrixTableTypeID_1 = _lMatrixTable_AssetCategID
            typSearch.GL_MatrixTableID_1 = lCategoryID

            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)

            If lGLAccountID > 0 Then Return True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True whenever the search completes, even if the account found is 0.
    ''' GetDistributionDetail_Depreciation checks for 0 itself.
    ''' </summary>
    Private Function SetAccumDepr_GLAccountID(ByRef lGLAccountID As Long) As Boolean
        Dim bResult As Boolean = False

        Try

            lGLAccountID = 0

            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = _lAssetDeprDefaultID

            typSearch.GLMatrixTableTypeID_1 = 0
            typSearch.GLMatrixTableTypeID_2 = 0
            typSearch.GLMatrixTableTypeID_3 = 0
            typSearch.GLMatrixTableTypeID_4 = 0
            typSearch.GLMatrixTableTypeID_5 = 0

            typSearch.GL_MatrixTableID_1 = 0
            typSearch.GL_MatrixTableID_2 = 0
            typSearch.GL_MatrixTableID_3 = 0
            typSearch.GL_MatrixTableID_4 = 0
            typSearch.GL_MatrixTableID_5 = 0

            typSearch.LocationID = -1
            typSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(typSearch)
            bResult = True

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

#End Region

    ''' <summary>
    ''' Runs the same search shape as the default accumulated-depreciation lookup, for any matrix
    ''' code. It returns -1 only after an exception; otherwise it returns whatever GetGL_AccountID
    ''' gives.
    ''' </summary>
    Public Overrides Function GetGLMatrixAccount(ByVal lGLMatrixNameID As Long) As Long
        Try
            Dim typSearch As New cls_GL_MatrixSearch
            typSearch.GL_MatrixCodeID = lGLMatrixNameID

            typSearch.GLMatrixTableTypeID_1 = 0
            typSearch.GLMatrixTableTypeID_2 = 0
            typSearch.GLMatrixTableTypeID_3 = 0
            typSearch.GLMatrixTableTypeID_4 = 0
            typSearch.GLMatrixTableTypeID_5 = 0

            typSearch.GL_MatrixTableID_1 = 0
            typSearch.GL_MatrixTableID_2 = 0
            typSearch.GL_MatrixTableID_3 = 0
            typSearch.GL_MatrixTableID_4 = 0
            typSearch.GL_MatrixTableID_5 = 0

            typSearch.LocationID = -1
            typSearch.AccountID = -1

            Return GetGL_AccountID(typSearch)

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

End Class
