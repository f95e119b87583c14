''' <summary>
''' Consignment is only stored here. Nothing in this class creates one, so it reads Nothing
''' until assigned.
''' </summary>
Public Class clsPricing
    Inherits ClientSpecificInterface.clsPricing

    Private _typConsigment As ClientSpecificInterface.clsConsignment

    Public Overrides Property Consignment() As ClientSpecificInterface.clsConsignment
        Get
            Return _typConsigment
        End Get
        Set(ByVal value As ClientSpecificInterface.clsConsignment)
            _typConsigment = value
        End Set
    End Property

End Class
