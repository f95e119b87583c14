' Stand-in for the host's DBStructure assembly: the carrier classes and the loaders that read them
' from the stand-in database. A loader given an id with no row returns an empty carrier (ids 0).
' Carriers that the host fills itself (invoices, receipts, payments, depreciation) are plain fields.
Imports System.Reflection
Imports DBConnector
Imports ManageParameters

Namespace DBStructure

    ''' <summary>Fills a carrier's public fields from the columns of the same name.</summary>
    Friend Module Loader
        Function Fill(Of T As New)(ByVal row As DataRow) As T
            Dim item As New T
            For Each field As FieldInfo In GetType(T).GetFields()
                If row.Table.Columns.Contains(field.Name) AndAlso Not IsDBNull(row(field.Name)) Then
                    Dim value = row(field.Name)
                    If field.FieldType.IsEnum Then
                        field.SetValue(item, [Enum].ToObject(field.FieldType, Convert.ToInt32(value)))
                    Else
                        field.SetValue(item, Convert.ChangeType(value, field.FieldType))
                    End If
                End If
            Next
            Return item
        End Function

        Function All(Of T As New)(ByVal connection As DBConnection, ByVal sSQL As String, ParamArray values() As Object) As List(Of T)
            Return clsDBConnector.Fetch(connection, sSQL, values).Rows.Cast(Of DataRow).Select(Function(r) Fill(Of T)(r)).ToList()
        End Function

        Function First(Of T As New)(ByVal connection As DBConnection, ByVal sSQL As String, ParamArray values() As Object) As T
            Dim rows = clsDBConnector.Fetch(connection, sSQL, values).Rows
            Return If(rows.Count = 0, New T, Fill(Of T)(rows(0)))
        End Function

        Function ById(Of T As New)(ByVal connection As DBConnection, ByVal sTable As String, ByVal lID As Long) As T
            Return First(Of T)(connection, "SELECT * FROM " & sTable & " WHERE ID = @p0", lID)
        End Function

        Function Scalar(ByVal connection As DBConnection, ByVal sSQL As String, ParamArray values() As Object) As Long
            Dim rows = clsDBConnector.Fetch(connection, sSQL, values).Rows
            Return If(rows.Count = 0 OrElse IsDBNull(rows(0)(0)), 0, CLng(rows(0)(0)))
        End Function
    End Module

    ''' <summary>GetDetails for the lookups that the host's text boxes use: code and description by ID.</summary>
    Public MustInherit Class clsDetails
        Private ReadOnly _sSource As String

        ''' <param name="sSource">SQL that selects the code and the description of the row @p0.</param>
        Protected Sub New(ByVal sSource As String)
            _sSource = sSource
        End Sub

        Public Sub GetDetails(ByVal lID As Long, ByRef sCode As String, ByRef sDescription As String,
                              Optional ByVal sFilter As String = "", Optional ByVal sExtra As String = "",
                              Optional ByVal eField As AdvancedTextBox.eSearchField = AdvancedTextBox.eSearchField.ID,
                              Optional ByVal handler As CentralHandlerLibrary.clsCentralHandler = Nothing)
            Dim rows = clsDBConnector.Fetch(CommonLibrary.CommonLibrary.gtypConnection, _sSource, lID).Rows
            If rows.Count = 0 Then Return
            sCode = rows(0)(0).ToString
            sDescription = rows(0)(1).ToString
        End Sub
    End Class

#Region "Carriers the host fills"

    Public Class cls_FMS_InvoiceHeader
        Public ID As Long
        Public InvoiceNo As String = ""
        Public CustID As Long
        Public Type_InvCred As Long
        Public ConsolidateInv As YesNoType = YesNoType.No
        Public DateField1 As Date
        Public SubTotal As Decimal
        Public TotalExtras As Decimal
        Public TotalTax As Decimal
        Public TotalAmount As Decimal
        Public NumField1 As Long
        Public NumField3 As Long
        Public NumField4 As Long
        Public TextField1 As String = ""
        Public InvoiceLines As cls_FMS_InvoiceLines() = {}
    End Class

    Public Class cls_FMS_InvoiceLines
        Public NumField1 As Long
        Public NumField2 As Decimal
        Public NumField3 As Decimal
        Public NumField7 As Long
        Public NumField8 As Long
        Public Amount As Decimal
        Public TextField1 As String = ""
    End Class

    Public Class cls_FMS_DistributionDetail
        Public Amount As Decimal
        Public DocDate As Date
        Public DocID As Long
        Public DocTypeID As Long
        Public GL_LocationID As Long
        Public GL_AccountID As Long
        Public JournalHeaderID As Long
        Public GL_PeriodID As Long
        Public CurrencyID As Long
        Public ExchangeRate As Decimal
    End Class

    Public Class cls_FMS_CashReceiptsHeader
        Public ID As Long
        Public CustomerID As Long
        Public BankAccountID As Long
        Public CurrencyID As Long
        Public ExchangeRate As Decimal
        Public ReceiptDate As Date
        Public TotalAmount As Decimal
        Public UnAllocatedDiscount As Decimal
        Public Details As cls_FMS_CashReceiptsLines() = {}
        Public Adjustments As New List(Of cls_PaymentAdjustments)
    End Class

    Public Class cls_FMS_CashReceiptsLines
        Public AmountPaid As Decimal
        Public DiscountAllowed As Decimal
        Public Adjustments As Decimal
        Public WithholdingTaxAmount As Decimal
        Public _OrigExchangeRate As Decimal
    End Class

    Public Class cls_PaymentAdjustments
        Public AdjustmentTypeID As Long
        Public Amount As Decimal
        Public Additional As YesNoType = YesNoType.No
    End Class

    Public Class cls_FMS_CreditorPaymentsHeader
        Public ID As Long
        Public CreditorID As Long
        Public BankAccountID As Long
        Public CurrencyID As Long
        Public ExchangeRate As Decimal
        Public PaymentDate As Date
        Public Details As New List(Of cls_FMS_CreditorPaymentsLines)
        Public Adjustments As New List(Of cls_PaymentAdjustments)
    End Class

    Public Class cls_FMS_CreditorPaymentsLines
        Public AmountPaid As Decimal
        Public Adjustments As Decimal
        Public WithholdingTaxAmount As Decimal
        Public _OrigExchangeRate As Decimal
    End Class

    Public Class cls_AMSDistribution
        Public AssetDeprID As Long
        Public CategoryID As Long
        Public GLAccountID As Long
        Public GLLocationID As Long
        Public Amount As Double
    End Class

    Public Class cls_SubcontractorGLDistributionParameters
        Public BASCategoryID As Long
        Public GLAccountID_Delivery As Long
        Public GLAccountID_Pickup As Long
        Public GLAccountID_Tax As Long
        Public GLLocationID_Tax As Long
        Public GLAccountID_Disc As Long
        Public GLLocationID_Disc As Long
        Public GLAccountID_LinehaulSubcontractor As Long
        Public GLAccountID_LinehaulAdminFee As Long
    End Class

#End Region

#Region "Consignments, extra charges and credit notes"

    Public Class cls_TMS_Consignment
        Public ID As Long
        Public Consignment_Number As String = ""
        Public PickupDepotID As Long
        Public DeliveryDepotID As Long
        Public SenderAreaID As Long
        Public ReceiverAreaID As Long
        Public FreightTypeID As Long
        Public SubTotal As Decimal
        Public ExtraCharges As Decimal
        Public Tax As Decimal
        Public ExtraChargeLines As cls_TMS_ConsignmentExtraCharge() = {}
    End Class

    Public Class cls_TMS_ConsignmentExtraCharge
        Public ChargeID As Long
        Public GLAccountID As Long
        Public Total As Double
        Public _UseCostCentreFlag As YesNoType = YesNoType.No
    End Class

    Public Class clsConsignment
        Public Shared Function GetConsignment(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_TMS_Consignment
            Return ById(Of cls_TMS_Consignment)(connection, "TMS_Consignment", lID)
        End Function

        Public Shared Function GetConsignmentConsolidateFlag(ByVal lID As Long, ByVal connection As DBConnection) As Boolean
            Return Scalar(connection, "SELECT Consolidate FROM TMS_Consignment WHERE ID = @p0", lID) = 1
        End Function

        ''' <summary>True when the consignment's route type is the ROUTE_TYPE row of code "1".</summary>
        Public Shared Function IsShippingConsignment(ByVal lID As Long, ByVal connection As DBConnection) As Boolean
            Return Scalar(connection, "SELECT COUNT(*) FROM TMS_Consignment c JOIN Param p ON p.ID = c.RouteTypeID AND p.Param = 'ROUTE_TYPE' WHERE c.ID = @p0 AND p.Code = '1'", lID) > 0
        End Function
    End Class

    Public Class clsConsignmentExtraCharge
        Public Shared Function GetConsignmentExtraCharges(ByVal lConsignmentID As Long) As cls_TMS_ConsignmentExtraCharge()
            Return All(Of cls_TMS_ConsignmentExtraCharge)(CommonLibrary.CommonLibrary.gtypConnection, "SELECT * FROM TMS_ConsignmentExtraCharge WHERE ConsignmentID = @p0 ORDER BY ID", lConsignmentID).ToArray()
        End Function
    End Class

    Public Class cls_TMS_ExtraCharge
        Public ID As Long
        Public GLAccountID As Long
    End Class

    Public Class clsExtraCharge
        Public Shared Function GetExtraCharge_Code(ByVal sCode As String, ByVal connection As DBConnection) As cls_TMS_ExtraCharge
            Return First(Of cls_TMS_ExtraCharge)(connection, "SELECT * FROM TMS_ExtraCharge WHERE Code = @p0", sCode)
        End Function

        Public Shared Function GetExtraCharge_ID(ByVal lID As Long, ByVal connection As DBConnection) As cls_TMS_ExtraCharge
            Return ById(Of cls_TMS_ExtraCharge)(connection, "TMS_ExtraCharge", lID)
        End Function

        ''' <summary>sWhere is the caller's WHERE clause.</summary>
        Public Shared Function GetExtraChargeID(ByVal sWhere As String, ByVal connection As DBConnection) As Long
            Return Scalar(connection, "SELECT ID FROM TMS_ExtraCharge " & sWhere & " ORDER BY ID")
        End Function
    End Class

    Public Class cls_TMS_CNCredit
        Public SubTotal As Decimal
        Public Tax As Decimal
        Public CreditLines As cls_TMS_CNCreditLine() = {}
    End Class

    Public Class cls_TMS_CNCreditLine
        Public ConsignmentID As Long
        Public DepotID As Long
        Public _GLAccountID As Long
        Public LineTotal As Decimal
    End Class

    Public Class clsCNCredit
        Public Shared Function GetTMS_CNCredit(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_TMS_CNCredit
            Dim credit = ById(Of cls_TMS_CNCredit)(connection, "TMS_CNCredit", lID)
            credit.CreditLines = All(Of cls_TMS_CNCreditLine)(connection, "SELECT * FROM TMS_CNCreditLine WHERE CNCreditID = @p0 ORDER BY ID", lID).ToArray()
            Return credit
        End Function
    End Class

#End Region

#Region "Depots, manifests, fleets and routes"

    Public Class cls_TMS_Depot
        Public Code As String = ""
    End Class

    Public Class clsTMS_Depot
        Inherits clsDetails

        Public Sub New()
            MyBase.New("SELECT Code, Description FROM TMS_Depot WHERE ID = @p0")
        End Sub

        Public Shared Function GetTMS_Depot(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_TMS_Depot
            Return ById(Of cls_TMS_Depot)(connection, "TMS_Depot", lID)
        End Function

        Public Shared Function GetDepotIDFromPickupDeliveryArea(ByVal lAreaID As Long, ByVal connection As DBConnection) As Long
            Return Scalar(connection, "SELECT DepotID FROM TMS_Area WHERE ID = @p0", lAreaID)
        End Function
    End Class

    Public Class cls_TMS_Manifest
        Public TruckID As Long
        Public RouteCodeID As Long
    End Class

    Public Class clsTMS_Manifest
        Public Shared Function GetTMS_Manifest(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_TMS_Manifest
            Return ById(Of cls_TMS_Manifest)(connection, "TMS_Manifest", lID)
        End Function
    End Class

    Public Class clsManifestLine
        ''' <summary>sWhere and sOrderBy are the caller's fragments, without their keywords.</summary>
        Public Shared Function GetManifestLinesAsDataRows(ByVal sWhere As String, ByVal connection As DBConnection, ByVal sOrderBy As String) As DataRow()
            Dim sql = "SELECT * FROM TMS_ManifestLine WHERE " & sWhere & " ORDER BY " & If(sOrderBy = "", "ID", sOrderBy)
            Return clsDBConnector.Fetch(connection, sql).Select()
        End Function
    End Class

    Public Class cls_TMS_ManifestFleet
        Public FleetID As Long
    End Class

    Public Class clsTMS_ManifestFleet
        Public Shared Function GetManifestFleets(ByVal lManifestID As Long, ByVal connection As DBConnection) As List(Of cls_TMS_ManifestFleet)
            Return All(Of cls_TMS_ManifestFleet)(connection, "SELECT * FROM TMS_ManifestFleet WHERE ManifestID = @p0 ORDER BY ID", lManifestID)
        End Function
    End Class

    Public Class cls_Fleet
        Public FleetNo As String = ""
        Public RegistrationNo As String = ""
        Public GL_CostCentreID As Long
    End Class

    Public Class clsFleet
        Public Shared Function GetFleet(ByVal lID As Long, ByVal connection As DBConnection) As cls_Fleet
            Return ById(Of cls_Fleet)(connection, "Fleet", lID)
        End Function
    End Class

    Public Class cls_RouteHeader
        Public TotalKm As Decimal
    End Class

    Public Class clsRouteHeader
        Public Shared Function GetRouteHeader(ByVal lID As Long, ByVal connection As DBConnection) As cls_RouteHeader
            Return ById(Of cls_RouteHeader)(connection, "RouteHeader", lID)
        End Function
    End Class

