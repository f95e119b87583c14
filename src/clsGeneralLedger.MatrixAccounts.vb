' Resolves the general-ledger account, location and cost-centre IDs used when postings are
' recorded. Most lookups fill a ClientSpecificInterface.cls_GL_MatrixSearch with a matrix code ID
' and, where needed, one table-type/row pair, then pass it to GetGL_AccountID, GetGL_LocationID or
' GetGL_CostCentreID. InitialiseMatrix loads the MATRIX_TABLE parameter rows and stores their IDs
' in the _lMatrixTable_* fields, and the lookups place these in GLMatrixTableTypeID_1. Each lookup
' first calls Initialise when _bInitialised is False. Lookup failures are reported through
' gchlHandler message keys and a False or 0 result, not by throwing. The bank lookup reads
' FMS_BankAccount directly, and GetParamClass caches parameter objects in dctParam.
Imports System.Reflection
Imports ManageParameters
Imports ManageParameters.clsManageParameters
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports ICS_Enums.GL_Enums
Imports CentralHandlerLibrary.clsCentralHandler
Imports DBStructure.clsOrder
Imports DBStructure.clsSupplier_Contact
Imports DBStructure.clsConsignment
Imports DBStructure.clsProduct
Imports DBStructure.clsInvoice
Imports DBStructure.clsCreditorRefund
Imports DBStructure.clsParamVar
Imports DBStructure.Transaction_GL_Processing
Imports DBStructure.clsSuppliers
Imports CommonLibrary.dll_FileMan
Imports CommonLibrary.Mod_StringFunctions
Imports CommonLibrary.Mod_Arrays
Imports CommonLibrary.Mod_Dates
Imports CommonLibrary.Mod_Numeric
Imports CommonLibrary.Mod_Personal
Imports CommonLibrary.clsOutputResults

