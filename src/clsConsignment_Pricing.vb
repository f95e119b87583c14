' Overrides the consignment calculation with one that reports success for any consignment and line
' numbers without touching the consignment.
Imports DBStructure

Public Class clsConsignment_Pricing
    Inherits ClientSpecificInterface.clsConsignment

    Public Overrides Function Calculate(ByVal typConsignment As cls_TMS_Consignment, _
                                         ByVal iFreightLine As Integer, _
                                         ByVal iExtraChargeLine As Integer) As Boolean

        Return True

    End Function

End Class
