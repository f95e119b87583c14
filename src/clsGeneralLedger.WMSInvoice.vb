' Builds the general ledger distribution lines for a warehouse invoice by totalling credits and
' debits per account and location, then turning each total into one distribution detail.
' GetWMSInvoiceDistribution picks the tax and trade debtors accounts and reads the customer's cost
' centre. For each source document (customer order, stock receipt, service charge or service
' credit) it then calls a lookup that returns rows of GL account and line total. The lookups shown
' take each charge's GL account from its Param row and, when the customer has a cost centre, swap
' it for the same account under that cost centre through GetGLAccountID. A Nothing result from a
' lookup stops the whole distribution.
Imports ClientSpecificInterface
Imports ManageParameters
Imports ICS_Enums
Imports DBStructure
Imports CentralHandlerLibrary
Imports DBConnector
Imports Pricing
Imports CommonLibrary
Imports System.Reflection

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger


    ''' <summary>
    ''' Returns one distribution detail per distinct kind/account/location key. Service lines are
    ''' credited with negated line totals, tax is credited with the negated tax, and trade debtors
    ''' are debited with the invoice amount. Returns Nothing when the tax or trade debtors accounts
    ''' cannot be set, and an empty array when a later check fails, because the array is only filled
    ''' at the end. Errors are reported through gchlHandler rather than raised.
    ''' </summary>
    Friend Function GetWMSInvoiceDistribution(ByRef typInvDetail As DBStructure.cls_FMS_InvoiceHeader, ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long) As DBStructure.cls_FMS_DistributionDetail()

        Dim typAutoDist() As DBStructure.cls_FMS_DistributionDetail = Nothing

        Dim lDebtorsGLAccountID As Long
        Dim lGLAccountID As Long
        Dim lTaxGLLocationID As Long
        Dim lTradeDebtorsGLLocationID As Long
        Dim lLoc As Long
        Dim lTaxGLAccountID As Long
        Dim lCustGroupGLAccountID As Long
        Dim lLoop As Integer
        Dim l As Integer

        Dim lDebtorCostCentreID As Long
        Dim lTradeDebtorsGLAccountID As Long
        Dim lCustGroupGLLocationID As Long
        Dim dTmp As Decimal
        Dim dTotal As Decimal
        Dim lCustomGroupID As Long

        ' Keys have the form "KIND.GLAccountID.LocationID", for example "TAX.15.3". The final loop
        ' splits on "." and reads parts 1 and 2, so a kind prefix must not contain a dot. The same
        ' account and location under different kinds stay separate entries.
        Dim dicDistAmounts As New Dictionary(Of String, Decimal)
        Dim sHashKey As String = ""
        Dim dsResult As DataSet = Nothing
        Dim lPartCostCentreID As Long
        Dim oDefaultVarDebtor As New clsDefaultValueVar(gtypConnection, "DEBTOR")

        Try


            dTotal = 0

            ' Both setters fill their ByRef arguments. If either returns False the method leaves
            ' before typAutoDist is sized, so the caller gets Nothing.
            If SetTax_GLAccountID_GLLocationID(lTaxGLAccountID, lTaxGLLocationID) = False Then
                Exit Try
            End If

            If SetTradeDebtors_GLAccountID_GLLocationID(lTradeDebtorsGLAccountID, lTradeDebtorsGLLocationID) = False Then
                Exit Try
            End If
            ' When the DEBTOR default TRADEDEBTOR_BY_CUSTGROUP equals the Yes value, the
            ' customer's custom group may supply its own debtors account and location.
            If Val(oDefaultVarDebtor.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.Value)) = DBStructure.clsYesNoVar.GetValue(gtypConnection, YesNoType.Yes, ReturnTypes.Code_Name) Then
                lCustomGroupID = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID
                SetTradeDebtors_ByCustGroup(lCustomGroupID, lCustGroupGLAccountID, lCustGroupGLLocationID)
                ' Both the group account and the group location must be positive. If either is
                ' zero, the general trade debtors account and location are used instead.
                If lCustGroupGLAccountID > 0 And lCustGroupGLLocationID > 0 Then
                    lDebtorsGLAccountID = lCustGroupGLAccountID
                    lLoc = lCustGroupGLLocationID
                Else
                    lDebtorsGLAccountID = lTradeDebtorsGLAccountID
                    lLoc = lTradeDebtorsGLLocationID
                End If
            Else
                lDebtorsGLAccountID = lTradeDebtorsGLAccountID
                lLoc = lTradeDebtorsGLLocationID
            End If


            ' Zero means no cost centre, in which case the lookups keep each charge's own GL
            ' account unchanged.
            lDebtorCostCentreID = GetCustomerCostCentre(typInvDetail.CustID)
            ' From here on, an early exit returns an empty array rather than Nothing.
            ReDim typAutoDist(-1)


            With typInvDetail
                ' Consolidated invoices carry a source document per line: NumField7 picks the
                ' lookup, NumField1 is its ID, NumField8 the warehouse, NumField3 the line tax and
                ' Amount the line total. For other invoices the header fields play these roles.
                If .ConsolidateInv = YesNoType.Yes Then

                    For lLoop = 0 To .InvoiceLines.Length - 1
                        ' The warehouse location becomes the location of every service entry for
                        ' this line. Without one the line cannot be posted, so the warehouse and
                        ' line are reported and the result is emptied again.
                        lPartCostCentreID = GetWarehouseLocationID(.InvoiceLines(lLoop).NumField8)
                        If lPartCostCentreID = 0 Then
                            Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(gtypConnection, .InvoiceLines(lLoop).NumField8, False, False)
                            gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_4", MsgBoxStyle.Exclamation, New String() {typWarehouse.Description, typInvDetail.InvoiceLines(lLoop).TextField1, typInvDetail.InvoiceNo})
                            ReDim typAutoDist(-1)
                            Exit Try
                        End If
                        ' The values 1 to 4 choose which source document lookup maps the line's
                        ' accounts; any other value finds no mapping.
                        dsResult = Nothing
                        Select Case .InvoiceLines(lLoop).NumField7
                            Case 1
                                dsResult = GetCustOrdGLAccounts(.InvoiceLines(lLoop).NumField1, lDebtorCostCentreID)
                            Case 2
                                dsResult = GetStockRcptGLAccounts(.InvoiceLines(lLoop).NumField1, lDebtorCostCentreID)
                            Case 3
                                dsResult = GetServiceChargeGLAccounts(.InvoiceLines(lLoop).NumField1, lDebtorCostCentreID)
                            Case 4
                                dsResult = GetServiceCreditGLAccounts(.InvoiceLines(lLoop).NumField1, lDebtorCostCentreID)
                        End Select
                        ' Nothing here means the lookup already showed a message about a missing
                        ' GL account or cost centre variant, or that no lookup ran; either way the
                        ' distribution is abandoned.
                        If dsResult Is Nothing Then
                            Exit Try
                        End If

                        ' Rows with the same GL account and warehouse location accumulate into one
                        ' entry. Line totals are negated so that charges sit as credits.
                        For l = 0 To dsResult.Tables(0).Rows.Count - 1
                            With dsResult.Tables(0).Rows(l)
                                lGLAccountID = .Item("GLAccountID")
                                sHashKey = "SERVICES." & lGLAccountID & "." & lPartCostCentreID
                                If dicDistAmounts.ContainsKey(sHashKey) = False Then
                                    dicDistAmounts.Add(sHashKey, 0)
                                End If
                                dTmp = dicDistAmounts.Item(sHashKey) + (CDec(.Item("LineTotal")) * -1)

                                dicDistAmounts.Item(sHashKey) = dTmp
                            End With
                        Next

                        'VAT
                        sHashKey = "TAX." & lTaxGLAccountID & "." & lTaxGLLocationID
                        If dicDistAmounts.ContainsKey(sHashKey) = False Then
                            dicDistAmounts.Add(sHashKey, 0)
                        End If
                        ' The line's tax is credited to the single tax account and location shared
                        ' by all lines; the negation happens before the Decimal conversion.
                        dTmp = dicDistAmounts.Item(sHashKey) + CDec(.InvoiceLines(lLoop).NumField3 * -1)
                        dicDistAmounts.Item(sHashKey) = dTmp

                        'Trade debt
                        sHashKey = "TRADE_DEBTORS." & lDebtorsGLAccountID & "." & lLoc
                        If dicDistAmounts.ContainsKey(sHashKey) = False Then
                            dicDistAmounts.Add(sHashKey, 0)
                        End If
                        ' Debits debtors with the full line amount. For example, a line total of
                        ' 100, tax of 20 and amount of 120 give -100, -20 and +120, which sum to
                        ' zero.
                        dTmp = dicDistAmounts.Item(sHashKey) + CDec(.InvoiceLines(lLoop).Amount)
                        dicDistAmounts.Item(sHashKey) = dTmp

                        ' The check sums every entry so far, not just this line, so each line must
                        ' leave the running distribution balanced. The message names the first
                        ' line that does not, and the result stays empty.
                        dTotal = 0
                        For Each sKey As String In dicDistAmounts.Keys
                            dTotal = dTotal + dicDistAmounts.Item(sKey)
                        Next

                        If dTotal <> 0 Then
                            gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_16", MsgBoxStyle.Exclamation, New String() {.InvoiceLines(lLoop).TextField1, typInvDetail.InvoiceNo})
                            Exit Try
                        End If
                    Next
                Else
                    'Not consolidated invoice
                    Select Case .NumField4
                        Case 1
                            dsResult = GetCustOrdGLAccounts(.NumField1, lDebtorCostCentreID)

                        Case 2
                            dsResult = GetStockRcptGLAccounts(.NumField1, lDebtorCostCentreID)

                        Case 3
                            dsResult = GetServiceChargeGLAccounts(.NumField1, lDebtorCostCentreID)
                        Case 4
                            dsResult = GetServiceCreditGLAccounts(.NumField1, lDebtorCostCentreID)
                    End Select
                    ' Here the lookup runs before the warehouse check, so a missing GL account is
                    ' reported ahead of a missing warehouse location.
                    If dsResult Is Nothing Then
                        Exit Try
                    End If

                    ' In this path the header's NumField3 is the warehouse, whose location is used
                    ' for every service entry.
                    lPartCostCentreID = GetWarehouseLocationID(.NumField3)
                    If lPartCostCentreID = 0 Then
                        Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(gtypConnection, .NumField3, False, False)
                        gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_4", MsgBoxStyle.Exclamation, New String() {typWarehouse.Description, .TextField1, typInvDetail.InvoiceNo})
                        Exit Try
                    End If

                    For l = 0 To dsResult.Tables(0).Rows.Count - 1
                        With dsResult.Tables(0).Rows(l)
                            lGLAccountID = .Item("GLAccountID")
                            sHashKey = "SERVICES." & lGLAccountID & "." & lPartCostCentreID
                            If dicDistAmounts.ContainsKey(sHashKey) = False Then
                                dicDistAmounts.Add(sHashKey, 0)
                            End If
                            dTmp = dicDistAmounts.Item(sHashKey) + (CDec(.Item("LineTotal")) * -1)
                            dicDistAmounts.Item(sHashKey) = dTmp
                        End With
                    Next

                    'VAT
                    sHashKey = "TAX." & lTaxGLAccountID & "." & lTaxGLLocationID
                    If dicDistAmounts.ContainsKey(sHashKey) = False Then
                        dicDistAmounts.Add(sHashKey, 0)
                    End If
                    ' Header totals replace the line fields: TotalTax is credited and TotalAmount
                    ' is debited.
                    dTmp = dicDistAmounts.Item(sHashKey) + (.TotalTax * -1)
                    dicDistAmounts.Item(sHashKey) = dTmp

                    'Trade debt
                    sHashKey = "TRADE_DEBTORS." & lDebtorsGLAccountID & "." & lLoc
                    If dicDistAmounts.ContainsKey(sHashKey) = False Then
                        dicDistAmounts.Add(sHashKey, 0)
                    End If
                    dTmp = dicDistAmounts.Item(sHashKey) + .TotalAmount
                    dicDistAmounts.Item(sHashKey) = dTmp

                End If

                If IsNothing(dicDistAmounts) = False Then
                    ' Each key becomes exactly one distribution detail, including a key whose
                    ' total came to zero. Each detail is dated from DateField1 and linked to the
                    ' invoice ID. The location passed is the key's third part, so service entries
                    ' post to the warehouse location.
                    For Each sKey As String In dicDistAmounts.Keys
                        dTmp = dicDistAmounts.Item(sKey)
                        lGLAccountID = Val(Split(sKey, ".")(1))
                        lLoc = Val(Split(sKey, ".")(2))
                        ' Grows the array by one slot per key, preserving the details already
                        ' built.
                        ReDim Preserve typAutoDist(typAutoDist.Length)
                        typAutoDist(typAutoDist.Length - 1) = MyBase.GetDistDetail(dTmp, .DateField1, .ID, lDocTypeID, lLoc, lGLAccountID, lJournalHeaderID, lGL_PeriodID, 0)
                    Next
                End If
            End With

        Catch ex As Exception
            ' An exception leaves typAutoDist as it stood at that moment, so a partly built array
            ' can be returned.
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typAutoDist

    End Function

    ''' <summary>
    ''' Reads the debtor's CostCentreID. Returns 0 when no debtor row matches or the query fails. A
    ''' null value fails the conversion to Long, which is reported and also gives 0.
    ''' </summary>
    Private Function GetCustomerCostCentre(ByVal lDebtorID As Long) As Long

        Dim dsGeneral As DataSet
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT CostCentreID FROM Debtor WHERE ID = " & lDebtorID

            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty distinguishes an error, an empty result and a populated one; an empty
            ' result returns 0 with no message.
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.True_Field


                Case TrueFalseErrorType.False_Field
                    Return dsGeneral.Tables(0).Rows(0).Item("CostCentreID")
            End Select

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return 0

    End Function


    ''' <summary>
    ''' Maps a GL account to its sibling under the given cost centre. Both rows share the same
    ''' AccountID, so the first query finds that AccountID and the second finds the FMS_GL_Account
    ''' row with it and the cost centre. Returns 0 on any failure, after a message when the source
    ''' account or the cost centre variant is missing.
    ''' </summary>
    Private Function GetGLAccountID(ByVal lFromGLAccountID As Long, ByVal lDebtorCostCentreID As Long) As Long

        Dim lAccountID As Long
        Dim lNewGLAccountID As Long
        Dim dsGeneral As DataSet
        Dim sSQL As String = ""
        Dim sGLAccountNo As String

        Try

            'check for cost centre specific GL code
            sSQL = " SELECT AccountID, GL_AccountNo  FROM FMS_GL_Account WHERE ID = " & lFromGLAccountID

            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Try falls through to returning lNewGLAccountID, which is still 0.
                    Exit Try
                Case TrueFalseErrorType.True_Field
                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_2", MsgBoxStyle.Exclamation, lFromGLAccountID)
                    Return 0
                Case TrueFalseErrorType.False_Field
                    lAccountID = dsGeneral.Tables(0).Rows(0).Item("AccountID")
                    sGLAccountNo = dsGeneral.Tables(0).Rows(0).Item("GL_AccountNo")
            End Select

            'Check whether the general from account exist for the debtors cost centre
            sSQL = "SELECT ID FROM FMS_GL_Account WHERE AccountID = " & lAccountID
            sSQL &= " AND CostCentreID = " & lDebtorCostCentreID

            ' If several rows match the account and cost centre, the first row's ID is used.
            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case TrueFalseErrorType.True_Field
                    ' Both codes stay empty strings when their lookups find nothing, so the
                    ' message is still shown.
                    Dim sParam_CostCentreCode As String = ""
                    Dim sGLCode As String = ""
                    sSQL = "SELECT Code FROM FMS_GL_CostCentre WHERE ID = " & lDebtorCostCentreID
                    dsGeneral = gdbcConnector.GetDataSet(sSQL)
                    If gdbcConnector.DatasetIsEmpty(dsGeneral) = TrueFalseErrorType.False_Field Then
                        sParam_CostCentreCode = dsGeneral.Tables(0).Rows(0).Item("Code").ToString
                    End If

                    sSQL = " SELECT [AccountNo] FROM FMS_Account WHERE ID = " & lAccountID
                    dsGeneral = gdbcConnector.GetDataSet(sSQL)
                    If gdbcConnector.DatasetIsEmpty(dsGeneral) = TrueFalseErrorType.False_Field Then
                        sGLCode = dsGeneral.Tables(0).Rows(0).Item("AccountNo").ToString
                    End If

                    gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_3", MsgBoxStyle.Exclamation, sParam_CostCentreCode, sGLCode)
                    Return 0

                Case TrueFalseErrorType.False_Field
                    lNewGLAccountID = dsGeneral.Tables(0).Rows(0).Item("ID")
            End Select

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lNewGLAccountID

    End Function

    ''' <summary>
    ''' Collects the charges of one customer order: its lines plus its extra charges, each joined to
    ''' the Param row of its charge, whose NumField1 holds the GL account. Returns a table of
    ''' GLAccountID and LineTotal with one row per charge. When the query yields no rows the table
    ''' comes back empty and the caller posts no service entries. Returns Nothing after a message
    ''' when a charge has no GL account or its cost centre variant is missing.
    ''' </summary>
    Private Function GetCustOrdGLAccounts(ByVal lCustomerOrderID As Long, ByVal lDebtorCostCentreID As Long) As DataSet

        Dim sSQL As String = ""
        Dim dsGeneral As DataSet
        Dim dsResult As New DataSet
        Dim tblResult As New DataTable
        Dim drNewRow As DataRow
        Dim i As Integer
        Dim lGLAccountID As Long

        Try

            tblResult.Columns.Add("GLAccountID", GetType(Long))
            tblResult.Columns.Add("LineTotal", GetType(Decimal))
            dsResult.Tables.Add(tblResult)

            sSQL = "SELECT CustomerOrderLine.LineTotal, Param.Numfield1, CustomerOrderLine.ChargingMethodID AS ChargeID "
            sSQL &= "FROM "
            sSQL &= " CustomerOrderLine "
            sSQL &= " INNER JOIN Param ON Param.ID = CustomerOrderLine.ChargingMethodID "
            sSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
            sSQL &= " UNION ALL "
            sSQL &= " SELECT CustomerOrderExtraCharges.ChargeTotal AS LineTotal, Param.NumField1, "
            sSQL &= " CustomerOrderExtraCharges.ChargeID "
            sSQL &= "FROM "
            sSQL &= " CustomerOrderExtraCharges "
            sSQL &= " INNER JOIN Param ON Param.ID = CustomerOrderExtraCharges.ChargeID "
            ' Extra charges whose service code type has NumField1 equal to 3 are left out; a
            ' charge with no type counts as 0 and is kept.
            sSQL &= " LEFT JOIN Param AS P_ServiceCodeType ON P_ServiceCodeType.ID = Param.NumField2 "
            sSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
            sSQL &= " AND ISNULL(P_ServiceCodeType.NumField1, 0) <> " & 3

            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True_Field

                Case TrueFalseErrorType.False_Field
                    For i = 0 To dsGeneral.Tables(0).Rows.Count - 1
                        drNewRow = dsResult.Tables(0).NewRow
                        With dsGeneral.Tables(0).Rows(i)
                            ' The query returns the column as Numfield1; DataRow lookup by name
                            ' falls back to a case-insensitive match, so NumField1 finds it.
                            lGLAccountID = .Item("NumField1")
                            If lGLAccountID = 0 Then
                                Dim sParam As String = ""
                                ' Looks up the service code of the charge so the message can name
                                ' it.
                                sParam = gprmParam.GetParamID("SERVICE_CODE", SearchParam_Types.ID, .Item("ChargeID"), SearchParam_SortByTypes.ID)
                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_1", MsgBoxStyle.Exclamation, sParam)
                                Return Nothing
                            End If

                            ' Remapping applies only when the customer has a cost centre;
                            ' otherwise the Param account is used as is.
                            If lDebtorCostCentreID > 0 Then
                                lGLAccountID = GetGLAccountID(lGLAccountID, lDebtorCostCentreID)
                                If lGLAccountID = 0 Then
                                    Return Nothing
                                End If
                            End If
                            drNewRow.Item("GLAccountID") = lGLAccountID
                            drNewRow.Item("LineTotal") = .Item("LineTotal")
                            dsResult.Tables(0).Rows.Add(drNewRow)
                        End With
                    Next
            End Select


            Return dsResult

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Works like the customer order lookup but for stock orders, taking StockOrderLine charges by
    ''' ServiceID and StockOrderExtraCharges by ChargeID, with no filter on service code type.
    ''' Shares the same result shape and the same failure rules.
    ''' </summary>
    Private Function GetStockRcptGLAccounts(ByVal lStockReceiptID As Long, ByVal lDebtorCostCentreID As Long) As DataSet


        Dim sSQL As String = ""
        Dim dsGeneral As DataSet
        Dim dsResult As New DataSet
        Dim tblResult As New DataTable
        Dim drNewRow As DataRow
        Dim i As Integer
        Dim lGLAccountID As Long

        Try

            tblResult.Columns.Add("GLAccountID", GetType(Long))
            tblResult.Columns.Add("LineTotal", GetType(Decimal))
            dsResult.Tables.Add(tblResult)

            ' UNION ALL takes its column names from this first select, so both halves must list
            ' line total, GL account and charge ID in this order.
            sSQL = "SELECT StockOrderLine.LineTotal, Param.Numfield1, StockOrderLine.ServiceID AS ChargeID "
            sSQL &= "FROM "
            sSQL &= " StockOrderLine "
            sSQL &= " INNER JOIN Param ON Param.ID = StockOrderLine.ServiceID "
            sSQL &= " WHERE StockOrderID = " & lStockReceiptID
            sSQL &= " UNION  ALL"
            sSQL &= " SELECT StockOrderExtraCharges.ChargeTotal AS LineTotal, Param.NumField1 "
            sSQL &= " , StockOrderExtraCharges.ChargeID "
            sSQL &= "FROM "
            sSQL &= " StockOrderExtraCharges "
            sSQL &= " INNER JOIN Param ON Param.ID = StockOrderExtraCharges.ChargeID "
            sSQL &= " WHERE StockOrderID = " & lStockReceiptID

            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True_Field

                Case TrueFalseErrorType.False_Field
                    For i = 0 To dsGeneral.Tables(0).Rows.Count - 1
                        drNewRow = dsResult.Tables(0).NewRow
                        With dsGeneral.Tables(0).Rows(i)
                            lGLAccountID = .Item("NumField1")
                            If lGLAccountID = 0 Then
                                Dim sParam As String = ""
                                sParam = gprmParam.GetParamID("SERVICE_CODE", SearchParam_Types.ID, .Item("ChargeID"), SearchParam_SortByTypes.ID)
                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_1", MsgBoxStyle.Exclamation, sParam)
                                Return Nothing
                            End If

                            If lDebtorCostCentreID > 0 Then
                                lGLAccountID = GetGLAccountID(.Item("NumField1"), lDebtorCostCentreID)
                                If lGLAccountID = 0 Then
                                    Return Nothing
                                End If
                            End If
                            drNewRow.Item("GLAccountID") = lGLAccountID
                            drNewRow.Item("LineTotal") = dsGeneral.Tables(0).Rows(i).Item("LineTotal")
                            dsResult.Tables(0).Rows.Add(drNewRow)
                        End With
                    Next
            End Select

            Return dsResult

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the query's own dataset rather than a new table, with GLAccountID overwritten in
    ''' place by the cost centre variant. The extra ChargeTypeID column is ignored by the caller,
    ''' which reads only GLAccountID and LineTotal. The missing-account rules match the other
    ''' lookups.
    ''' </summary>
    Private Function GetServiceChargeGLAccounts(ByVal lServiceChargeID As Long, ByVal lDebtorCostCentreID As Long) As DataSet

        Dim sSQL As String = ""
        Dim dsGeneral As DataSet
        Dim i As Integer
        Dim lGLAccountID As Long

        Try

            ' Aliasing Numfield1 as GLAccountID lets the caller read this dataset with the same
            ' column names as the built tables.
            sSQL = "SELECT WMS_ServiceChargeLine.LineTotal, Param.Numfield1 AS GLAccountID "
            sSQL &= " , WMS_ServiceChargeLine.ChargeTypeID "
            sSQL &= "FROM "
            sSQL &= " WMS_ServiceChargeLine "
            sSQL &= " INNER JOIN Param ON Param.ID = WMS_ServiceChargeLine.ChargeTypeID "
            sSQL &= " WHERE ServiceChargeID = " & lServiceChargeID

            dsGeneral = gdbcConnector.GetDataSet(sSQL)
            Select Case gdbcConnector.DatasetIsEmpty(dsGeneral)
                Case TrueFalseErrorType.Any_Error
                    gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True_Field

                Case TrueFalseErrorType.False_Field
                    For i = 0 To dsGeneral.Tables(0).Rows.Count - 1
                        With dsGeneral.Tables(0).Rows(i)
                            lGLAccountID = .Item("GLAccountID")
                            If lGLAccountID = 0 Then
                                Dim sParam As String = ""
                                sParam = gprmParam.GetParamID("SERVICE_CODE", SearchParam_Types.ID, .Item("ChargeTypeID"), SearchParam_SortByTypes.ID)
                                gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_1", MsgBoxStyle.Exclamation, sParam)
                                Return Nothing
                            End If
                            If lDebtorCostCentreID > 0 Then
                                lGLAccountID = GetGLAccountID(.Item("GLAccountID"), lDebtorCostCentreID)
                                If lGLAccountID = 0 Then
                                    Return Nothing
                                End If
                            End If
                            ' Writing back into the row changes only the in-memory dataset.
                            .Item("GLAccountID") = lGLAccountID
                        End With
                    Next

                    ' AcceptChanges marks the edited rows as unchanged; nothing is written back to
                    ' the database.
                    dsGeneral.AcceptChanges()
            End Select

            Return dsGeneral

        Catch ex As Exception
            gchlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function


End Class