Partial Public Class clsGeneralLedger
	Inherits ClientSpecificInterface.clsGeneralLedger


    ''' <summary>
    ''' These codes are matched against the Code column of MATRIX_TABLE rows. InitialiseMatrix uses
    ''' them both in its IN filter and in its Select Case, so a new table type has to be added in
    ''' both places.
    ''' </summary>
    Private Const sMATRIX_TABLE_DEPOT As String = "DEPOT"
    Private Const sMATRIX_TABLE_WAREHOUSE As String = "WAREHOUSE"
    Private Const sMATRIX_TABLE_SALES_ORDER_TYPE As String = "SALES_ORDER_TYPE"

    Private Const sMATRIX_TABLE_PRODTYPE As String = "PROD_TYPE"
    Private Const sMATRIX_TABLE_CUSTGROUP As String = "CUST_GROUP"
    Private Const sMATRIX_TABLE_ASSETCATEG As String = "ASSET_CATEG"

    Private Const sMATRIX_TABLE_FREIGHT_TYPE As String = "FREIGHT_TYPE"
    Private Const sMATRIX_TABLE_CREDITORGROUP As String = "CREDITOR_GROUP"

#Region " MATRIX TABLES "

	''' -----------------------------------------------------------------------------
	''' Procedure : InitialiseMatrix()
	''' Purpose   : Will initialise all the Table_Types from the Parameter File for 
	'''             MATRIX_TABLE_TYPE parameters
	'''
	''' ----------------------------------------------------------------------------- 
	Public Sub InitialiseMatrix()
		' Builds a Code IN (...) filter for the MATRIX_TABLE parameter rows, then copies each
		' matching row's ID into the _lMatrixTable_* field for that code. Later matrix searches
		' use those fields as their table-type IDs.
		Dim dsMatrix As DataSet
		Dim sSQLString As String
		Dim lCounter As Integer

		Try
			sSQLString = ""
			' Each code goes through Str2SQL before being joined with ", ", so the fragment reads
			' [Code] IN (x, y, ...) with nine entries and a closing bracket added below.
			sSQLString = " [Code] IN (" & gdbcConnector.Str2SQL(sMATRIX_TABLE_DEPOT)
			sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_WAREHOUSE)
			sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_PRODTYPE)
			sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_SALES_ORDER_TYPE)
			sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_CUSTGROUP)
			sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_ASSETCATEG)

            sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_ROUTE_TYPE)
            sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_FREIGHT_TYPE)
            sSQLString = sSQLString & ", " & gdbcConnector.Str2SQL(sMATRIX_TABLE_CREDITORGROUP)

            sSQLString = sSQLString & " )"

            dsMatrix = gprmParam.GetParamDataset("MATRIX_TABLE", True, False, sSQLString)

            ' Neither is the error result of DatasetIsEmpty. In that case _lSalesAcctCodeID is
            ' reset to 0, the connector's stored exception is reported, and every _lMatrixTable_*
            ' field keeps its previous value.
            If gdbcConnector.DatasetIsEmpty(dsMatrix) = TrueFalseErrorType.Neither Then
                _lSalesAcctCodeID = 0
                gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' Rows whose Code is not listed are ignored. A listed code with no row leaves its
            ' field unchanged. If a code appears twice, the later row overwrites the earlier one.
            For lCounter = 0 To dsMatrix.Tables(0).Rows.Count - 1
                ' CLng on a DBNull ID throws, which jumps to the Catch and leaves any rows after
                ' it unassigned.
                Select Case dsMatrix.Tables(0).Rows(lCounter).Item("Code").ToString
                    Case sMATRIX_TABLE_DEPOT
                        _lMatrixTable_DepotID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))
                    Case sMATRIX_TABLE_WAREHOUSE
                        _lMatrixTable_WarehouseID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))
                    Case sMATRIX_TABLE_PRODTYPE
                        _lMatrixTable_ProdTypeID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))
                    Case sMATRIX_TABLE_CUSTGROUP
                        _lMatrixTable_CustGroupID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))
                    Case sMATRIX_TABLE_ASSETCATEG
                        _lMatrixTable_AssetCategID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))

                    Case sMATRIX_TABLE_ROUTE_TYPE
                        _lMatrixTable_RouteTypeID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))

                    Case sMATRIX_TABLE_FREIGHT_TYPE
                        _lMatrixTable_FreightTypeID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))

                    Case sMATRIX_TABLE_CREDITORGROUP
                        _lMatrixTable_CreditorGroupID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))

                    Case sMATRIX_TABLE_SALES_ORDER_TYPE
                        _lMatrixTable_SalesOrderTypeID = CLng(dsMatrix.Tables(0).Rows(lCounter).Item("ID"))
                End Select
            Next lCounter

		Catch ex As Exception
			' The error is reported, not rethrown, so the caller gets no signal that some matrix
			' IDs may be unset.
			gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try
	End Sub

    ''' <summary>
    ''' Determines which account to use for the Debtors Trade Account raised from the
    ''' invoice.
    ''' </summary>
    Public Overrides Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lTradeDebtorGLAccountID As Long, _
                                                                       ByRef lTradeDebtorGLLocationID As Long) As Boolean
        ' Returns True only when both IDs are 1 or more. Any other outcome returns False after a
        ' warning or an error report.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            ' The outputs are zeroed first so that an exception before the lookups leaves them at
            ' 0, not at the caller's old values.
            lTradeDebtorGLAccountID = 0
            lTradeDebtorGLLocationID = 0

            If Not _bInitialised Then Initialise()

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            ' With all five table-type/row pairs zeroed, the search carries only the trade-debtors
            ' matrix code and no table dimension.
            cMtxSearch.GL_MatrixCodeID = _lTradeDebtorsAcctCodeID
            cMtxSearch.GLMatrixTableTypeID_1 = 0
            cMtxSearch.GLMatrixTableTypeID_2 = 0
            cMtxSearch.GLMatrixTableTypeID_3 = 0
            cMtxSearch.GLMatrixTableTypeID_4 = 0
            cMtxSearch.GLMatrixTableTypeID_5 = 0
            cMtxSearch.GL_MatrixTableID_1 = 0
            cMtxSearch.GL_MatrixTableID_2 = 0
            cMtxSearch.GL_MatrixTableID_3 = 0
            cMtxSearch.GL_MatrixTableID_4 = 0
            cMtxSearch.GL_MatrixTableID_5 = 0

            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            ' The same search object is passed to both lookups, so the account and the location
            ' come from the same matrix criteria.
            lTradeDebtorGLAccountID = GetGL_AccountID(cMtxSearch)
            lTradeDebtorGLLocationID = GetGL_LocationID(cMtxSearch)

            ' The location is checked before the account, so when both are missing only the
            ' location message is shown. On a False return the outputs still hold whatever the
            ' lookups returned.
            If lTradeDebtorGLLocationID < 1 Then
                gchlHandler.MLMsg_Handler("TradeDebtorAccount_1", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If lTradeDebtorGLAccountID < 1 Then
                gchlHandler.MLMsg_Handler("TradeDebtorAccount_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function
    ''' <summary>
    ''' Determines which account to credit/debit when recording foreign currency rounding,
    ''' based on the CLIENT_SPECIFIC parameter FOREIGN_CURRENCY_ROUNDING.
    ''' </summary>
    ''' <param name="lCurrencyGLAccountID"> the account to credit/debit foreign currency rounding </param>
    ''' <param name="lCurrencyGLLocationID"> the location to credit/debit foreign currency rounding </param>
    Public Overrides Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lCurrencyGLAccountID As Long, _
                                                                                  ByRef lCurrencyGLLocationID As Long) As Boolean
        ' Uses the same pattern as the trade-debtors lookup, keyed on _lForeignRoundingCodeID: no
        ' table dimension, location checked before account, and True only when both are at least
        ' 1.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            lCurrencyGLAccountID = 0
            lCurrencyGLLocationID = 0

            If Not _bInitialised Then Initialise()

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lForeignRoundingCodeID
            cMtxSearch.GLMatrixTableTypeID_1 = 0
            cMtxSearch.GLMatrixTableTypeID_2 = 0
            cMtxSearch.GLMatrixTableTypeID_3 = 0
            cMtxSearch.GLMatrixTableTypeID_4 = 0
            cMtxSearch.GLMatrixTableTypeID_5 = 0
            cMtxSearch.GL_MatrixTableID_1 = 0
            cMtxSearch.GL_MatrixTableID_2 = 0
            cMtxSearch.GL_MatrixTableID_3 = 0
            cMtxSearch.GL_MatrixTableID_4 = 0
            cMtxSearch.GL_MatrixTableID_5 = 0

            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lCurrencyGLAccountID = GetGL_AccountID(cMtxSearch)
            lCurrencyGLLocationID = GetGL_LocationID(cMtxSearch)

            ' For example, if the lookups return account 512 and location 0, the
            ' ForeignCurrencyRounding_1 message is shown and False is returned.
            ' lCurrencyGLAccountID still holds 512.
            If lCurrencyGLLocationID < 1 Then
                gchlHandler.MLMsg_Handler("ForeignCurrencyRounding_1", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            If lCurrencyGLAccountID < 1 Then
                gchlHandler.MLMsg_Handler("ForeignCurrencyRounding_2", MsgBoxStyle.Exclamation)
                Exit Function
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Determines which trade debtors account to credit/debit when recording a customer's
    ''' debt (or credit), based on the CLIENT_SPECIFIC parameter TRADE_DEBTORS_BY_CUSTGROUP.
    ''' </summary>
    ''' <param name="lCustGroupID">the customer group's ID</param>
    ''' <param name="lGLAccountID"> the account to credit/debit when recording a debt
    ''' to the customer's trade debtors account</param>
    ''' <param name="lGLLocationID"> the location of the account</param>
    Public Overrides Function SetTradeDebtors_ByCustGroup(ByVal lCustGroupID As Long, _
                                                          ByRef lGLAccountID As Long, _
                                                          ByRef lGLLocationID As Long) As Boolean

        ' Uses one dimension: the customer-group table type from InitialiseMatrix paired with the
        ' caller's group ID. If InitialiseMatrix has not set _lMatrixTable_CustGroupID, the
        ' field's current value is used as it stands.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            lGLAccountID = 0
            lGLLocationID = 0

            If Not _bInitialised Then
                Initialise()
            End If

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lTradeDebtorsByCustGroupAcctCodeID
            ' Only pair 1 is set. Pairs 2 to 5 keep whatever a new cls_GL_MatrixSearch holds.
            cMtxSearch.GLMatrixTableTypeID_1 = _lMatrixTable_CustGroupID
            cMtxSearch.GL_MatrixTableID_1 = lCustGroupID

            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(cMtxSearch)
            lGLLocationID = GetGL_LocationID(cMtxSearch)


            ' True is returned whenever no exception occurs, even if either ID came back 0, so
            ' callers must check the IDs themselves.
            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
	''' Determines which foreign trade debtors account to credit/debit when recording the 
	''' debt or credit of a foreign currency, based on which currency ID is given.
	''' </summary>
	''' <param name="lCurrencyID">the foreign currency's ID</param>
	''' <param name="lGLAccountID"> the account to credit/debit when recording a debt</param>
	''' <param name="lGL_LocationID"> the location of the account</param>
    Public Overrides Function SetForeignTradeDebtors_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, _
                                                                             ByRef lGLAccountID As Long, _
                                                                             ByRef lGL_LocationID As Long) As Boolean

        ' Keys the search on the CURRENCY matrix table type and the caller's currency ID. On a
        ' miss the currency's CURRENCY_TYPE value is added to the warning.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch
        Dim sTmpCurrency As String

        Try
            lGLAccountID = 0
            lGL_LocationID = 0
            If Not _bInitialised Then Initialise()
            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            sTmpCurrency = ""

            cMtxSearch.GL_MatrixCodeID = _lForeignTradeDebtorCodeID
            ' Unlike the other table types, the CURRENCY table-type ID is read from MATRIX_TABLE
            ' on each call through a row filter, not taken from a field set by InitialiseMatrix.
            cMtxSearch.GLMatrixTableTypeID_1 = CLng(GetNumericValueByRowFilter(gtypConnection, "MATRIX_TABLE", "Code = 'CURRENCY'", ReturnTypes.NumericType))
            cMtxSearch.GLMatrixTableTypeID_2 = 0
            cMtxSearch.GLMatrixTableTypeID_3 = 0
            cMtxSearch.GLMatrixTableTypeID_4 = 0
            cMtxSearch.GLMatrixTableTypeID_5 = 0
            cMtxSearch.GL_MatrixTableID_1 = lCurrencyID
            cMtxSearch.GL_MatrixTableID_2 = 0
            cMtxSearch.GL_MatrixTableID_3 = 0
            cMtxSearch.GL_MatrixTableID_4 = 0
            cMtxSearch.GL_MatrixTableID_5 = 0
            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(cMtxSearch)
            lGL_LocationID = GetGL_LocationID(cMtxSearch)

            If lGL_LocationID < 1 Then
                ' The currency text is fetched only on the failure path, purely to fill the
                ' message. For example, currency ID 3 with no matrix entry looks up row 3 of
                ' CURRENCY_TYPE and passes that string to ForeignTradeDebtor_1.
                sTmpCurrency = GetValue(gtypConnection, "CURRENCY_TYPE", ReturnTypes.NumericType, lCurrencyID, ReturnTypes.StringType, False, False)
                gchlHandler.MLMsg_Handler("ForeignTradeDebtor_1", MsgBoxStyle.Exclamation, sTmpCurrency)
                Exit Function
            End If

            If lGLAccountID < 1 Then
                sTmpCurrency = GetValue(gtypConnection, "CURRENCY_TYPE", ReturnTypes.NumericType, lCurrencyID, ReturnTypes.StringType, False, False)
                gchlHandler.MLMsg_Handler("ForeignTradeDebtor_2", MsgBoxStyle.Exclamation, sTmpCurrency)
                Exit Function
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bReturnValue

    End Function

    ''' <summary>
	''' Determines which cost centre account to credit/debit when recording the 
	''' Head office cost centre
	''' </summary>
	Public Function SetHeadOffice_GLCostCentreID(ByRef lOfficeGLCostCentreID As Long) As Boolean
        ' Resolves only a cost centre. CostCentreID is also set to -1 on the search, and a result
        ' below 1 gives a warning and False.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

		Try
			lOfficeGLCostCentreID = 0

			If Not _bInitialised Then
				Initialise()
			End If

			cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
			cMtxSearch.GL_MatrixCodeID = _lHeadOfficeCostCentreID
			cMtxSearch.GLMatrixTableTypeID_1 = 0
			cMtxSearch.GLMatrixTableTypeID_2 = 0
			cMtxSearch.GLMatrixTableTypeID_3 = 0
			cMtxSearch.GLMatrixTableTypeID_4 = 0
			cMtxSearch.GLMatrixTableTypeID_5 = 0
			cMtxSearch.GL_MatrixTableID_1 = 0
			cMtxSearch.GL_MatrixTableID_2 = 0
			cMtxSearch.GL_MatrixTableID_3 = 0
			cMtxSearch.GL_MatrixTableID_4 = 0
			cMtxSearch.GL_MatrixTableID_5 = 0

			cMtxSearch.LocationID = -1
			cMtxSearch.AccountID = -1
			cMtxSearch.CostCentreID = -1

			lOfficeGLCostCentreID = GetGL_CostCentreID(cMtxSearch)

			' lOfficeGLCostCentreID keeps the non-positive lookup result when False is returned.
			If lOfficeGLCostCentreID < 1 Then
				gchlHandler.MLMsg_Handler("HeadOfficeCostCentre_1", MsgBoxStyle.Exclamation)
				Exit Function
			End If
			bReturnValue = True

		Catch ex As Exception
			gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return bReturnValue
	End Function

	''' <summary>
	''' Determines which cost centre account to credit/debit when recording a Depot sold a product
	''' </summary>
	''' <param name="lDepotID">the depot's ID</param>
	''' <returns>The depot's cost centre ID</returns>
    Public Function GetDepot_GLCostCentreID(ByVal lDepotID As Long) As Long
        ' Returns the cost centre for one depot by pairing the depot table type from
        ' InitialiseMatrix with lDepotID. It returns 0 if an exception occurs.
        Dim lReturnCostcentreID As Long = 0
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lDepotCostCentreID 'CostCentre
            cMtxSearch.GLMatrixTableTypeID_1 = _lMatrixTable_DepotID
            cMtxSearch.GLMatrixTableTypeID_2 = 0
            cMtxSearch.GLMatrixTableTypeID_3 = 0
            cMtxSearch.GLMatrixTableTypeID_4 = 0
            cMtxSearch.GLMatrixTableTypeID_5 = 0
            cMtxSearch.GL_MatrixTableID_1 = lDepotID
            cMtxSearch.GL_MatrixTableID_2 = 0
            cMtxSearch.GL_MatrixTableID_3 = 0
            cMtxSearch.GL_MatrixTableID_4 = 0
            cMtxSearch.GL_MatrixTableID_5 = 0

            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1
            cMtxSearch.CostCentreID = -1

            ' No range check or message follows here. A non-positive result from
            ' GetGL_CostCentreID is passed straight back, so the caller must treat values below 1
            ' as not found.
            lReturnCostcentreID = GetGL_CostCentreID(cMtxSearch)

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return lReturnCostcentreID

    End Function