#End Region

#Region "Ledger accounts, banks and cost centres"

    Public Class cls_FMS_GL_Account
        Public ID As Long
        Public AccountID As Long
    End Class

    Public Class clsGL_AccountFunction
        Public Shared Function GetFMS_GL_Account(ByVal lID As Long, ByVal connection As DBConnection) As cls_FMS_GL_Account
            Return ById(Of cls_FMS_GL_Account)(connection, "FMS_GL_Account", lID)
        End Function

        ''' <summary>sWhere is the caller's WHERE clause.</summary>
        Public Shared Function GetFMS_GL_Account(ByVal sWhere As String, ByVal connection As DBConnection) As cls_FMS_GL_Account
            Return First(Of cls_FMS_GL_Account)(connection, "SELECT * FROM FMS_GL_Account " & sWhere & " ORDER BY ID")
        End Function
    End Class

    Public Class clsAccount
        Inherits clsDetails
        Public Sub New()
            MyBase.New("SELECT AccountNo, Description FROM FMS_Account WHERE ID = @p0")
        End Sub
    End Class

    Public Class clsGLCostCentre
        Inherits clsDetails
        Public Sub New()
            MyBase.New("SELECT Code, Description FROM FMS_GL_CostCentre WHERE ID = @p0")
        End Sub
    End Class

    Public Class cls_FMS_BankAccount
        Public CurrencyID As Long
    End Class

    Public Class clsBankAccount
        Public Shared Function GetFMS_BankAccount(ByVal lID As Long, ByVal connection As DBConnection) As cls_FMS_BankAccount
            Return ById(Of cls_FMS_BankAccount)(connection, "FMS_BankAccount", lID)
        End Function
    End Class

#End Region

#Region "Debtors, creditors, orders, warehouses and the company"

    Public Class cls_DB_Debtor
        Public CustomGroupID As Long
    End Class

    Public Class cls_ARM_Debtor
        Inherits cls_DB_Debtor
    End Class

    Public Class clsDebtor
        Inherits clsDetails
        Public Sub New()
            MyBase.New("SELECT Code, Name FROM Debtor WHERE ID = @p0")
        End Sub

        Public Shared Function GetDebtor(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean, Optional ByVal bCached As Boolean = True) As cls_DB_Debtor
            Return ById(Of cls_DB_Debtor)(connection, "Debtor", lID)
        End Function
    End Class

    Public Class cls_Creditor
        Public CreditorGroupID As Long
    End Class

    Public Class clsCreditor
        Public Shared Function GetCreditor(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_Creditor
            Return ById(Of cls_Creditor)(connection, "Creditor", lID)
        End Function
    End Class

    Public Class cls_SalesOrder
        Public OrderTypeID As Long
        Public CurrencyID As Long
        Public ExchangeRate As Decimal
    End Class

    Public Class clsSalesOrder
        Public Shared Function GetSalesOrder(ByVal lID As Long, ByVal connection As DBConnection, ByVal bFull As Boolean) As cls_SalesOrder
            Return ById(Of cls_SalesOrder)(connection, "SalesOrder", lID)
        End Function
    End Class

    Public Class cls_WMS_Warehouse
        Public Description As String = ""
    End Class

    Public Class clsWarehouse
        Public Shared Function GetWarehouse(ByVal connection As DBConnection, ByVal lID As Long, ByVal bFull As Boolean, ByVal bCached As Boolean) As cls_WMS_Warehouse
            Return ById(Of cls_WMS_Warehouse)(connection, "WMS_Warehouse", lID)
        End Function
    End Class

    Public Class cls_CompanyInfo
        Public OperCurrencyID As Long
    End Class

    Public Class clsCompanyInfo
        Public Shared Function GetCompanyInfo(ByVal connection As DBConnection) As cls_CompanyInfo
            Return First(Of cls_CompanyInfo)(connection, "SELECT * FROM CompanyInfo ORDER BY ID")
        End Function
    End Class

    Public Class clsModulesInstalled
        Public Shared Function IsModuleInst(ByVal lModuleID As Long, ByVal connection As DBConnection, Optional ByVal bShowMessage As Boolean = False) As Boolean
            Return Scalar(connection, "SELECT COUNT(*) FROM ModulesInstalled WHERE ModuleID = @p0", lModuleID) > 0
        End Function
    End Class

    Public Class clsProduct_Cached
        ''' <summary>The product type is a PRODUCT_TYPE parameter row.</summary>
        Public Shared Function GetProductType(ByVal lProductTypeID As Long, ByVal connection As DBConnection) As cls_Param
            Return clsManageParameters.FirstParam(connection, "SELECT * FROM Param WHERE Param = 'PRODUCT_TYPE' AND ID = @p0", lProductTypeID)
        End Function
    End Class

