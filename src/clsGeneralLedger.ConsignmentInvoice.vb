' Builds the general-ledger distribution lines for a consignment invoice.
' GetDistributionDetail_ConsInvoice sends credits to GetDistribution_ConsignmentCredit and all
' other documents to GetDistribution_ConsignmentInvoice. That method first resolves the tax,
' trade-debtors and sales GL accounts and locations. It also loads extra-charge and admin-fee IDs
' into class fields, which the minimum and admin-fee helpers read later, so those helpers must run
' after that lookup. A consolidated invoice walks its lines, adds signed amounts into a dictionary
' keyed by prefix, account and location, and checks after each line that the running total is
' zero. A single-consignment invoice posts from the consignment or the invoice header totals.
Imports CommonLibrary
Imports ClientSpecificInterface
Imports DBConnector
Imports DBStructure

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

    ''' <summary>
    ''' Lookup codes used when the distribution is built. MIN and OMIN are searched as extra-charge
    ''' codes, and NEW_CN_MINIMUM as a manual PRICING_CODE parameter.
    ''' </summary>
    Private Const sMINIMUM_INVOICE_AMOUNT As String = "MIN"
    Private Const sNEW_MINIMUM_CONSIGN_AMOUNT As String = "NEW_CN_MINIMUM"
    Private Const sONFORWARDING_MIN_INVOICE_AMOUNT As String = "OMIN"

    ''' <summary>
    ''' Returns one distribution detail per GL account and location. Sales and tax are posted as
    ''' negative amounts and trade debtors as a positive amount, so a balanced result sums to zero.
    ''' Any Exit Try jumps to the final Return with whatever typReturnArr holds at that moment.
    ''' </summary>
    Private Function GetDistribution_ConsignmentInvoice(ByRef typInvDetail As cls_FMS_InvoiceHeader,
                                                        lDocTypeID As Long,
                                                        lJournalHeaderID As Long,
                                                        lGL_PeriodID As Long) _
                                                        As cls_FMS_DistributionDetail()

        ' A bound of -1 gives an empty array, so a caller gets zero details when an early step
        ' fails.
        Dim typReturnArr(-1) As cls_FMS_DistributionDetail

        Try

            ' Running totals keyed "SALES.", "TAX." or "TRADE_DEBTORS." followed by account and
            ' location. Amounts for the same key on different lines are added together instead of
            ' creating separate details.
            Dim dicDistributionDetail As New Dictionary(Of String, Decimal)
            Dim lDebtorsGLAccountID As Long
            Dim lDebtorsGLLocationID As Long
            Dim lTradeDebtorsLocationID As Long
            Dim lTradeDebtorsSpecificLocationID As Long
            Dim lTradeDebtorsSpecificAccountID As Long
            Dim lTradeDebtorsAccountID As Long
            Dim typConsignment As cls_TMS_Consignment = New cls_TMS_Consignment

            Dim lLocationID As Long
            Dim lDepotID As Long
            Dim lAreaID As Long
            Dim sKey As String
            Dim cValue As Decimal
            Dim cNewValue As Decimal
            Dim bDistFleet As Boolean
            Dim bDistRecvDepot As Boolean
            Dim lPricingCodeID As Long
            Dim lFleetExtraChargeID As Long
            Dim lConsignID As Long
            Dim lAccountID As Long
            Dim clsDefaultCust As New clsDefaultValueVar(gtypConnection, "DEBTOR")
            Dim clsDefaultInv As New clsDefaultValueVar(gtypConnection, "INVOICE")

            ' The public entry point already calls Initialise every time. This check only matters
            ' when the method is reached with the class not yet initialised.
            If Not _bInitialised Then
                Initialise()
            End If

            'Obtain Tax Location and Account IDs
            Dim lTaxGLLocationID As Long
            Dim lTaxGLAccountID As Long

            ' With the services module installed, service invoices and service credit notes take
            ' their tax account from the service tax defaults, and other invoice types take the
            ' general tax account. If the tax lookup fails, the result is empty.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.SERVICES_F, gtypConnection) Then

                If Not IsNothing(typInvDetail) Then
                    If typInvDetail.Type_InvCred = _lInvoiceRecType_ServiceInvoiceID Or typInvDetail.Type_InvCred = _lInvoiceRecType_ServiceCreditNoteID Then

                        'Set by DOC Type Definition (Service Tax Defaults)
                        If Not SetServiceTax_GLAccountID_GLLocationID(lTaxGLAccountID, lTaxGLLocationID) Then
                            Exit Try
                        End If
                    Else
                        If Not SetTax_GLAccountID_GLLocationID(lTaxGLAccountID, lTaxGLLocationID) Then
                            Return typReturnArr
                        End If
                    End If
                End If
            Else
                If Not SetTax_GLAccountID_GLLocationID(lTaxGLAccountID, lTaxGLLocationID) Then
                    Return typReturnArr
                End If
            End If

            'Obtain Debtors Location and Account IDs
            'Trade debtors per custinv header
            If Not SetTradeDebtors_GLAccountID_GLLocationID(lTradeDebtorsAccountID, lTradeDebtorsLocationID) Then
                ' Leaving the Try here returns the still-empty array.
                Exit Try
            End If

            'DEFAULTING TRADE DEBTORS Per Customer Group Defaulting
            'By this feature, In Finance > Distribution file default for each group
            'make sure value for Defaults GroupID is set for customers in their respective groups

            Dim lCustomGroup As Long

            ' The customer-group rule is on only when the DEBTOR default TRADEDEBTOR_BY_CUSTGROUP
            ' has the same numeric value as the system's Yes value.
            If Val(clsDefaultCust.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes) Then

                lCustomGroup = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True).CustomGroupID

                'If set, Trade Debtors for this customer Group, else take system default.

                If SetTradeDebtors_ByCustGroup(lCustomGroup, lTradeDebtorsSpecificAccountID, lTradeDebtorsSpecificLocationID) Then
                    ' The group-specific pair is used only when both its account and its location
                    ' are positive. Otherwise the system trade-debtors pair from
                    ' SetTradeDebtors_GLAccountID_GLLocationID applies. Example: group account
                    ' 5012 with location 0 falls back to the system pair.
                    If lTradeDebtorsSpecificAccountID > 0 And lTradeDebtorsSpecificLocationID > 0 Then
                        lDebtorsGLAccountID = lTradeDebtorsSpecificAccountID
                        lDebtorsGLLocationID = lTradeDebtorsSpecificLocationID
                    Else
                        lDebtorsGLAccountID = lTradeDebtorsAccountID
                        lDebtorsGLLocationID = lTradeDebtorsLocationID
                    End If
                Else
                    lDebtorsGLAccountID = lTradeDebtorsAccountID
                    lDebtorsGLLocationID = lTradeDebtorsLocationID
                End If

            Else
                lDebtorsGLAccountID = lTradeDebtorsAccountID
                lDebtorsGLLocationID = lTradeDebtorsLocationID
            End If

            'Retrieve ExtraChargeID for the Pricing Code : Minimum Invoice Amount
            Dim lNewMinimumParamID As Long = Val(gprmParam.GetParamID("PRICING_CODE", ManageParameters.SearchParam_Types.Manual, sNEW_MINIMUM_CONSIGN_AMOUNT,
                                                              ManageParameters.SearchParam_SortByTypes.SortByCode))

            ' These class fields are refreshed on every call.
            ' GetDistribution_ConsignInvoiceMinimum reads _lMinimumInvAmtID and
            ' GetDistribution_ConsignInvoiceAdminFee reads _lAdminFeeServiceCodeID, so both
            ' helpers depend on this block running before the line loop.
            _lMinimumInvAmtID = clsExtraCharge.GetExtraCharge_Code(sMINIMUM_INVOICE_AMOUNT, gtypConnection).ID

            _lNewCNMinimumID = clsExtraCharge.GetExtraChargeID("WHERE PricingCodePID = " & lNewMinimumParamID, gtypConnection)

            _lOnforwardingMinimumInvAmtID = clsExtraCharge.GetExtraCharge_Code(sONFORWARDING_MIN_INVOICE_AMOUNT, gtypConnection).ID

            _lAdminFeeServiceCodeID = clsDefaultInv.GetValue_DefaultValue("WMS_ADMIN_FEE_SERVICE_CODE")

            ' Both flags compare a client preference with the Yes value. bDistFleet sends revenue
            ' through the fleet routine. bDistRecvDepot takes the delivery depot and receiver area
            ' in place of the pickup depot and sender area.
            bDistFleet = (_typClientPref_DebtorInvDist.GetValue_DefaultValue("DISTRIB_REV_BY_FLEET") = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes))
            bDistRecvDepot = (_typClientPref_DebtorInvDist.GetValue_DefaultValue("DISTRIB_REV_RECVDEPOT") = clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes))

            ' Fleet distribution needs the extra charge linked to the FL pricing code and a sales
            ' account from GetSalesGLAccountID. If no account is found, a message is shown and the
            ' empty array is returned.
            If bDistFleet Then
                lPricingCodeID = gprmParam.GetParamID("PRICING_CODE", ManageParameters.SearchParam_Types.Manual, "FL", ManageParameters.SearchParam_SortByTypes.SortByCode)
                lFleetExtraChargeID = clsExtraCharge.GetExtraChargeID("WHERE PricingCodePID = " & lPricingCodeID, gtypConnection)

                lAccountID = GetSalesGLAccountID()
                If lAccountID < 1 Then
                    gchlHandler.MLMsg_Handler("ConsDistribution_2", MsgBoxStyle.Exclamation)
                    Exit Try
                End If
            End If

            'Now we have the location/account combi for Sales

            With typInvDetail
                ' A consolidated invoice can carry many consignments, so its lines are summed per
                ' key. Otherwise only the first line's consignment is used.
                If .ConsolidateInv = YesNoType.Yes Then

                    Dim lGLAccountID As Long
                    For i As Integer = 0 To .InvoiceLines.Length - 1
                        ' NumField7 selects the line kind: 3 is a minimum-amount line and 4 is an
                        ' admin-fee line. Any other value is treated as a consignment line whose
                        ' NumField1 holds the consignment ID.
                        Select Case .InvoiceLines(i).NumField7
                            Case 3 'Minimum Amount
                                'Since Minimum doest not have Consign No, it is handled differently

                                lAccountID = GetSalesGLAccountID()
                                If lAccountID < 1 Then
                                    gchlHandler.MLMsg_Handler("ConsDistribution_2", MsgBoxStyle.Exclamation)
                                    Exit Try
                                End If

                                If Not GetDistribution_ConsignInvoiceMinimum(.InvoiceLines(i), dicDistributionDetail, lDebtorsGLAccountID,
                                                                             lDebtorsGLLocationID, lTaxGLAccountID, lTaxGLLocationID, lAccountID) Then
                                    Exit Try
                                End If

                            Case 4 'Admin Fee
                                'Since Amin Fee does not have Consign No, it is handled differently

                                lAccountID = GetSalesGLAccountID()
                                If lAccountID < 1 Then
                                    gchlHandler.MLMsg_Handler("ConsDistribution_2", MsgBoxStyle.Exclamation)
                                    Exit Try
                                End If

                                If Not GetDistribution_ConsignInvoiceAdminFee(.InvoiceLines(i), dicDistributionDetail, lDebtorsGLAccountID,
                                                                            lDebtorsGLLocationID, lTaxGLAccountID, lTaxGLLocationID, lAccountID) Then
                                    Exit Try
                                End If


                            Case Else
                                lConsignID = .InvoiceLines(i).NumField1

                                ' The consignment record provides the depot, area, SubTotal,
                                ' ExtraCharges and Tax used below.
                                typConsignment = clsConsignment.GetConsignment(lConsignID, gtypConnection, True)
                                If bDistRecvDepot Then
                                    lDepotID = typConsignment.DeliveryDepotID
                                    lAreaID = typConsignment.ReceiverAreaID
                                Else
                                    lDepotID = typConsignment.PickupDepotID
                                    lAreaID = typConsignment.SenderAreaID
                                End If
                                ' When the consignment has no depot on the chosen side, the depot
                                ' is looked up from that side's area. A zero result stops the
                                ' distribution with a message that names the consignment.
                                If lDepotID = 0 Then lDepotID = clsTMS_Depot.GetDepotIDFromPickupDeliveryArea(lAreaID, gtypConnection)

                                If lDepotID = 0 Then
                                    gchlHandler.MLMsg_Handler("ConsignDistribution_2", MsgBoxStyle.Exclamation, typConsignment.Consignment_Number)
                                    Exit Try
                                End If

                                ' GetSalesLocationID maps the depot to a GL location. A result of
                                ' 0 means no mapping exists. The depot code and name are then
                                ' fetched only to build the warning text.
                                lLocationID = GetSalesLocationID(lDepotID)

                                If lLocationID = 0 Then
                                    With New clsTMS_Depot
                                        Dim sDepotCode As String = ""
                                        Dim sDepotName As String = ""
                                        .GetDetails(lDepotID, sDepotCode, sDepotName, "", "",
                                                    AdvancedTextBox.eSearchField.ObjectID, gtypConnection.chlHandler)
                                        gchlHandler.MLMsg_Handler("ConsignDistribution_1", MsgBoxStyle.Exclamation,
                                                            sDepotCode & " - " & sDepotName)
                                        Exit Try
                                    End With
                                End If


                                If bDistFleet Then

                                    ' In fleet mode the fleet routine adds the sales and
                                    ' extra-charge entries for this consignment to the shared
                                    ' dictionary. lAccountID here is the one fetched before the
                                    ' loop, or the one set by the last minimum or admin-fee line.
                                    If Not GetDistribution_ConsignByFleet(typConsignment, lDepotID, lLocationID, dicDistributionDetail,
                                                                          lFleetExtraChargeID, lAccountID) Then

                                        Exit Try
                                    End If
                                Else

                                    ' Without fleet distribution, each consignment supplies its
                                    ' own sales account. A value below 1 ends the run with no
                                    ' message from this method.
                                    lAccountID = GetConsignmentSalesAccountID(lConsignID)

                                    If lAccountID < 1 Then
                                        Exit Try
                                    End If

                                    'Check if area already exists in Dictionary
                                    sKey = "SALES." & lAccountID & "." & lLocationID

                                    If Not dicDistributionDetail.ContainsKey(sKey) Then
                                        dicDistributionDetail.Add(sKey, 0)
                                    End If

                                    cValue = dicDistributionDetail(sKey)
                                    ' Sales is credited, so SubTotal is negated. Example: SubTotal
                                    ' 100 adds -100 to the SALES key for this account and
                                    ' location.
                                    cNewValue = cValue + (typConsignment.SubTotal * -1D)

                                    'Add to dictionary
                                    dicDistributionDetail(sKey) = cNewValue

                                    'Now add Costs to Distribution detail
                                    GetDistribution_ConsignmentExtraCharges(typConsignment, lLocationID, lAccountID, dicDistributionDetail)
                                End If

                                'Tax
                                'Add to dictionary
                                sKey = "TAX." & lTaxGLAccountID & "." & lTaxGLLocationID

                                If Not dicDistributionDetail.ContainsKey(sKey) Then
                                    dicDistributionDetail.Add(sKey, 0)
                                End If

                                cValue = dicDistributionDetail(sKey)
                                ' Tax from every consignment accumulates in a single TAX key,
                                ' because all of them share the one tax account and location.
                                cNewValue = cValue + (typConsignment.Tax * -1D)

                                'Add to dictionary
                                dicDistributionDetail(sKey) = cNewValue

                                'Trade Debtors
                                'Add to dictionary
                                sKey = "TRADE_DEBTORS." & lDebtorsGLAccountID & "." & lDebtorsGLLocationID

                                If Not dicDistributionDetail.ContainsKey(sKey) Then
                                    dicDistributionDetail.Add(sKey, 0)
                                End If

                                cValue = dicDistributionDetail(sKey)
                                ' Trade debtors receives the gross amount. Example: SubTotal 100,
                                ' ExtraCharges 10 and Tax 11 add +121. This balances -100 sales
                                ' and -11 tax only if the extra-charge entries for the consignment
                                ' total -10.
                                cNewValue = cValue + (typConsignment.SubTotal + typConsignment.ExtraCharges + typConsignment.Tax)

                                'Add to dictionary
                                dicDistributionDetail(sKey) = cNewValue
                        End Select

                        'light weight check to ensure distribution consists all entries + exchargeby tax
                        Dim cDistCheckValue As Decimal = 0

                        For Each sDistKey As String In dicDistributionDetail.Keys
                            cDistCheckValue += dicDistributionDetail.Item(sDistKey)
                        Next

                        ' Minimum lines are reported by invoice number alone, and other lines by
                        ' consignment number and invoice number. The message is shown to the user
                        ' and also written to the error log.
                        If cDistCheckValue <> 0 Then
                            'error log back here. total value should be zero in distribution else there is some problem to be addressed.
                            If .InvoiceLines(i).NumField7 = 3 Then
                                gchlHandler.MLMsg_Handler("ConsignDistribution_5", MsgBoxStyle.Exclamation, typInvDetail.InvoiceNo)
                                gchlHandler.LogError(Reflection.MethodBase.GetCurrentMethod().Name,
                                                     gchlHandler.GetMLMessage("ConsignDistribution_5", typInvDetail.InvoiceNo))
                            Else
                                gchlHandler.MLMsg_Handler("ConsignDistribution_4", MsgBoxStyle.Exclamation, typConsignment.Consignment_Number, typInvDetail.InvoiceNo)
                                gchlHandler.LogError(Reflection.MethodBase.GetCurrentMethod().Name,
                                                     gchlHandler.GetMLMessage("ConsignDistribution_4", typConsignment.Consignment_Number, typInvDetail.InvoiceNo))
                            End If

                            ' The detail array is built only after the loop finishes. So an
                            ' imbalance or failure on any line returns an empty array, even if
                            ' earlier lines were fine.
                            Exit Try
                        End If

                    Next

                    If Not IsNothing(dicDistributionDetail) Then
                        'Create distribution array from Dictionary details

                        For Each sDistKey As String In dicDistributionDetail.Keys
                            cValue = dicDistributionDetail(sDistKey)
                            ' Keys have the form "PREFIX.account.location". Part 1 becomes the
                            ' account and part 2 the location. The
                            ' prefix only keeps SALES, TAX and TRADE_DEBTORS totals in
                            ' separate buckets and is dropped here.
                            lGLAccountID = Val(Split(sDistKey, ".")(1))
                            lLocationID = Val(Split(sDistKey, ".")(2))

                            ' ReDim Preserve with the current Length as the upper bound grows the
                            ' array by one element. Example: Length 2 becomes indices 0 to 2, and
                            ' the new detail goes into index 2.
                            ReDim Preserve typReturnArr(typReturnArr.Length)
                            ' Arguments go to GetDistDetail in the order value, date, document ID,
                            ' document type, location, account, journal header, period. Location
                            ' comes before account.
                            typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(cValue, .DateField1, .ID, lDocTypeID, lLocationID, lGLAccountID, lJournalHeaderID,
                                                                              lGL_PeriodID)
                        Next
                    End If

                Else
                    ' With no invoice lines, lConsignID keeps its previous value of 0 and that ID
                    ' is passed to GetConsignment.
                    If .InvoiceLines.Length > 0 Then
                        lConsignID = .InvoiceLines(0).NumField1
                    End If

                    ' Unlike the consolidated path, the sales account is fetched here before the
                    ' depot is resolved, and a zero depot does not stop processing before
                    ' GetSalesLocationID is called.
                    typConsignment = clsConsignment.GetConsignment(lConsignID, gtypConnection, True)
                    lAccountID = GetConsignmentSalesAccountID(lConsignID)

                    If bDistRecvDepot Then
                        lDepotID = typConsignment.DeliveryDepotID
                        lAreaID = typConsignment.ReceiverAreaID
                    Else
                        lDepotID = typConsignment.PickupDepotID
                        lAreaID = typConsignment.SenderAreaID
                    End If
                    If lDepotID = 0 Then lDepotID = clsTMS_Depot.GetDepotIDFromPickupDeliveryArea(lAreaID, gtypConnection)

                    lLocationID = GetSalesLocationID(lDepotID)

                    If lLocationID = 0 Then
                        With New clsTMS_Depot
                            Dim sDepotCode As String = ""
                            Dim sDepotName As String = ""
                            .GetDetails(lDepotID, sDepotCode, sDepotName, "", "",
                                        AdvancedTextBox.eSearchField.ObjectID, gtypConnection.chlHandler)
                            gchlHandler.MLMsg_Handler("ConsignDistribution_1", MsgBoxStyle.Exclamation,
                                                sDepotCode & " - " & sDepotName)
                            Exit Try
                        End With
                    End If

                    ' Fleet mode builds the array from the dictionary that
                    ' GetDistribution_ConsignByFleet fills with sales and extra charges, to
                    ' which tax and trade debtors are added here. Unlike the consolidated path,
                    ' there is no zero-sum check before it is returned.
                    If bDistFleet Then

                        If Not GetDistribution_ConsignByFleet(typConsignment, lDepotID, lLocationID, dicDistributionDetail,
                                                              lFleetExtraChargeID, lAccountID) Then

                            Exit Try
                        End If
                        ' Assigning through the indexer creates the key or overwrites it rather
                        ' than adding to it. With a single consignment, tax and trade debtors are
                        ' each set once, from that consignment's Tax and gross total.
                        dicDistributionDetail("TAX." & lTaxGLAccountID & "." & lTaxGLLocationID) = typConsignment.Tax * -1D
                        dicDistributionDetail("TRADE_DEBTORS." & lDebtorsGLAccountID & "." & lDebtorsGLLocationID) = typConsignment.SubTotal + typConsignment.ExtraCharges + typConsignment.Tax
                        If Not IsNothing(dicDistributionDetail) Then
                            'Create distribution array from Dictionary details

                            For Each sDistKey As String In dicDistributionDetail.Keys
                                cValue = dicDistributionDetail(sDistKey)
                                Dim lGLAccountID As Long = Val(Split(sDistKey, ".")(1))
                                lLocationID = Val(Split(sDistKey, ".")(2))

                                ReDim Preserve typReturnArr(typReturnArr.Length)
                                typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(cValue, .DateField1, .ID, lDocTypeID, lLocationID, lGLAccountID,
                                                                                  lJournalHeaderID, lGL_PeriodID)
                            Next
                        End If
                    Else

                        ' Without fleet distribution the entries come from the invoice header
                        ' totals (SubTotal, TotalTax, TotalExtras) and the consignment's extra
                        ' charge lines, and there is no balance check on this path.
                        ReDim Preserve typReturnArr(typReturnArr.Length)
                        ' Sales is posted straight from the invoice header SubTotal and goes into
                        ' the array before any dictionary entries. This places the header sales
                        ' line first, followed by the extra-charge lines.
                        typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(.SubTotal * -1D, .DateField1, .ID, lDocTypeID, lLocationID, lAccountID,
                                                                                     lJournalHeaderID, lGL_PeriodID)
                        'Now add Costs to Distribution detail
                        GetDistribution_ConsignmentExtraCharges(typConsignment, lLocationID, lAccountID, dicDistributionDetail)
                        For Each sDistKey As String In dicDistributionDetail.Keys
                            ReDim Preserve typReturnArr(typReturnArr.Length)
                            ' Each extra-charge key is split the same way as in the consolidated
                            ' path: the third part is the location and the second part is the
                            ' account.
                            typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(dicDistributionDetail(sDistKey), .DateField1, .ID, lDocTypeID, Val(Split(sDistKey, ".")(2)), Val(Split(sDistKey, ".")(1)), lJournalHeaderID, lGL_PeriodID)
                        Next

                        'Tax
                        ReDim Preserve typReturnArr(typReturnArr.Length)
                        ' Header TotalTax is credited to the tax account and location resolved at
                        ' the start.
                        typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(.TotalTax * -1D, .DateField1, .ID, lDocTypeID, lTaxGLLocationID, lTaxGLAccountID,
                                                                          lJournalHeaderID, lGL_PeriodID)


                        ' Trade debtors gets the gross. Example: SubTotal 200, TotalExtras 15
                        ' and TotalTax 21.50 post +236.50, against -200 sales, -15 extra
                        ' charges and -21.50 tax.
                        cValue = .SubTotal + .TotalExtras + .TotalTax

                        'Create Trade Debtor Detail
                        ReDim Preserve typReturnArr(typReturnArr.Length)
                        typReturnArr(typReturnArr.Length - 1) = MyBase.GetDistDetail(cValue, .DateField1, .ID, lDocTypeID, lDebtorsGLLocationID,
                                                                          lDebtorsGLAccountID, lJournalHeaderID, lGL_PeriodID)
                    End If
                End If

            End With

        Catch ex As Exception
            ' Any exception is reported through the critical handler. The method then returns
            ' whatever entries typReturnArr holds at that point, which on the single-consignment
            ' path may already include some details.
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnArr

    End Function

    ''' <summary>
    ''' The public entry point. It always re-initialises the class, then sends the invoice to either
    ''' the credit builder or the invoice builder. Both return the detail array directly, and the
    ''' empty array below is returned only after an exception.
    ''' </summary>
    Public Overrides Function GetDistributionDetail_ConsInvoice(lDocTypeID As Long,
                                                                lJournalHeaderID As Long,
                                                                lGL_PeriodID As Long,
                                                                typInvDetail As cls_FMS_InvoiceHeader) _
                                                                As cls_FMS_DistributionDetail()

        Dim typReturnArr(-1) As cls_FMS_DistributionDetail

        Try
            Initialise()

            ' A credit is recognised only by the first line having NumField7 = 2.
            If typInvDetail.InvoiceLines IsNot Nothing AndAlso typInvDetail.InvoiceLines.Length > 0 AndAlso typInvDetail.InvoiceLines(0).NumField7 = 2 Then

                ' An empty or missing line list falls through to the invoice builder, which then
                ' handles the document as an invoice.
                Return GetDistribution_ConsignmentCredit(typInvDetail, lDocTypeID, lJournalHeaderID, lGL_PeriodID)

            End If

            'Get Distribution for ConsignmentInvoice
            Return GetDistribution_ConsignmentInvoice(typInvDetail, lDocTypeID, lJournalHeaderID, lGL_PeriodID)

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnArr

    End Function

    ''' <summary>
    ''' Adds an admin-fee line to the shared dictionary: NumField2 as a sales credit, NumField3 as a
    ''' tax credit, and Amount as a trade-debtors debit. It returns False, and the caller stops,
    ''' when the location preference is missing or an exception occurs.
    ''' </summary>
    Private Function GetDistribution_ConsignInvoiceAdminFee(typInvLine As cls_FMS_InvoiceLines,
                                                       dicDistributionDetail As Dictionary(Of String, Decimal),
                                                       lTradeDebtorsGLAccountID As Long,
                                                       lTradeDebtorsGLLocationID As Long,
                                                       lTaxGLAccountID As Long,
                                                       lTaxGLLocationID As Long,
                                                       lSalesGLAccountID As Long) As Boolean
        Try
            Dim sKey As String = ""
            Dim lAdminFeeGLAccountID As Long
            Dim lAdminFeeGLLocationID As Long

            'Obtain Admin Fee GL Account and Location IDs
            lAdminFeeGLAccountID = clsParamVar.GetValue(gtypConnection, "SERVICE_CODE", ManageParameters.ReturnTypes.Desc_Name, _lAdminFeeServiceCodeID, ManageParameters.ReturnTypes.ID)
            ' The sales location for admin fees comes from the ADMIN_FEE_LOCATION preference. Zero
            ' means it is not configured, and the line is rejected with a message.
            lAdminFeeGLLocationID = Val(_typClientPref_DebtorInvDist.GetValue("ADMIN_FEE_LOCATION", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            If lAdminFeeGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("ConsignDistribution_8", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The key combines the sales account passed in by the caller with the admin-fee
            ' location. Admin fees therefore merge with any other sales posted to that same
            ' account and location.
            sKey = "SALES." & lSalesGLAccountID & "." & lAdminFeeGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            Dim cValue As Decimal = dicDistributionDetail(sKey)
            Dim cNewValue As Decimal = cValue + CDec(typInvLine.NumField2 * -1)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue

            'Tax
            'Add to dictionary
            sKey = "TAX." & lTaxGLAccountID & "." & lTaxGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            cValue = dicDistributionDetail(sKey)
            cNewValue = cValue + CDec(typInvLine.NumField3 * -1)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue

            'Trade Debtors
            'Add to dictionary
            sKey = "TRADE_DEBTORS." & lTradeDebtorsGLAccountID & "." & lTradeDebtorsGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            cValue = dicDistributionDetail(sKey)
            ' The line balances only when Amount equals NumField2 plus NumField3. Example:
            ' NumField2 50, NumField3 5 and Amount 55 add -50, -5 and +55. Otherwise the caller's
            ' zero-sum check rejects the invoice.
            cNewValue = cValue + CDec(typInvLine.Amount)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue

            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like the admin-fee helper, but takes its sales location from the MIN_INVOICE_LOCATION
    ''' preference. It credits NumField2 to sales and NumField3 to tax and debits Amount to trade
    ''' debtors in the shared dictionary.
    ''' </summary>
    Private Function GetDistribution_ConsignInvoiceMinimum(typInvLine As cls_FMS_InvoiceLines,
                                                               dicDistributionDetail As Dictionary(Of String, Decimal),
                                                               lTradeDebtorsGLAccountID As Long,
                                                               lTradeDebtorsGLLocationID As Long,
                                                               lTaxGLAccountID As Long,
                                                               lTaxGLLocationID As Long,
                                                               lSalesGLAccountID As Long) As Boolean

        Try
            Dim sKey As String = ""
            Dim lMinimumGLAccountID As Long
            Dim lMinimumGLLocationID As Long

            'Obtain Minimum GL Account and Location IDs
            lMinimumGLAccountID = clsExtraCharge.GetExtraCharge_ID(_lMinimumInvAmtID, gtypConnection).GLAccountID
            lMinimumGLLocationID = Val(_typClientPref_DebtorInvDist.GetValue("MIN_INVOICE_LOCATION", clsDefaultValueVar.EnumReturnValue.DefaultValue))


            ' A missing minimum-invoice location rejects the line with a message. The caller then
            ' returns an empty distribution.
            If lMinimumGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("ConsignDistribution_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            sKey = "SALES." & lSalesGLAccountID & "." & lMinimumGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            Dim cValue As Decimal = dicDistributionDetail(sKey)
            Dim cNewValue As Decimal = cValue + CDec(typInvLine.NumField2 * -1)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue

            'Tax
            'Add to dictionary
            sKey = "TAX." & lTaxGLAccountID & "." & lTaxGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            cValue = dicDistributionDetail(sKey)
            cNewValue = cValue + CDec(typInvLine.NumField3 * -1)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue


            'Trade Debtors
            'Add to dictionary
            sKey = "TRADE_DEBTORS." & lTradeDebtorsGLAccountID & "." & lTradeDebtorsGLLocationID

            If Not dicDistributionDetail.ContainsKey(sKey) Then
                dicDistributionDetail.Add(sKey, 0)
            End If

            cValue = dicDistributionDetail(sKey)
            ' Example: NumField2 30, NumField3 3 and Amount 33 add -30 sales, -3 tax and +33 trade
            ' debtors. This keeps the dictionary total at zero for the caller's check.
            cNewValue = cValue + CDec(typInvLine.Amount)

            'Add to dictionary
            dicDistributionDetail(sKey) = cNewValue

            Return True
        Catch ex As Exception
            ' Errors are reported here and turned into False, so the caller returns an empty
            ' distribution instead of failing with an exception.
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try


    End Function

End Class
