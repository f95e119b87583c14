' Reads the client's debtor invoice distribution preferences and the general ledger parameter
' tables, and stores the resulting flags and parameter IDs in fields of clsGeneralLedger.
' InitialiseVariables first turns four Yes/No preferences into Boolean flags, then looks up the
' two route type parameter IDs. It then maps each GL_MATRIX_NAME row onto an ID field by its Code,
' and each INVOICE_RECORD_TYPE row onto an invoice record type field by its Numfield1 value. The
' steps run in that order, and an empty dataset or any exception stops the method early, leaving
' later fields as they were.
Option Explicit On
Imports DBConnector
Imports System.Reflection
Imports CommonLibrary
Imports DBStructure
Imports ManageParameters
Imports CentralHandlerLibrary

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

    ' As per request, these client specific post invoice distributions must be built into the system.
    ' As such, these post invoice distributions are defined as global constants and are tied to specific parameter codes.

    ' Debtor account distributions
    Private Const sSALES_ACCOUNT_FOR_CONSOL_CONS As String = "SALES_ACC_FOR_CONSOL_CONS"
    Private Const sSALES_ACCOUNT_BY_ROUTE_TYPE As String = "SALES_ACC_BY_ROUTE_TYPE"
    Private Const sSALES_ACCOUNT_BY_FREIGHT_TYPE As String = "SALES_ACC_BY_FREIGHT_TYPE"
    Private Const sCOGS_SALES_FREIGHT_ACCT As String = "COGS_SALES_FREIGHT_ACCT"
    Private Const sSALES_FREIGHT_PROVISION_ACCT As String = "SALES_FREIGHT_PROVISION_ACCT"
    Private Const sSALES_COGS As String = "SALES_COGS"
    Private Const sSALES_RAW_STOCK As String = "SALES_RAW_STOCK"
    Private Const sSALES_LABOUR As String = "SALES_LABOUR"
    Private Const sSALES_LABOUR_VARIANCE As String = "SALES_LABOUR_VARIANCE"
    Private Const sSALES_ACCOUNT As String = "SALES_ACC"
    Private Const sSALES_LOCATION As String = "SALES_LOC"
    Private Const sDEFAULT_SALES_LOCATION As String = "SALES_LOC_DEFAULT"
    Private Const sTAX As String = "TAX"
    Private Const sSERVICETAX As String = "SERVICETAX"
    Private Const sTRADE_DEBTORS As String = "TRADE_DEBTORS"
    Private Const sTRADE_DEBTORS_BYCUSTGROUP As String = "TRADE_DEBTORS_BY_CUSTGROUP"
    Private Const sFOREIGN_CURRENCY_ROUNDING As String = "FOREIGN_CURRENCY_ROUNDING"
    Private Const sFOREIGN_TRADE_DEBTOR As String = "FOREIGN_TRADE_DEBTOR"
    Private Const sFOREIGN_TRADE_CREDITOR As String = "FOREIGN_TRADE_CREDITOR"
    Private Const sFOREIGN_CURRENCY_REALISED_LOSS As String = "FOREIGN_CURRENCY_REALISED_LOSS"

    ' Stock Post distributions
    Private Const sWAREHOUSE_LOCATION As String = "WAREHOUSE_LOCATION"
    Private Const sSTOCK_SALES As String = "STOCK_SALES"
    Private Const sSALES_PRODUCT_TYPE As String = "SALES_PRODUCT_TYPE"
    Private Const sCUST_GROUP_SALES As String = "CUST_GROUP_SALES"
    Private Const sCUST_GROUP_DISCOUNT As String = "CUST_GROUP_DISCOUNT"
    Private Const sSALES_DISCOUNT As String = "SALES_DISCOUNT"
    Private Const sSALES_EC_DISCOUNT As String = "SALES_EC_DISCOUNT"
    ' Post Cost Centres
    Private Const sHEAD_OFFICE_COST_CENTRE As String = "HEAD_OFFICE_COST_CENTRE"
    Private Const sDEPOT_COST_CENTRE As String = "DEPOT_COST_CENTRE"
    Private Const sSUSPENSE As String = "SUSPENSE"

    ' Declare Post Suspense distributions

    '    ----------------- Declare GL params for Invoice Record type codes. ---------------------

    Private Const sSETTLEMENT_DISCOUNT As String = "SETT_DISCOUNT"
    Private Const sCASHRECEIPT_WTAX As String = "CASHRECEIPT_WTAX"
    Private Const sCASHRECEIPT_ADJUSTMENTS As String = "CASHRECEIPT_ADJUSTMENTS"

    ' ************************* CREDITOR ******************************************************* ' 
    ' Creditor Account distributions
    Private Const sCREDTAX As String = "TAX_PURCHASE"
    Private Const sCREDSERVICETAX As String = "SERVICETAX_PURCHASE"
    Private Const sTRADE_CREDITORS As String = "TRADE_CREDITOR"
    Private Const sTRADE_CREDITORS_BY_CREDGROUP As String = "TRADE_CREDITORS_BY_CREDGROUP"
    Private Const sDISCOUNT_PURCHASE As String = "DISCOUNT_PURCHASE"

    Private Const sCREDPAYMENT_WTAX As String = "CREDPAYMENT_WTAX"
    Private Const sCREDPAYMENT_ADJUSTMENTS As String = "CREDPAYMENT_ADJUSTMENTS"
    Private Const sWARRANTY_CLAIM As String = "WARRANTY_CLAIM"

    'Purchasing Account distributions

    Private Const sASSET_DEPR_DEFAULT As String = "ASSET_DEPR_DEFAULT"
    Private Const sASSET_DEPR_CATEG As String = "ASSET_DEPR_CATEG"

    ''' <summary>
    ''' This is not a GL_MATRIX_NAME code but the parameter table name passed to GetParamID, where
    ''' codes "0" and "1" give the local and shipping route type IDs.
    ''' </summary>
    Private Const sMATRIX_TABLE_ROUTE_TYPE As String = "ROUTE_TYPE"

    ''' <summary>
    ''' Sets the preference flags only to True and never back to False, so on a repeated call a flag
    ''' that was True stays True even if its preference has since changed, unless the freight rule
    ''' clears the route flag.
    ''' </summary>
    Public Sub InitialiseVariables()

        Dim dstParam As DataSet
        Dim strCode As String
        Dim lngCtr As Integer
        Dim dblVal As Double

        Try
            ' Every preference below is read as a Value from this one
            ' DEBTORS_INVOICE_DISTRIBUTIONS default value group.
            _typClientPref_DebtorInvDist = New clsDefaultValueVar(gtypConnection, "DEBTORS_INVOICE_DISTRIBUTIONS")

            ' A fresh dictionary replaces any earlier one, so entries held from a previous call
            ' are no longer reachable through dctParam.
            dctParam = New Dictionary(Of Long, cls_Param)

            ' Both sides go through Val, so the match is numeric rather than textual; a stored
            ' "1.0" equals a Yes code of "1".
            If Val(_typClientPref_DebtorInvDist.GetValue("USE_SALES_ACCT_BY_ROUTE_TYPE", clsDefaultValueVar.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(gtypConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.CODE)) Then
                _bUseSalesAccountByRouteType = True
            End If

            ' This check must come after the route type check, because it clears the route flag.
            ' For example, if both preferences are Yes, the flags end as freight True and route
            ' False.
            If Val(_typClientPref_DebtorInvDist.GetValue("USE_SALES_ACCT_BY_FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(gtypConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.CODE)) Then
                _bUseSalesAccountByFreightType = True
                ' Clear the route type flag to prevent both options infringing on each other.
                _bUseSalesAccountByRouteType = False
            End If

            ' Independent of the route and freight flags; it may be True alongside either of them.
            If Val(_typClientPref_DebtorInvDist.GetValue("USE_SALES_ACC_FOR_CONSOL_CONS", clsDefaultValueVar.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(gtypConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.CODE)) Then
                _bUseSalesAccForConsolCons = True
            End If

            ' Only sets the flag; the default sales location ID it relates to is filled from
            ' GL_MATRIX_NAME further down.
            If Val(_typClientPref_DebtorInvDist.GetValue("USE_DEFAULT_SALESLOCATION", clsDefaultValueVar.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(gtypConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.CODE)) Then
                _bUseDefaultSalesLocation = True
            End If

            ' Obtain param ID's for small & large routes
            _lRouteType_Local = CLng(Val(gprmParam.GetParamID(sMATRIX_TABLE_ROUTE_TYPE, ManageParameters.SearchParam_Types.g_ePARAM_CODE, "0", ManageParameters.SearchParam_SortByTypes.g_eSORT_DEFAULT).ToString))

            ' Like the local lookup above, the returned ID is passed through ToString, Val and
            ' CLng, so any value GetParamID returns ends up as a Long, and text that does not
            ' start with a number becomes 0.
            _lRouteType_Shipping = CLng(Val(gprmParam.GetParamID(sMATRIX_TABLE_ROUTE_TYPE, ManageParameters.SearchParam_Types.g_ePARAM_CODE, "1", ManageParameters.SearchParam_SortByTypes.g_eSORT_DEFAULT).ToString))

            ' The route type IDs and preference flags are already set at this point, so they
            ' survive if this dataset turns out to be empty.
            dstParam = gprmParam.GetParamDataset("GL_MATRIX_NAME", True, False)
            ' On an empty dataset the error is reported and the method exits, so none of the
            ' matrix IDs or invoice record type IDs are filled in this call.
            If gdbcConnector.DatasetIsEmpty(dstParam) = TriState.True Then
                gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' Each row is matched on its Code. Codes that match no constant are ignored, and if
            ' two rows share a code, the later row's ID overwrites the earlier one.
            For lngCtr = 0 To dstParam.Tables(0).Rows.Count - 1
                strCode = dstParam.Tables(0).Rows(lngCtr).Item("Code").ToString
                Select Case strCode
                    '******************************  DEBTOR ******************************************** 
                    Case sSALES_ACCOUNT
                        ' Every case stores the row's ID column cast to Long. An ID that cannot be
                        ' cast throws, and the exception is caught at the end of the method, so
                        ' later rows and the invoice record types are not loaded.
                        _lSalesAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_ACCOUNT_BY_ROUTE_TYPE
                        _lSalesAcctByRouteTypeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_ACCOUNT_BY_FREIGHT_TYPE
                        _lSalesAcctByFreightTypeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_ACCOUNT_FOR_CONSOL_CONS
                        _lSalesAcctForConsolConsID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_LOCATION
                        _lSalesLocationID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sDEFAULT_SALES_LOCATION
                        _lDefaultSalesLocationID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sTAX
                        _lTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSERVICETAX
                        _lServiceTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sTRADE_DEBTORS
                        _lTradeDebtorsAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sTRADE_DEBTORS_BYCUSTGROUP
                        _lTradeDebtorsByCustGroupAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sFOREIGN_CURRENCY_ROUNDING
                        _lForeignRoundingCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sFOREIGN_TRADE_DEBTOR
                        _lForeignTradeDebtorCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sFOREIGN_TRADE_CREDITOR
                        _lForeignTradeCreditorCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sFOREIGN_CURRENCY_REALISED_LOSS
                        ' Holds the row ID like the other cases, despite the name lacking an ID
                        ' suffix.
                        _lForeignCurrencyRealisedLoss = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sWAREHOUSE_LOCATION
                        _lWarehouseLocationID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSTOCK_SALES
                        _lStockSalesCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_PRODUCT_TYPE
                        _lSalesProductTypeCodeMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCUST_GROUP_SALES
                        _lCustGroupSalesCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCUST_GROUP_DISCOUNT
                        _lCustGroupDiscountCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCASHRECEIPT_WTAX
                        _lCashReceipt_WTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCASHRECEIPT_ADJUSTMENTS
                        _lCashReceipts_AdjustmentsAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_DISCOUNT
                        _lSalesDiscountAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_EC_DISCOUNT
                        _lSalesECDiscountAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sHEAD_OFFICE_COST_CENTRE
                        _lHeadOfficeCostCentreID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sDEPOT_COST_CENTRE
                        _lDepotCostCentreID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCOGS_SALES_FREIGHT_ACCT
                        ' The cases from here to the labour variance case store IDs of matrix rows
                        ' rather than of single accounts, though the assignment is the same row ID
                        ' cast.
                        _lCOGSSalesFreightAccountMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_FREIGHT_PROVISION_ACCT
                        _lSalesFreightProvisionAccountMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_COGS
                        _lSalesCogsMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_RAW_STOCK
                        _lSalesRawStockMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_LABOUR
                        _lSalesLabourMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sSALES_LABOUR_VARIANCE
                        _lSalesLabourVarianceMatrixID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)

                        ' ********************************* CREDITOR ********************************************* ' 
                    Case sCREDTAX
                        ' Creditor side codes are separate from their debtor counterparts; for
                        ' example, TAX_PURCHASE fills a different field from TAX.
                        _lCredTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCREDSERVICETAX
                        _lCredServiceTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sTRADE_CREDITORS
                        _lTradeCreditorsAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sTRADE_CREDITORS_BY_CREDGROUP
                        _lTradeCreditorsByCredGroupAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sDISCOUNT_PURCHASE
                        _lCredDiscAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)

                    Case sCREDPAYMENT_WTAX
                        _lCredPayment_WTaxAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sCREDPAYMENT_ADJUSTMENTS
                        _lCredPayment_AdjustmentsAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sWARRANTY_CLAIM
                        _lWarrantyClaimAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)

                    Case sSETTLEMENT_DISCOUNT
                        ' The settlement discount code is handled in this same loop even though
                        ' its constant is declared with the invoice record type group.
                        _lSettlementDiscountAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)

                    Case sASSET_DEPR_DEFAULT
                        _lAssetDeprDefaultID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case sASSET_DEPR_CATEG
                        _lAssetDeprCategID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)

                        '*************************** FOR SUSPENSES ****************************************** ' 
                    Case sSUSPENSE
                        ' Filled only when a SUSPENSE row exists; otherwise the field keeps
                        ' whatever value it had before the call.
                        _lSuspenseAcctCodeID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                End Select
            Next lngCtr

            ' Reached only when the matrix load succeeded. The same empty check applies, and
            ' exiting here leaves the matrix IDs loaded but the invoice record type IDs unset.
            dstParam = gprmParam.GetParamDataset("INVOICE_RECORD_TYPE", True, False)
            If gdbcConnector.DatasetIsEmpty(dstParam) = TriState.True Then
                gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' Converted to Switch for better access to appropriate variables when
            ' changes different types of invoices/posting down the track.
            For lngCtr = 0 To dstParam.Tables(0).Rows.Count - 1
                ' The record type is chosen by the numeric Numfield1 column, not by Code. Val
                ' parses the text, so "2" selects the credit note case.
                dblVal = Val(dstParam.Tables(0).Rows(lngCtr).Item("Numfield1").ToString)
                ' Only the values 1, 2, 4 and 5 are mapped. A row whose Numfield1 is 3, 2.5 or
                ' non-numeric matches no case and is skipped.
                Select Case dblVal
                    Case 1 ' INVOICE
                        _lInvoiceRecType_InvoiceID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case 2 ' CREDIT NOTE
                        _lInvoiceRecType_CreditNoteID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case 4 ' SERVICE INVOICE
                        _lInvoiceRecType_ServiceInvoiceID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                    Case 5 ' SERVICE CREDIT NOTE
                        _lInvoiceRecType_ServiceCreditNoteID = CType(dstParam.Tables(0).Rows(lngCtr).Item("ID"), Long)
                End Select
            Next lngCtr
        Catch ex As Exception
            ' The error is reported under this method's name and the method then returns normally,
            ' so callers get no exception and any fields assigned before the failure keep their
            ' new values.
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
