' Resolves the general-ledger accounts and locations used when a sales order is distributed and
' when cash receipts are posted. Most methods fill a ClientSpecificInterface.cls_GL_MatrixSearch
' with a matrix code held in a class field and pass it to the base class's GetGL_AccountID, and to
' GetGL_LocationID when a pair is needed. A zero result is treated as not found, and most lookups
' also reject negative results. Two methods read sales order data by SQL instead: one builds a
' table of extra-charge lines with their GL accounts and adds up freight on-cost, the other
' returns product lines with their latest cost and labour figures, recalculating them for sundry
' items. GetSalesProductTypeSOTypeAccount also sets the shared _bSOTypeUsed and _bCustGroupUsed
' flags as a side effect of each call.
Imports CommonLibrary.CommonLibrary
Imports CommonLibrary
Imports CommonLibrary.CommonLibrary.ApplicationGlobals
Imports ICS_Enums.ICS_EnumLib
Imports ClientSpecificInterface.CommonLibrary

Imports DBConnector

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

#Region "variable declarations for Product Type processing"


#End Region

    ''' <summary>
    ''' Builds one table with GLAccountID, ChargeTotal, DiscAmount and ChargeID columns, holding one
    ''' row for each extra charge on the order whose charge total or discount is nonzero. The ByRef
    ''' decOnCostFreightTotal returns the sum of on-cost for freight-type charges. Returns Nothing
    ''' when a charge has no GL account, when the cost-centre mapping yields 0, or on an exception.
    ''' An empty or failed query returns the empty table.
    ''' </summary>
    Private Function GetExtraChargeGLAccounts(ByVal lSalesOrderID As Long, _
                ByVal lDebtorCostCentreID As Long, _
                ByRef decOnCostFreightTotal As Decimal, _
                ByVal bUseLocalValues As Boolean) As DataSet

        Try
            Dim strSQL As String = String.Empty
            Dim dsExtraCharges As DataSet
            Dim dsReturn As New DataSet
            Dim dtblGLAccounts As New DataTable
            Dim intExtraChargeCount As Integer
            Dim drwNew As DataRow
            Dim lGLAccountID As Long
            Dim decChargeTotal As Decimal
            Dim decDiscAmount As Decimal
            Dim intIsFreight As Integer = 0
            Dim decOnCostTotal As Decimal

            ' Reset before the loop so the total holds only this order's freight on-cost. If the
            ' method returns Nothing part way through, it holds the sum of the rows read so far.
            decOnCostFreightTotal = 0

            'create the table structure for the GL Accounts dataset
            dtblGLAccounts.Columns.Add("GLAccountID", GetType(Long))
            dtblGLAccounts.Columns.Add("ChargeTotal", GetType(Decimal))
            dtblGLAccounts.Columns.Add("DiscAmount", GetType(Decimal))
            dtblGLAccounts.Columns.Add("ChargeID", GetType(Long))
            dsReturn.Tables.Add(dtblGLAccounts)

            'get all the extra charges that have a total total value
            strSQL &= " SELECT "
            ' Both branches expose the amount as ChargeTotal, so the loop reads the same column
            ' name whichever currency is chosen.
            If bUseLocalValues = True Then
                strSQL &= "     SalesOrderExtraCharge.LocalChargeTotal AS ChargeTotal "
            Else
                strSQL &= "     SalesOrderExtraCharge.ChargeTotal "
            End If

            ' A charge with no matching Param row, or with a null NumField2, comes back as 0,
            ' which the loop treats as no GL account configured.
            strSQL &= "   , isnull(ChargeParam.NumField2, 0) as GLAccountID "
            strSQL &= "   , SalesOrderExtraCharge.ChargeID "
            strSQL &= "   , SalesOrderExtraCharge.DiscAmount "
            strSQL &= "   , SalesOrderExtraCharge.OnCostTotal "

            ' These flags come from the charge-type Param reached through ChargeParam.NumField3.
            ' The left joins keep charges that have no type and give them 0.
            strSQL &= ", isnull( ChgTypeParam.FlagField1, 0) as IsCost " & vbNewLine
            strSQL &= ", isnull( ChgTypeParam.FlagField2, 0) as IsFreight " & vbNewLine

            strSQL &= " FROM SalesOrderExtraCharge "
            strSQL &= " LEFT JOIN Param AS ChargeParam ON ChargeParam.ID = SalesOrderExtraCharge.ChargeID "

            strSQL &= "    LEFT JOIN Param as ChgTypeParam on ChgTypeParam.id = [ChargeParam].numfield3 " & vbNewLine

            strSQL &= " WHERE SalesOrderID = " & lSalesOrderID
            dsExtraCharges = gdbcConnector.GetDataSet(strSQL)
            ' On ErrorType the error is reported and control falls through to return the
            ' still-empty dsReturn, not Nothing.
            Select Case gdbcConnector.DatasetIsEmpty(dsExtraCharges)
                Case TrueFalseErrorType.ErrorType
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                   gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.DatasetEmpty
                    'Do nothing
                Case TrueFalseErrorType.DatasetNotEmpty
                    'For each extra charge line get the GL code
                    For intExtraChargeCount = 0 To (dsExtraCharges.Tables(0).Rows.Count - 1)
                        drwNew = dsReturn.Tables(0).NewRow
                        'get the other information required
                        lGLAccountID = CLng(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("GLAccountID"))
                        decChargeTotal = CDec(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("ChargeTotal"))
                        decDiscAmount = CDec(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("DiscAmount"))
                        intIsFreight = CType(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("IsFreight"), Integer)
                        decOnCostTotal = CDec(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("OnCostTotal"))

                        ' Lines with zero charge and zero discount get no posting row, but their
                        ' freight on-cost still counts below. For example, a freight charge with 0
                        ' charge, 0 discount and 12.50 on-cost adds 12.50 to the total and no row
                        ' to the table.
                        If decChargeTotal <> 0 Or decDiscAmount <> 0 Then

                            ' A missing account stops the whole method rather than skipping the
                            ' line, so no partial account set is returned. The charge code for the
                            ' message is found by searching SALES_ORDER_EXTRA_CHARGE params whose
                            ' NumField1 equals the ChargeID.
                            If lGLAccountID = 0 Then
                                Dim strExtraChargeCode As String = ""
                                strExtraChargeCode = gprmParam.GetParamID( _
                                        "SALES_ORDER_EXTRA_CHARGE", ManageParameters.SearchParam_Types.NumField1, _
                                        CStr(dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("ChargeID")), _
                                        ManageParameters.SearchParam_SortByTypes.Code)
                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_5", MsgBoxStyle.Exclamation, _
                                    New String() {strExtraChargeCode})
                                Return Nothing
                            End If
                            ' A cost centre above 0 remaps the base account through
                            ' GetGLAccountID. A zero or negative cost centre keeps the account
                            ' from the charge Param.
                            If lDebtorCostCentreID > 0 Then
                                lGLAccountID = GetGLAccountID(lGLAccountID, lDebtorCostCentreID)
                                If lGLAccountID = 0 Then
                                    Return Nothing
                                End If
                            End If
                            drwNew.Item("GLAccountID") = lGLAccountID
                            ' The raw column values are stored rather than the converted decimals,
                            ' so the table keeps exactly what the query returned.
                            drwNew.Item("ChargeTotal") = dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("ChargeTotal")
                            drwNew.Item("DiscAmount") = dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("DiscAmount")
                            drwNew.Item("ChargeID") = dsExtraCharges.Tables(0).Rows(intExtraChargeCount).Item("ChargeID")
                            dsReturn.Tables(0).Rows.Add(drwNew)
                        End If

                        ' Only an IsFreight value of exactly 1 counts as freight.
                        If intIsFreight = 1 Then
                            decOnCostFreightTotal += decOnCostTotal
                        End If

                    Next
            End Select

            Return dsReturn
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Return GL Sales Product Type matrix datatable
    ''' </summary>
    ''' <param name="lSalesOrderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSalesOrderProductTypes(ByVal lSalesOrderID As Long, ByVal _
            dteCostDate As Date) As DataSet

        ' Returns the order's lines with product type, extensions, discount, quantities, prices
        ' and the cost and labour effective on dteCostDate. For sundry items, when sundry costing
        ' applies, the cost and labour are recalculated. Returns Nothing on an exception.
        Try

            Dim strSQL As String = String.Empty
            Dim dsSalesOrderProdTypes As DataSet
            Dim drwLine As DataRow
            Dim intSundryCount As Integer = 0
            Dim lProductID As Long = 0
            Dim ProdCostInfo As Pricing.cls_ProductCost

            If IsDate(dteCostDate) = False Then
                dteCostDate = Date.Today
            End If

            ' Any date before the start of 2000, including an unset Date whose year is 1, is
            ' replaced by today, so the cost lookup always has a usable cutoff.
            If dteCostDate < CDate("2000/01/01") Then
                dteCostDate = Date.Today
            End If



            ' Counts sundry lines whose product has an active SUNDRY_PRODUCT_COSTING param with
            ' NumField1 equal to the product. A count above 0 is what turns on the sundry
            ' recalculation loop below.
            strSQL = " SELECT isnull(COUNT(SalesOrderLine.ID),0) AS SundryCostCount FROM SalesOrderLine "
            strSQL &= " Join Product PRD ON PRD.ID = SalesOrderLine.ProductID AND PRD.SundryItem = 1 "
            strSQL &= " JOIN Param PRM ON PRM.Param = 'SUNDRY_PRODUCT_COSTING' AND PRM.Active = 1 AND NumField1 = SalesOrderLine.ProductID"
            strSQL &= " WHERE SalesOrderID = " & lSalesOrderID
            dsSalesOrderProdTypes = gdbcConnector.GetDataSet(strSQL)

            If gdbcConnector.DatasetIsEmpty(dsSalesOrderProdTypes) = TrueFalseErrorType.DatasetNotEmpty Then
                ' If the conversion fails, the error is swallowed and the count stays 0, so no
                ' sundry recalculation happens.
                Try
                    intSundryCount = CInt(dsSalesOrderProdTypes.Tables(0).Rows(0).Item("SundryCostCount"))
                Catch ex As Exception

                End Try
            End If

            strSQL = "SELECT Product.ProductTypeID, LineExtension, DiscountAmount, LocalLineExtension "
            strSQL &= " , Product.MakeItem, isnull(PC.CostPrice,0) as CostPrice, isnull(PC.LabourCost,0) as LabourCost "
            strSQL &= " , SOHQtyShipped, SalesOrderLine.UnitPrice, SalesOrderLine.UnitCost, SalesOrderLine.ManualCost "

            'Get the product prod type ID
            strSQL &= " , Product.ID as ProductID, Product.SundryItem as SundryItem "

            strSQL &= " FROM SalesOrderLine "
            strSQL &= " INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID "
            ' OUTER APPLY with TOP 1 ordered by EffectiveDate DESC picks the latest cost effective
            ' on or before the cost date. For example, with costs effective in March and June and
            ' a cost date in May, the March row is used. Lines with no such cost still appear, and
            ' isnull gives them 0 cost and labour.
            strSQL &= " OUTER APPLY (Select TOP 1 "

            strSQL &= " Costprice, LabourCost from ProductCost AS PC where PC.ProductID = SalesOrderLine.ProductID and EffectiveDate <= " & gdbcConnector.Date2SQL(dteCostDate) & " Order By EffectiveDate DESC ) as PC   "

            strSQL &= " WHERE SalesOrderID = " & lSalesOrderID
            dsSalesOrderProdTypes = gdbcConnector.GetDataSet(strSQL)


            ' Get Cost and Labour fields from product cost based on the product
            If intSundryCount > 0 Then
                ' Once the count is above 0, every row with SundryItem 1 is recalculated, whether
                ' or not its own product has the costing param. The count only gates the loop. The
                ' changes are made to the returned in-memory rows.
                For Each drwLine In dsSalesOrderProdTypes.Tables(0).Rows

                    ' The string is converted implicitly to Long when assigned.
                    lProductID = drwLine("ProductID").ToString

                    ' If it is a sundry item
                    If drwLine("SundryItem").ToString = "1" Then
                        ' If manual cost is set, use this to back out Cost and Labour
                        If drwLine("ManualCost").ToString = "1" Then
                            ' With a manual cost, the split is derived from the line's UnitCost.
                            ' Otherwise it is derived from UnitPrice. In both cases the query's
                            ' values are overwritten only when the returned ProductID is above 0.
                            ProdCostInfo = Pricing.clsProductCost.GetSundryProductCostSplit(drwLine("UnitCost").ToString, lProductID, gtypConnection)
                            If ProdCostInfo.ProductID > 0 Then
                                drwLine("CostPrice") = ProdCostInfo.CostPrice
                                drwLine("LabourCost") = ProdCostInfo.LabourCost
                            End If
                            ' If the manual cost is not set use the unit price to back out cost and labour
                        Else
                            ProdCostInfo = Pricing.clsProductCost.GetSundryProductCost(drwLine("UnitPrice").ToString, lProductID, gtypConnection)
                            If ProdCostInfo.ProductID > 0 Then
                                drwLine("CostPrice") = ProdCostInfo.CostPrice
                                drwLine("LabourCost") = ProdCostInfo.LabourCost
                            End If
                        End If
                    End If

                Next
            End If


            Return dsSalesOrderProdTypes

        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing

    End Function 'GetSalesOrderProductTypes

    ''' <summary>
    ''' Looks up a sales account in the given matrix, with the product type in table column 1. The
    ''' sales order type or the customer group goes in column 2 when the matrix is set up that way.
    ''' _bSOTypeUsed and _bCustGroupUsed record which one was applied, for the rest of the class to
    ''' read after the call. On an exception the function returns 0, the Long default.
    ''' </summary>
    Private Function GetSalesProductTypeSOTypeAccount(ByVal lMatrixID As Long, _
                                          ByVal lProductTypeID As Long, _
                                          ByVal lSOTypeID As Long, _
                                          ByVal lCustomerGroupID As Long) As Long

        Try
            Dim cls_Search As New ClientSpecificInterface.cls_GL_MatrixSearch
            With cls_Search
                .GL_MatrixCodeID = lMatrixID
                .GLMatrixTableTypeID_1 = _lMatrixTable_ProdTypeID
                .GL_MatrixTableID_1 = lProductTypeID
                ' Both flags are cleared on every call, so they describe only the most recent
                ' lookup.
                _bSOTypeUsed = False
                ' Only column 2 is checked. If the matrix holds the order type in another column,
                ' it is left out of the search and the flag stays False.
                If GetGLMatrixTableColumnNo(lMatrixID, _lMatrixTable_SalesOrderTypeID) = 2 Then
                    .GLMatrixTableTypeID_2 = _lMatrixTable_SalesOrderTypeID
                    .GL_MatrixTableID_2 = lSOTypeID
                    _bSOTypeUsed = True
                End If
                _bCustGroupUsed = False
                ' This check runs after the order-type check, so if both tests pass, the customer
                ' group overwrites column 2.
                If GetGLMatrixTableColumnNo(lMatrixID, _lMatrixTable_CustGroupID) = 2 Then
                    .GLMatrixTableTypeID_2 = _lMatrixTable_CustGroupID
                    .GL_MatrixTableID_2 = lCustomerGroupID
                    _bCustGroupUsed = True
                End If
                .LocationID = -1
                .AccountID = -1
            End With
            Return MyBase.GetGL_AccountID(cls_Search)
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' return the column no in the table to match the supplied table type
    ''' </summary>
    ''' <param name="lGLMatrixID"></param>
    ''' <param name="lTableTypeID"></param>
    ''' <returns>column no  at 1 based</returns>
    Private Function GetGLMatrixTableColumnNo(ByVal lGLMatrixID As Long, _
                    ByVal lTableTypeID As Long) As Integer
        ' Returns the 1-based position (1 to 5) of lTableTypeID among NumField1 to NumField5 of
        ' the GL_MATRIX_NAME param for the matrix. Returns 0 when either ID is 0, when there is no
        ' match, or on an exception.
        Dim intCount As Integer = 0

        If lTableTypeID = 0 Then
            Return 0
        End If
        If lGLMatrixID = 0 Then
            Return 0
        End If

        Try
            Dim prmGLMatrix As ManageParameters.cls_Param
            prmGLMatrix = GetParamClass("GL_MATRIX_NAME", lGLMatrixID)

            ' Later checks overwrite earlier ones, so when several fields match, the highest
            ' position wins. For example, with NumField1 = 7 and NumField2 = 12, a lookup of 12
            ' returns 2.
            intCount = 0
            If prmGLMatrix.NumField1 = lTableTypeID Then
                intCount = 1
            End If
            If prmGLMatrix.NumField2 = lTableTypeID Then
                intCount = 2
            End If
            If prmGLMatrix.NumField3 = lTableTypeID Then
                intCount = 3
            End If
            If prmGLMatrix.NumField4 = lTableTypeID Then
                intCount = 4
            End If
            If prmGLMatrix.NumField5 = lTableTypeID Then
                intCount = 5
            End If
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return intCount
    End Function 'GetGLMatrixTableColumnNo

    ''' <summary>
    ''' Returns the stock sales account ledger id
    ''' </summary>
    ''' <param name="lStockSalesAccountID"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function SetStockSalesAccount(ByRef lStockSalesAccountID As Long) As Boolean

        ' Only the account is resolved, not a location. A result of 0 or below shows a warning and
        ' returns False, leaving the non-positive value in the ByRef argument.
        Try
            'Set the stock sales account ledger account
            Dim cls_Search As New ClientSpecificInterface.cls_GL_MatrixSearch
            cls_Search.GL_MatrixCodeID = _lStockSalesCodeID
            cls_Search.LocationID = -1
            cls_Search.AccountID = -1
            lStockSalesAccountID = MyBase.GetGL_AccountID(cls_Search)
            If lStockSalesAccountID <= 0 Then
                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_14", MsgBoxStyle.Exclamation)
                Return False
            End If
            Return True
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Return Customer Group sales matrix GL Account
    ''' </summary>
    ''' <param name="lCustomerGroupID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCustomerGroupSalesAccount(ByVal lCustomerGroupID As Long) As Long
        ' Looks up the customer group's sales account with the group in table column 1. On an
        ' exception it returns 0.
        Try
            Dim cls_Search As New ClientSpecificInterface.cls_GL_MatrixSearch
            cls_Search.GL_MatrixCodeID = _lCustGroupSalesCodeID
            cls_Search.GLMatrixTableTypeID_1 = _lMatrixTable_CustGroupID
            cls_Search.GL_MatrixTableID_1 = lCustomerGroupID
            cls_Search.LocationID = -1
            cls_Search.AccountID = -1
            Return MyBase.GetGL_AccountID(cls_Search)
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 when the query fails, when the debtor does not exist, when CustomGroupID is null
    ''' (the conversion throws and is caught), or on any other exception.
    ''' </summary>
    Private Function GetCustomerGroupID(ByVal lDebtorID As Long) As Long
        Dim lCustomerGroupID As Long = -1

        Try
            Dim strSQL As String = ""
            Dim dsDebtor As DataSet

            strSQL = "SELECT CustomGroupID FROM Debtor WHERE ID = " & lDebtorID
            dsDebtor = gdbcConnector.GetDataSet(strSQL)

            Select Case gdbcConnector.DatasetIsEmpty(dsDebtor)

                Case TrueFalseErrorType.ErrorType
                    gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                            gdbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' When no debtor row is found, the debtor code is fetched separately so the
                ' warning can name it. The result stays -1.
                Case TrueFalseErrorType.DatasetEmpty
                    Dim strDebtorCode As String = ""
                    Dim clsDebtor As New DBStructure.clsDebtor
                    Dim strName As String = ""
                    clsDebtor.GetDetails(lDebtorID, strDebtorCode, strName, "", "", AdvancedTextBox.eSearchField.Code, gtypConnection.chlHandler)
                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_7", MsgBoxStyle.Exclamation, New String() {strDebtorCode})


                Case Else
                    lCustomerGroupID = CLng(dsDebtor.Tables(0).Rows(0).Item("CustomGroupID"))
            End Select
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return lCustomerGroupID
    End Function 'GetCustomerGroupID

    ''' <summary>
    ''' Every table type and table ID is zeroed, so only the sales discount matrix code drives the
    ''' lookup. The outputs are zeroed first, so an early failure leaves 0s. Success needs both the
    ''' account and the location above 0, and no message is shown on failure.
    ''' </summary>
    Private Function SetSalesDiscount_GLAccountID(ByRef lSalesDiscGLAccountID As Long, ByRef lSalesDiscGLLocationID As Long) As Boolean

        SetSalesDiscount_GLAccountID = False
        Try
            lSalesDiscGLAccountID = 0
            lSalesDiscGLLocationID = 0

            Dim clsGLSearch As New ClientSpecificInterface.cls_GL_MatrixSearch
            With clsGLSearch
                .GL_MatrixCodeID = _lSalesDiscountAcctCodeID
                .GLMatrixTableTypeID_1 = 0
                .GLMatrixTableTypeID_2 = 0
                .GLMatrixTableTypeID_3 = 0
                .GLMatrixTableTypeID_4 = 0
                .GLMatrixTableTypeID_5 = 0
                .GL_MatrixTableID_1 = 0
                .GL_MatrixTableID_2 = 0
                .GL_MatrixTableID_3 = 0
                .GL_MatrixTableID_4 = 0
                .GL_MatrixTableID_5 = 0
                .LocationID = -1
                .AccountID = -1
            End With
            lSalesDiscGLAccountID = MyBase.GetGL_AccountID(clsGLSearch)
            lSalesDiscGLLocationID = MyBase.GetGL_LocationID(clsGLSearch)
            If lSalesDiscGLAccountID > 0 And lSalesDiscGLLocationID > 0 Then
                SetSalesDiscount_GLAccountID = True
            End If

        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as SetSalesDiscount_GLAccountID, but driven by _lSalesECDiscountAcctCodeID.
    ''' </summary>
    Private Function SetSalesECDiscount_GLAccountID(ByRef lSalesDiscGLAccountID As Long, ByRef lSalesDiscGLLocationID As Long) As Boolean

        SetSalesECDiscount_GLAccountID = False
        Try
            lSalesDiscGLAccountID = 0
            lSalesDiscGLLocationID = 0

            Dim clsGLSearch As New ClientSpecificInterface.cls_GL_MatrixSearch
            With clsGLSearch
                .GL_MatrixCodeID = _lSalesECDiscountAcctCodeID
                .GLMatrixTableTypeID_1 = 0
                .GLMatrixTableTypeID_2 = 0
                .GLMatrixTableTypeID_3 = 0
                .GLMatrixTableTypeID_4 = 0
                .GLMatrixTableTypeID_5 = 0
                .GL_MatrixTableID_1 = 0
                .GL_MatrixTableID_2 = 0
                .GL_MatrixTableID_3 = 0
                .GL_MatrixTableID_4 = 0
                .GL_MatrixTableID_5 = 0
                .LocationID = -1
                .AccountID = -1
            End With
            lSalesDiscGLAccountID = MyBase.GetGL_AccountID(clsGLSearch)
            lSalesDiscGLLocationID = MyBase.GetGL_LocationID(clsGLSearch)
            If lSalesDiscGLAccountID > 0 And lSalesDiscGLLocationID > 0 Then
                SetSalesECDiscount_GLAccountID = True
            End If

        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' General form of the discount lookups above, taking the matrix code as a parameter. It
    ''' returns False without a message when either value is not above 0, or on an exception.
    ''' </summary>
    Private Function Set_GLAccountID_GLLocationID(ByVal lMatrixCodeID As Long, ByRef lGLAccountID As Long, _
                ByRef lGLLocationID As Long) As Boolean

        Set_GLAccountID_GLLocationID = False

        Try
            lGLAccountID = 0
            lGLLocationID = 0

            Dim clsGLSearch As New ClientSpecificInterface.cls_GL_MatrixSearch
            With clsGLSearch
                .GL_MatrixCodeID = lMatrixCodeID
                .GLMatrixTableTypeID_1 = 0
                .GLMatrixTableTypeID_2 = 0
                .GLMatrixTableTypeID_3 = 0
                .GLMatrixTableTypeID_4 = 0
                .GLMatrixTableTypeID_5 = 0
                .GL_MatrixTableID_1 = 0
                .GL_MatrixTableID_2 = 0
                .GL_MatrixTableID_3 = 0
                .GL_MatrixTableID_4 = 0
                .GL_MatrixTableID_5 = 0
                .LocationID = -1
                .AccountID = -1
            End With

            lGLAccountID = MyBase.GetGL_AccountID(clsGLSearch)
            lGLLocationID = MyBase.GetGL_LocationID(clsGLSearch)
            If lGLAccountID > 0 And lGLLocationID > 0 Then
                Set_GLAccountID_GLLocationID = True
            End If


        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function 'Set_GLAccountID_GLLocationID

    ''' <summary>
    ''' Unlike the discount setters, this one shows a warning when a value is missing. Only an exact
    ''' 0 counts as missing here, where the discount setters require values above 0. On an exception
    ''' blnSuccess stays False.
    ''' </summary>
    Private Function SetSettlementDiscount_GLAccountID_GLLocationID(ByRef lSettlementDiscGLAccountID As Long, _
            ByRef lSettlementDiscGLLocationID As Long) As Boolean

        Dim blnSuccess As Boolean = False

        Try
            lSettlementDiscGLAccountID = 0
            lSettlementDiscGLLocationID = 0

            Dim clsGLSearch As New ClientSpecificInterface.cls_GL_MatrixSearch
            With clsGLSearch
                .GL_MatrixCodeID = _lSettlementDiscountAcctCodeID
                .GLMatrixTableTypeID_1 = 0
                .GLMatrixTableTypeID_2 = 0
                .GLMatrixTableTypeID_3 = 0
                .GLMatrixTableTypeID_4 = 0
                .GLMatrixTableTypeID_5 = 0
                .GL_MatrixTableID_1 = 0
                .GL_MatrixTableID_2 = 0
                .GL_MatrixTableID_3 = 0
                .GL_MatrixTableID_4 = 0
                .GL_MatrixTableID_5 = 0
                .LocationID = -1
                .AccountID = -1
            End With
            lSettlementDiscGLAccountID = MyBase.GetGL_AccountID(clsGLSearch)
            lSettlementDiscGLLocationID = MyBase.GetGL_LocationID(clsGLSearch)
            If lSettlementDiscGLAccountID = 0 Or lSettlementDiscGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Debtors_3", MsgBoxStyle.Exclamation)
                Return False
            End If
            blnSuccess = True
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function 'SetSettlementDiscount_GLAccountID_GLLocationID

    ''' <summary>
    ''' Resolves the customer group's discount account and location, with the group in table column
    ''' 1. It returns True only when both are above 0, and shows no message on failure.
    ''' </summary>
    Private Function GetCustomerGroupDiscountAccount(ByVal lCustomerGroupID As Long, ByRef lGLAccountID As Long, _
                ByRef lGLLocationID As Long) As Boolean
        GetCustomerGroupDiscountAccount = False

        Try
            Dim cls_Search As New ClientSpecificInterface.cls_GL_MatrixSearch

            With cls_Search
                .GL_MatrixCodeID = _lCustGroupDiscountCodeID
                .GLMatrixTableTypeID_1 = _lMatrixTable_CustGroupID
                .GL_MatrixTableID_1 = lCustomerGroupID
                .LocationID = -1
                .AccountID = -1
            End With
            lGLAccountID = MyBase.GetGL_AccountID(cls_Search)
            lGLLocationID = MyBase.GetGL_LocationID(cls_Search)
            If lGLAccountID > 0 And lGLLocationID > 0 Then
                GetCustomerGroupDiscountAccount = True
            End If
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function SetCashReceipt_WTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, _
            ByRef lTaxGLLocationID As Long) As Boolean

        Try
            ' Initialise is called when the class has not been set up yet, so the matrix code
            ' field read below is populated first.
            If _bInitialised = False Then Initialise()

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0
            Dim clsGLMatrixSearch As New ClientSpecificInterface.cls_GL_MatrixSearch()
            clsGLMatrixSearch.GL_MatrixCodeID = _lCashReceipt_WTaxAcctCodeID
            clsGLMatrixSearch.LocationID = -1
            clsGLMatrixSearch.AccountID = -1
            lTaxGLAccountID = MyBase.GetGL_AccountID(clsGLMatrixSearch)
            lTaxGLLocationID = MyBase.GetGL_LocationID(clsGLMatrixSearch)
            ' A missing account or location shows the Distribution_Debtors_1 warning. Negative
            ' values are not rejected here.
            If lTaxGLAccountID = 0 Or lTaxGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Debtors_1", MsgBoxStyle.Exclamation)
                Return False
            Else
                Return True
            End If
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the cash receipt adjustments account and location. Only an exact 0 in either
    ''' triggers the Distribution_Debtors_2 warning and a False result.
    ''' </summary>
    Private Function SetCashReceipt_Adjustments_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, _
            ByRef lGLLocationID As Long) As Boolean

        Dim blnSuccess As Boolean = False

        Try
            lGLAccountID = 0
            lGLLocationID = 0

            Dim clsGLSearch As New ClientSpecificInterface.cls_GL_MatrixSearch
            With clsGLSearch
                .GL_MatrixCodeID = _lCashReceipts_AdjustmentsAcctCodeID
                .LocationID = -1
                .AccountID = -1
            End With
            lGLAccountID = MyBase.GetGL_AccountID(clsGLSearch)
            lGLLocationID = MyBase.GetGL_LocationID(clsGLSearch)
            If lGLAccountID = 0 Or lGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Debtors_2", MsgBoxStyle.Exclamation)
                Return False
            End If
            blnSuccess = True
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Takes the pair from the ADJUSTMENTTYPE param itself rather than from the GL matrix, with
    ''' NumField1 as the location and NumField2 as the account. An unknown param leaves both at 0,
    ''' which gives the Distribution_Debtors_3 warning and a False result.
    ''' </summary>
    Private Function SetCashReceipt_AdjParam_GLAccountID_GLLocationID(ByVal lParamID As Long, ByRef lGLAccountID As Long, _
            ByRef lGLLocationID As Long) As Boolean

        Dim blnSuccess As Boolean = False

        Try
            Dim prmParam As ManageParameters.cls_Param

            lGLAccountID = 0
            lGLLocationID = 0

            prmParam = GetParamClass("ADJUSTMENTTYPE", lParamID)
            If prmParam.ID > 0 Then
                lGLLocationID = CLng(prmParam.NumField1)
                lGLAccountID = CLng(prmParam.NumField2)
            End If

            If lGLAccountID = 0 Or lGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("Distribution_Debtors_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            blnSuccess = True
        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

End Class