#Region "'BANK"
    ''' <summary>
    ''' Determines which bank/cash account to debit/credit when recording a payment/receipt for a foreign currency,
    ''' based on the bank account's ID.
    ''' </summary>
    ''' <param name="lBankGLAccountID"> returns the bank account to credit/debit</param>
    ''' <param name="lBankGLLocationID"> returns the location of the bank account</param>
    ''' <param name="lBankAccountID">the bank account's ID</param>
    Private Function SetBank_GLAccountID_GLLocationID(ByRef lBankGLAccountID As Long, _
                                                      ByRef lBankGLLocationID As Long, _
                                                      ByVal lBankAccountID As Long) _
                                                      As Boolean
        ' Unlike the matrix lookups, this reads the account and location stored on the bank
        ' account record itself.
        Dim bReturnvalue As Boolean = False
        Dim sSQLString As String
        Dim dsGLAcct As DataSet
        Dim etypEmpty As TrueFalseErrorType

        Try

            lBankGLAccountID = 0
            lBankGLLocationID = 0
            sSQLString = ""

            If Not _bInitialised Then
                Initialise()
            End If

            '---------------------------------------------------------------------
            ' Get the Account/location of the Bank/cash 
            '---------------------------------------------------------------------
            sSQLString = "SELECT [GL_AccountID], [GL_LocationID] "
            sSQLString = sSQLString & " FROM "
            sSQLString = sSQLString & " [FMS_BankAccount] "
            sSQLString = sSQLString & " WHERE "
            ' The ID is a Long turned into text with CStr, so the WHERE clause always holds a
            ' plain number.
            sSQLString = sSQLString & " [ID] = " & CStr(lBankAccountID)

            dsGLAcct = gdbcConnector.GetDataSet(sSQLString)

            ' There are three possible results. Neither means a database error and is reported
            ' with the connector's exception. When the result is not Neither, the row is read only
            ' if the enum value equals False (its zero value). Any other value leaves both outputs
            ' at 0.
            etypEmpty = gdbcConnector.DatasetIsEmpty(dsGLAcct)
            If etypEmpty <> TrueFalseErrorType.Neither Then
                If etypEmpty = False Then
                    ' Only the first row is read. CLng fails on a DBNull column, which goes to the
                    ' Catch with bReturnvalue still False.
                    With dsGLAcct.Tables(0).Rows(0)
                        lBankGLAccountID = CLng(.Item("GL_AccountID"))
                        lBankGLLocationID = CLng(.Item("GL_LocationID"))
                    End With
                    bReturnvalue = True

                End If
            Else
                gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Distribution_Bank_1 is shown on every non-success path that reaches here, including
            ' after a database error was already reported.
            If Not bReturnvalue Then
                gchlHandler.MLMsg_Handler("Distribution_Bank_1", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnvalue
    End Function

#End Region

#End Region


    ''' <summary>
    ''' Returns the current client specific parameter from the Database if the parameter has not
    ''' aleady being passed from DB. The parameter ID is used to find the correct parameter class
    ''' or if not found it gets passed from the Database and then added to the collection.
    ''' </summary>
    ''' <returns>The client specific parameter class</returns>
    Private Function GetParamClass(ByVal sParamName As String, ByVal lParamID As Long) As cls_Param

        ' On a cache miss TryGetValue overwrites this variable, so the initial New instance is
        ' returned only if TryGetValue itself throws.
        Dim cReturnClass As New cls_Param

        ' The cache is keyed by lParamID alone, and sParamName is used only on a miss. A later
        ' call with the same ID but a different name gets the first cached object. Whatever
        ' gprmParam.GetParamClass returns is added, so later calls for that ID make no further
        ' lookup. If the lookup throws, nothing is added and the next call tries again.
        Try

            ' try to get the parameter class from the collection
            If dctParam.TryGetValue(lParamID, cReturnClass) = False Then
                ' class does not exist so look it up
                cReturnClass = gprmParam.GetParamClass(sParamName, lParamID)

                ' if found then add to the collection
                dctParam.Add(lParamID, cReturnClass)
            End If

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return cReturnClass

    End Function


	''' <summary>
	''' Determines which account to credit/debit when recording Payments/Receipts,
	''' based on the CLIENT_SPECIFIC parameter SUSPENSE_ACCOUNT.
	''' </summary>
    ''' <param name="lGLAccountID"> the account to credit/debit when recording Payments/Receipts </param>
    ''' <param name="lGLLocationID"> the location to credit/debit when recording Payments/Receipts </param>
	Public Overrides Function SetSuspense_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, _
                                                                   ByRef lGLLocationID As Long) As Boolean
        ' Unlike the trade-debtors lookups, only an exact 0 is rejected, and the account is
        ' checked before the location. Initialise also runs before the outputs are zeroed, so an
        ' exception inside it leaves the caller's old values in place.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            lGLAccountID = 0
            lGLLocationID = 0

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            ' No table-type/row pairs are set. The search carries only the suspense matrix code
            ' and the -1 location and account values.
            cMtxSearch.GL_MatrixCodeID = _lSuspenseAcctCodeID
            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lGLAccountID = GetGL_AccountID(cMtxSearch)
            lGLLocationID = GetGL_LocationID(cMtxSearch)

            ' A negative result passes both checks and returns True.
            If lGLAccountID = 0 Then
                gchlHandler.MLMsg_Handler("GLSuspense_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            If lGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("GLSuspense_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

	''' <summary>
	''' Determines which tax/vat account to credit/debit when recording a tax payment/receipt,
	''' based on the CLIENT_SPECIFIC parameter TAX_ACCOUNT.
	''' </summary>
    ''' <param name="lTaxGLAccountID"> the account to credit/debit when recording a tax payment/receipt </param>
    ''' <param name="lTaxGLLocationID"> the location to credit/debit when recording a tax payment/receipt </param>
	Public Overrides Function SetTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, _
	ByRef lTaxGLLocationID As Long) As Boolean
        ' Follows the suspense-account pattern with _lTaxAcctCodeID: only the code is set on the
        ' search, account is checked before location, and only an exact 0 fails.
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lTaxAcctCodeID
            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lTaxGLAccountID = GetGL_AccountID(cMtxSearch)
            lTaxGLLocationID = GetGL_LocationID(cMtxSearch)

            ' For example, if the account comes back 0 and the location 7, TaxAccount_1 is shown,
            ' False is returned, and lTaxGLLocationID is left at 7.
            If lTaxGLAccountID = 0 Then
                gchlHandler.MLMsg_Handler("TaxAccount_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            If lTaxGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("TaxAccount_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Same steps as SetTax_GLAccountID_GLLocationID, but keyed on _lServiceTaxAcctCodeID and
    ''' reporting the ServiceTaxAccount_1 and _2 messages.
    ''' </summary>
    Public Overrides Function SetServiceTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, _
                                                                     ByRef lTaxGLLocationID As Long) As Boolean
        Dim bReturnValue As Boolean = False
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            lTaxGLAccountID = 0
            lTaxGLLocationID = 0

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lServiceTaxAcctCodeID
            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lTaxGLAccountID = GetGL_AccountID(cMtxSearch)
            lTaxGLLocationID = GetGL_LocationID(cMtxSearch)

            ' Only an exact 0 is rejected, so the account message takes priority when both IDs are
            ' 0.
            If lTaxGLAccountID = 0 Then
                gchlHandler.MLMsg_Handler("ServiceTaxAccount_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            If lTaxGLLocationID = 0 Then
                gchlHandler.MLMsg_Handler("ServiceTaxAccount_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            bReturnValue = True

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Gets the sales revenue account for invoices and credit notes. The sales account which for the
    ''' U.K. is a non-VAT account is determined from the CLIENT_SPECIFIC parameter SALES_ACCOUNT 
    ''' In this case SALES_ACCOUNT should be the non-VAT or zero-rated sales account. 
    ''' </summary>
    ''' <returns>The Sales GL account number</returns>
    Private Function GetSalesGLAccountID() As Long
        ' Returns only the account ID for the sales matrix code, with no location and no warning.
        ' A result of 0 can mean either no match or an exception, so the caller must check for it.
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch
        Dim lReturnID As Long = 0 ' default error return value

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            cMtxSearch.GL_MatrixCodeID = _lSalesAcctCodeID
            cMtxSearch.LocationID = -1
            cMtxSearch.AccountID = -1

            lReturnID = GetGL_AccountID(cMtxSearch)

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lReturnID
    End Function

    ''' <summary>
    ''' Returns the Sales GL account lReturnID based on the route type of the consignment
    ''' </summary>
    ''' <param name="lConsignmentID">the consignment's ID</param>
    ''' <returns>The calculated sales account ID</returns>
    Private Function GetSalesGLAccountByRouteTypeID(ByVal lConsignmentID As Long) As Long
        ' Picks the sales account by route type: the route-type table from InitialiseMatrix paired
        ' with the shipping or local route-type ID.
        Dim lReturnID As Long = 0 ' default error return value
        Dim cMtxSearch As ClientSpecificInterface.cls_GL_MatrixSearch
        Dim bShipping As Boolean

        Try
            If Not _bInitialised Then
                Initialise()
            End If

            ' The consignment's shipping status alone chooses the row ID. For example, if
            ' IsShippingConsignment returns True, GL_MatrixTableID_1 becomes _lRouteType_Shipping,
            ' otherwise _lRouteType_Local. No other route types are distinguished.
            bShipping = IsShippingConsignment(lConsignmentID, gtypConnection) 'this calls route_type
            cMtxSearch = New ClientSpecificInterface.cls_GL_MatrixSearch
            With cMtxSearch
                .GLMatrixTableTypeID_1 = _lMatrixTable_RouteTypeID
                .GL_MatrixCodeID = _lSalesAcctByRouteTypeID

                If bShipping Then
                    .GL_MatrixTableID_1 = _lRouteType_Shipping
                Else
                    .GL_MatrixTableID_1 = _lRouteType_Local
                End If

                .LocationID = -1
                .AccountID = -1
            End With
            ' Pairs 2 to 5 stay at the search object's defaults. As with GetSalesGLAccountID, a 0
            ' result is returned without a message.
            lReturnID = GetGL_AccountID(cMtxSearch)

        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lReturnID
    End Function

End Class
