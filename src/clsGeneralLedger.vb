Imports ManageParameters
Partial Public Class clsGeneralLedger

    '******************************************************************************
    '*  Implements the client specific clsGeneralLedger.
    '*  Contains functions and subs that are used to assign the GL Matrix Values
    '*  to the variables in the Report class.
    '******************************************************************************
    Private _bInitialised As Boolean = False
    ''' <summary>
    ''' Shared by every instance of the class, while the initialised flag is per instance, so each
    ''' new instance runs Initialise again even though this dictionary is common to all of them.
    ''' </summary>
    Private Shared dctParam As Dictionary(Of Long, cls_Param)
    Private _typClientPref_DebtorInvDist As DBStructure.clsDefaultValueVar

    ''' <summary>
    ''' These switches stay False until Initialise sets them, so any code that reads them earlier
    ''' takes the default path.
    ''' </summary>
    Private _bUseSalesAccountByRouteType As Boolean = False
    Private _bUseSalesAccountByFreightType As Boolean = False
    Private _bUseSalesAccForConsolCons As Boolean = False
    Private _bUseDefaultSalesLocation As Boolean = False

    Private _lRouteType_Shipping As Long = 0 'ID of shipping route type (used to determine route type for consignments)
    Private _lRouteType_Local As Long = 0 'ID of local route type (used to get local delivery note account)

    Public Overrides Sub Initialise()

        Try

            ' A repeat call returns here, so the values loaded on the first successful call are
            ' kept and not read again.
            If _bInitialised Then Exit Sub

            Call InitialiseVariables()
            Call InitialiseMatrix()
            ' Set only after both steps finish. If either throws, the flag stays False and the
            ' next call to Initialise runs both steps again.
            _bInitialised = True
        Catch ex As Exception
            ' The error is reported and not rethrown, so the caller carries on. Fields set before
            ' the failure keep their values and the rest keep their defaults until a later
            ' Initialise succeeds.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    'Sales Variables
    Private _lSalesAcctCodeID As Long
    ''' <summary>
    ''' The matrix IDs below stay 0 until Initialise assigns them.
    ''' </summary>
    Private _lSalesAcctForConsolConsID As Long
    Private _lSalesAcctByRouteTypeID As Long
    Private _lSalesAcctByFreightTypeID As Long
    Private _lCOGSSalesFreightAccountMatrixID As Long = 0
    Private _lSalesFreightProvisionAccountMatrixID As Long = 0
    Private _lSalesCogsMatrixID As Long
    Private _lSalesRawStockMatrixID As Long
    Private _lSalesLabourMatrixID As Long
    Private _lSalesLabourVarianceMatrixID As Long
    Private _lSalesLocationID As Long
    Private _lDefaultSalesLocationID As Long
    Private _lTaxAcctCodeID As Long
    Private _lServiceTaxAcctCodeID As Long
    Private _lTradeDebtorsAcctCodeID As Long
    Private _lTradeDebtorsByCustGroupAcctCodeID As Long
    Private _lForeignTradeDebtorCodeID As Long
    Private _lForeignRoundingCodeID As Long
    Private _lForeignCurrencyRealisedLoss As Long
    Private _lWarehouseLocationID As Long 'Account Matrix Warehouse Location
    Private _lStockSalesCodeID As Long 'Account Matrix stock sales
    Private _lSalesProductTypeCodeMatrixID As Long 'Account Matrix Sales Product Type
    Private _lCustGroupSalesCodeID As Long 'Account Matrix Customer Group Sales
    Private _lCustGroupDiscountCodeID As Long
    Private _lSalesDiscountAcctCodeID As Long 'Account Matrix Sales Discount Account
    Private _lSalesECDiscountAcctCodeID As Long 'Account Matrix Sales Quantity Discount Account
    Private _lHeadOfficeCostCentreID As Long 'Account Matrix Head office cost centre (used in dist of special/extra charges)
    Private _lDepotCostCentreID As Long 'Account Matrix depot cost centre (used in dist of special/extra charges)
    Private _lSuspenseAcctCodeID As Long 'Account Matrix Suspense

    ''' <summary>
    ''' Invoice record type IDs are kept apart from the account matrix IDs above. They also stay 0
    ''' until assigned.
    ''' </summary>
    Private _lInvoiceRecType_InvoiceID As Long
    Private _lInvoiceRecType_CreditNoteID As Long
    Private _lInvoiceRecType_ServiceInvoiceID As Long
    Private _lInvoiceRecType_ServiceCreditNoteID As Long

    'Receipts
    Private _lSettlementDiscountAcctCodeID As Long 'Settlement Discount AccountMatrixID
    Private _lCashReceipt_WTaxAcctCodeID As Long 'Cash Receipt Withholding Tax AccountMatrixID
    Private _lCashReceipts_AdjustmentsAcctCodeID As Long 'Cash Receipt Rounding Adjustments AccountMatrixID

    'Credits
    Private _lCredTaxAcctCodeID As Long
    Private _lCredServiceTaxAcctCodeID As Long
    Private _lTradeCreditorsAcctCodeID As Long
    Private _lTradeCreditorsByCredGroupAcctCodeID As Long
    Private _lForeignTradeCreditorCodeID As Long
    Private _lCredDiscAcctCodeID As Long
    Private _lCredPayment_WTaxAcctCodeID As Long 'Credit Payment Withholding Tax AccountMatrixID
    Private _lCredPayment_AdjustmentsAcctCodeID As Long 'Credit Payment Rounding Adjustments
    Private _lWarrantyClaimAcctCodeID As Long 'Warranty Claim Account Matrix ID

    'Fixed Assets
    Private _lAssetDeprDefaultID As Long
    Private _lAssetDeprCategID As Long

    ''' <summary>
    ''' The IDs of the matrix tables named by the constants above. They are set together with the
    ''' account IDs.
    ''' </summary>
    Private _lMatrixTable_DepotID As Long
    Private _lMatrixTable_WarehouseID As Long
    Private _lMatrixTable_SalesOrderTypeID As Long
    Private _lMatrixTable_ProdTypeID As Long
    Private _lMatrixTable_CustGroupID As Long
    Private _lMatrixTable_AssetCategID As Long
    Private _lMatrixTable_RouteTypeID As Long
    Private _lMatrixTable_FreightTypeID As Long
    Private _lMatrixTable_CreditorGroupID As Long
    Private _lMinimumInvAmtID As Long
    Private _lNewCNMinimumID As Long
    Private _lOnforwardingMinimumInvAmtID As Long
    Private _lAdminFeeServiceCodeID As Long

    ''' <summary>
    ''' NotSet is a third state apart from Yes and No, so these options can be told apart from an
    ''' explicit No until they are loaded.
    ''' </summary>
    Private _ynDistrDiscountByCustGroup As DBConnector.YesNoType = DBConnector.YesNoType.NotSet
    Private _ynDistrDiscount As DBConnector.YesNoType = DBConnector.YesNoType.NotSet
    Private _ynDistrRoundingToSales As DBConnector.YesNoType = DBConnector.YesNoType.NotSet
    ''' <summary>
    ''' Starts at -1 where the other IDs start at 0.
    ''' </summary>
    Private _lRoundingChargeID As Long = -1
    ''' <summary>
    ''' Shared across instances like dctParam, unlike the debtor distribution preference above,
    ''' which is held per instance.
    ''' </summary>
    Private Shared _typClientPref_SalesOrder As DBStructure.clsDefaultValueVar
    Private _ynExtraChargeDiscount As DBConnector.YesNoType = DBConnector.YesNoType.NotSet
    ''' <summary>
    ''' Start False and stay False unless set later.
    ''' </summary>
    Private _bSOTypeUsed As Boolean = False
    Private _bCustGroupUsed As Boolean = False
End Class
