' Finds general ledger accounts for service credit lines and location IDs for warehouses.
' GetServiceCreditGLAccounts reads each credit line's total and charge type. It takes each line's
' GL account from the joined Param row's Numfield1. When a debtor cost centre is given, it swaps
' in the account from GetGLAccountID, and it stops with Nothing at the first line that cannot be
' resolved. GetWarehouseLocationID fills a GL matrix search key from warehouse fields and hands it
' to the base class's GetGL_LocationID.
Imports ClientSpecificInterface
Imports CommonLibrary
Imports DBConnector
Imports System.Data.SqlClient
Imports ManageParameters


Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

#Region "Class Variables"

#End Region
#Region "Classes"

#End Region

#Region "Methods"

#Region "Get"


    ''' <summary>
    ''' Returns the rows with resolved accounts. Returns Nothing on a database error, an exception
    ''' or any unresolved line. An empty result comes back as the empty dataset.
    ''' </summary>
    Private Function GetServiceCreditGLAccounts(ByVal lServiceCreditID As Long, ByVal lDebtorCostCentreID As Long) As DataSet
        Dim strSQLQuery As String = ""
        Dim dsData As DataSet
        Dim dteErrorCheck As DBConnector.TrueFalseErrorType

        Try
            strSQLQuery = "SELECT WMS_ServiceCreditLine.LineTotal, Param.Numfield1 AS GLAccountID "
            strSQLQuery += " , WMS_ServiceCreditLine.ChargeTypeID "

            strSQLQuery += "FROM "
            strSQLQuery += " WMS_ServiceCreditLine "
            strSQLQuery += " INNER JOIN Param ON Param.ID = WMS_ServiceCreditLine.ChargeTypeID "

            ' The Long ID is joined straight into the SQL text, so only digits reach the query.
            strSQLQuery += " WHERE ServiceCreditID = " & lServiceCreditID

            dsData = gdbcConnector.GetDataSet(strSQLQuery)

            dteErrorCheck = gdbcConnector.DatasetIsEmpty(dsData)

            If dteErrorCheck = DBConnector.TrueFalseErrorType.ErrorOccurred Then
                gchlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, gdbcConnector.GetErrorException, vbCritical)
            ElseIf dteErrorCheck = DBConnector.TrueFalseErrorType.False Then
                Dim lIndex As Integer
                Dim lGLAccountID As Long

                For lIndex = 0 To dsData.Tables(0).Rows.Count - 1
                    With dsData.Tables(0).Rows(lIndex)
                        lGLAccountID = .Item("GLAccountID")
                        ' A zero Numfield1 means the charge type has no account set up. The
                        ' service code is looked up only so the message can name it.
                        If lGLAccountID = 0 Then
                            Dim strServiceCode As String = ""
                            strServiceCode = gprmParam.GetParamID("SERVICE_CODE", SearchParam_Types.ID, .Item("ChargeTypeID"), SearchParam_SortByTypes.SortByCode)


                            gchlHandler.MLMsg_Handler("WMS_InvoiceDistribution_1", vbExclamation, {strServiceCode}) 'WMS_InvoiceDistribution_1=Accounts Charge Setup for movement type {0} is incomplete.
                            Return Nothing
                        Else
                            ' A zero or negative cost centre keeps the Param account as it is.
                            If lDebtorCostCentreID > 0 Then
                                'check if transaction type has cost centre specific GL Account setup 
                                lGLAccountID = GetGLAccountID(.Item("GLAccountID"), lDebtorCostCentreID)
                                If lGLAccountID = 0 Then
                                    Return Nothing
                                End If

                            End If
                            ' The resolved account is written back into the row, so callers read
                            ' it from GLAccountID.
                            .Item("GLAccountID") = lGLAccountID
                        End If
                    End With
                Next
                ' Commits the edits so every row is marked Unchanged.
                dsData.AcceptChanges()
            End If

            Return dsData
        Catch ex As Exception
            gchlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return Nothing
    End Function
    Public Overrides Function GetWarehouseLocationID(lWarehouseID As Long) As Long
        ' This stays as the result if an exception is caught below.
        GetWarehouseLocationID = 0
        Try
            ' Initialise is called while _bInitialised is False, before the matrix IDs below are
            ' read.
            If _bInitialised = False Then Initialise()
            Dim srchKey As New cls_GL_MatrixSearch

            srchKey.GL_MatrixCodeID = _lWarehouseLocationID
            srchKey.GLMatrixTableTypeID_1 = _lMatrixTable_WarehouseID
            srchKey.GL_MatrixTableID_1 = lWarehouseID
            srchKey.LocationID = -1
            srchKey.AccountID = -1

            Return MyBase.GetGL_LocationID(srchKey)

        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#End Region

End Class
