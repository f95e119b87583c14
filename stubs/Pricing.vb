' Stand-in for the host's Pricing assembly: the sundry product cost split. A product's active
' SUNDRY_PRODUCT_COSTING parameter (NumField1 = the product) holds in NumField2 the cost's share of
' the unit price and in NumField3 the labour's share of the cost, both in percent.
Imports DBConnector

Namespace Pricing

    Public Class cls_ProductCost
        Public ProductID As Long
        ''' <summary>The whole cost, labour included.</summary>
        Public CostPrice As Decimal
        Public LabourCost As Decimal
    End Class

    Public Class clsProductCost
        ''' <summary>Backs the cost and its labour out of the unit price; ProductID 0 without a parameter.</summary>
        Public Shared Function GetSundryProductCost(ByVal decUnitPrice As Decimal, ByVal lProductID As Long, ByVal connection As DBConnection) As cls_ProductCost
            Dim param = Costing(lProductID, connection)
            Return Split(decUnitPrice * param.NumField2 / 100, param)
        End Function

        ''' <summary>Splits the labour out of a unit cost; ProductID 0 without a parameter.</summary>
        Public Shared Function GetSundryProductCostSplit(ByVal decUnitCost As Decimal, ByVal lProductID As Long, ByVal connection As DBConnection) As cls_ProductCost
            Return Split(decUnitCost, Costing(lProductID, connection))
        End Function

        Private Shared Function Costing(ByVal lProductID As Long, ByVal connection As DBConnection) As ManageParameters.cls_Param
            Return ManageParameters.clsManageParameters.FirstParam(connection, "SELECT * FROM Param WHERE Param = 'SUNDRY_PRODUCT_COSTING' AND Active = 1 AND NumField1 = @p0 ORDER BY ID", lProductID)
        End Function

        Private Shared Function Split(ByVal decCost As Decimal, ByVal param As ManageParameters.cls_Param) As cls_ProductCost
            If param.ID = 0 Then Return New cls_ProductCost
            Return New cls_ProductCost With {.ProductID = CLng(param.NumField1), .CostPrice = decCost, .LabourCost = decCost * param.NumField3 / 100}
        End Function
    End Class

End Namespace
