' Stand-in for the host's ClientSpecificInterface assembly: the base types that the host loads the
' plug-in through. The GL matrix lookups read the table GL_Matrix of the stand-in database.
Imports DBConnector
Imports DBStructure

Namespace ClientSpecificInterface

    ''' <summary>A GL matrix search: the code, five table type / table id pairs, all 0 by default.</summary>
    Public Class cls_GL_MatrixSearch
        Public GL_MatrixCodeID As Long
        Public GLMatrixTableTypeID_1 As Long
        Public GLMatrixTableTypeID_2 As Long
        Public GLMatrixTableTypeID_3 As Long
        Public GLMatrixTableTypeID_4 As Long
        Public GLMatrixTableTypeID_5 As Long
        Public GL_MatrixTableID_1 As Long
        Public GL_MatrixTableID_2 As Long
        Public GL_MatrixTableID_3 As Long
        Public GL_MatrixTableID_4 As Long
        Public GL_MatrixTableID_5 As Long
        ''' <summary>-1 marks what the caller wants; the lookups do not filter on these.</summary>
        Public AccountID As Long
        Public LocationID As Long
        Public CostCentreID As Long
    End Class

    Public MustInherit Class clsGeneralLedger

        Public MustOverride Sub Initialise()

        Public MustOverride Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lTradeDebtorGLAccountID As Long, ByRef lTradeDebtorGLLocationID As Long) As Boolean
        Public MustOverride Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lCurrencyGLAccountID As Long, ByRef lCurrencyGLLocationID As Long) As Boolean
        Public MustOverride Function SetTradeDebtors_ByCustGroup(ByVal lCustGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetForeignTradeDebtors_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGL_LocationID As Long) As Boolean
        Public MustOverride Function SetSuspense_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean
        Public MustOverride Function SetServiceTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean
        Public MustOverride Function GetSalesLocationID(ByVal lFromDepotID As Long) As Long
        Public MustOverride Function GetWarehouseLocationID(ByVal lWarehouseID As Long) As Long
        Public MustOverride Function GetGLMatrixAccount(ByVal lGLMatrixNameID As Long) As Long

        Public MustOverride Function GetDistributionDetail_ConsInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal typInvDetail As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail()
        Public MustOverride Function GetDistributionDetail_WMSInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal typInvDetail As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail()
        Public MustOverride Function GetDistributionDetail_SalesOrderInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal typInvDetail As cls_FMS_InvoiceHeader) As cls_FMS_DistributionDetail()
        Public MustOverride Function GetDistributionDetail_CashReceipt(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal typCashReceipt As cls_FMS_CashReceiptsHeader) As cls_FMS_DistributionDetail()
        Public MustOverride Function GetDistributionDetail_CreditorPayments(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal typCreditorPayments As cls_FMS_CreditorPaymentsHeader) As cls_FMS_DistributionDetail()
        Public MustOverride Function GetDistributionDetail_Depreciation(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGL_PeriodID As Long, ByVal dteDeprDate As Date, ByVal typDistributionDetail As cls_AMSDistribution) As List(Of cls_FMS_DistributionDetail)

        Public MustOverride Function SetSubcontractorPaymentGLDistribution(ByRef typDistParam As cls_SubcontractorGLDistributionParameters) As Boolean
        Public MustOverride Function SetLineHaulSubbiesCost_LinehaulChargeGLAccount(ByRef lGLAccountID As Long) As Boolean
        Public MustOverride Function SetLineHaulSubbiesCost_AdminFeeGLAccount(ByRef lGLAccountID As Long) As Boolean
        Public MustOverride Function SetCreditorTax_GLDetails(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean
        Public MustOverride Function SetCreditorService_GLDetails(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean
        Public MustOverride Function SetCreditorDisc_GLDetails(ByRef lDiscGLAccountID As Long, ByRef lDiscGLLocationID As Long) As Boolean
        Public MustOverride Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetTradeCreditors_ByCreditorGroup(ByVal lCreditorGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetForeignTradeCreditor_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGL_LocationID As Long) As Boolean
        Public MustOverride Function SetWarrantyClaim_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetCredPayment_WTax_GLAccountID_GLLocationID(ByRef lTaxGLAccountID As Long, ByRef lTaxGLLocationID As Long) As Boolean
        Public MustOverride Function SetCredPayment_Adjustments_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Public MustOverride Function SetCredPayment_AdjParam_GLAccountID_GLLocationID(ByVal lParamID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean

        ''' <summary>The GL account of the matrix row that the search selects; 0 when there is none.</summary>
        Public Function GetGL_AccountID(ByVal search As cls_GL_MatrixSearch) As Long
            Return MatrixValue(search, "AccountID")
        End Function

        Public Function GetGL_LocationID(ByVal search As cls_GL_MatrixSearch) As Long
            Return MatrixValue(search, "LocationID")
        End Function

        Public Function GetGL_CostCentreID(ByVal search As cls_GL_MatrixSearch) As Long
            Return MatrixValue(search, "CostCentreID")
        End Function

        ''' <summary>Location comes before account.</summary>
        Public Function GetDistDetail(ByVal decAmount As Decimal, ByVal dteDate As Date, ByVal lDocID As Long, ByVal lDocTypeID As Long,
                                      ByVal lLocationID As Long, ByVal lAccountID As Long, ByVal lJournalHeaderID As Long, ByVal lPeriodID As Long,
                                      Optional ByVal lCurrencyID As Long = 0) As cls_FMS_DistributionDetail
            Return New cls_FMS_DistributionDetail With {.Amount = decAmount, .DocDate = dteDate, .DocID = lDocID, .DocTypeID = lDocTypeID,
                .GL_LocationID = lLocationID, .GL_AccountID = lAccountID, .JournalHeaderID = lJournalHeaderID, .GL_PeriodID = lPeriodID, .CurrencyID = lCurrencyID}
        End Function

        Private Function MatrixValue(ByVal s As cls_GL_MatrixSearch, ByVal sColumn As String) As Long
            Dim rows = clsDBConnector.Fetch(CommonLibrary.CommonLibrary.gtypConnection,
                "SELECT " & sColumn & " FROM GL_Matrix WHERE GL_MatrixCodeID = @p0" &
                " AND GLMatrixTableTypeID_1 = @p1 AND GL_MatrixTableID_1 = @p2 AND GLMatrixTableTypeID_2 = @p3 AND GL_MatrixTableID_2 = @p4" &
                " AND GLMatrixTableTypeID_3 = @p5 AND GL_MatrixTableID_3 = @p6 AND GLMatrixTableTypeID_4 = @p7 AND GL_MatrixTableID_4 = @p8" &
                " AND GLMatrixTableTypeID_5 = @p9 AND GL_MatrixTableID_5 = @p10 ORDER BY ID",
                s.GL_MatrixCodeID, s.GLMatrixTableTypeID_1, s.GL_MatrixTableID_1, s.GLMatrixTableTypeID_2, s.GL_MatrixTableID_2,
                s.GLMatrixTableTypeID_3, s.GL_MatrixTableID_3, s.GLMatrixTableTypeID_4, s.GL_MatrixTableID_4,
                s.GLMatrixTableTypeID_5, s.GL_MatrixTableID_5).Rows
            Return If(rows.Count = 0, 0, CLng(rows(0)(0)))
        End Function
    End Class

    ''' <summary>
    ''' The pricing hook's base classes sit in a module: files that import both DBStructure and
    ''' ClientSpecificInterface then find DBStructure.clsConsignment first for the unqualified name,
    ''' while ClientSpecificInterface.clsConsignment still resolves when qualified.
    ''' </summary>
    Public Module PricingHook
        Public MustInherit Class clsConsignment
            Public MustOverride Function Calculate(ByVal typConsignment As cls_TMS_Consignment, ByVal iFreightLine As Integer, ByVal iExtraChargeLine As Integer) As Boolean
        End Class

        Public MustInherit Class clsPricing
            Public MustOverride Property Consignment As clsConsignment
        End Class
    End Module

End Namespace