#End Region

#Region "Parameters and preferences"

    Public Class clsParamVar
        ''' <summary>
        ''' The group's row whose ID (a numeric value) or Code (any other value) equals value: its ID
        ''' when the return type is numeric, else its Description; 0 or "" when there is none. It
        ''' only feeds messages, so it never throws.
        ''' </summary>
        Public Shared Function GetValue(ByVal connection As DBConnection, ByVal sParam As String, ByVal eSearch As ReturnTypes, ByVal value As Object,
                                        ByVal eReturn As ReturnTypes, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False) As Object
            Dim bNumeric = eReturn = ReturnTypes.ID OrElse eReturn = ReturnTypes.Integer OrElse eReturn = ReturnTypes.NumericType
            Try
                Dim sColumn = If(IsNumeric(value), "ID::text", "Code")
                Dim param = clsManageParameters.FirstParam(connection, "SELECT * FROM Param WHERE Param = @p0 AND " & sColumn & " = @p1", sParam, CStr(value))
                Return If(bNumeric, CObj(param.ID), param.Description)
            Catch ex As Exception
                Return If(bNumeric, CObj(0L), "")
            End Try
        End Function

        Public Shared Function GetNumericValue(ByVal connection As DBConnection, ByVal sParam As String, ByVal eReturn As ReturnTypes, ByVal value As Object,
                                               ByVal eSearch As ReturnTypes, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False) As Decimal
            Return CDec(GetValue(connection, sParam, eSearch, value, ReturnTypes.ID))
        End Function

        ''' <summary>The ID of the group's first row that sFilter (the caller's WHERE fragment) selects.</summary>
        Public Shared Function GetNumericValueByRowFilter(ByVal connection As DBConnection, ByVal sParam As String, ByVal sFilter As String, ByVal eReturn As ReturnTypes) As Decimal
            Return Scalar(connection, "SELECT ID FROM Param WHERE Param = @p0 AND (" & sFilter & ") ORDER BY ID", sParam)
        End Function
    End Class

    ''' <summary>Preferences of one group, from the table DefaultValue (GroupName, Name, Value).</summary>
    Public Class clsDefaultValueVar
        Public Enum EnumReturnValue
            Value = 0
            DefaultValue = 1
            PARAMETER_VALUE = 2
            Code = 3
        End Enum

        Private ReadOnly _connection As DBConnection
        Private ReadOnly _sGroup As String

        Public Sub New(ByVal connection As DBConnection, ByVal sGroup As String)
            _connection = connection
            _sGroup = sGroup
        End Sub

        ''' <summary>The stored text, "" when unset.</summary>
        Public Function GetValue(ByVal sName As String, ByVal eReturn As EnumReturnValue) As String
            Dim rows = clsDBConnector.Fetch(_connection, "SELECT Value FROM DefaultValue WHERE GroupName = @p0 AND Name = @p1", _sGroup, sName).Rows
            Return If(rows.Count = 0, "", rows(0)(0).ToString)
        End Function

        ''' <summary>The stored value as a number, 0 when unset.</summary>
        Public Function GetValue_DefaultValue(ByVal sName As String) As Decimal
            Return CDec(Val(GetValue(sName, EnumReturnValue.DefaultValue)))
        End Function
    End Class

    ''' <summary>The YES_NO parameter group: rows of code YES and NO. Their value is the row's ID.</summary>
    Public Class clsYesNoVar
        Public Shared Function GetValue(ByVal connection As DBConnection, ByVal eYesNo As YesNoType, Optional ByVal eReturn As ReturnTypes = ReturnTypes.ID) As Long
            Return Scalar(connection, "SELECT ID FROM Param WHERE Param = 'YES_NO' AND Code = @p0", If(eYesNo = YesNoType.Yes, "YES", "NO"))
        End Function

        Public Shared Function Yes(ByVal connection As DBConnection) As Long
            Return GetValue(connection, YesNoType.Yes)
        End Function
    End Class

#End Region

End Namespace
