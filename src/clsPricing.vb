''' <summary>
''' Holds the consignment object given to this pricing class in a private field and returns that
''' same reference, with no other logic.
''' </summary>
Public Class clsPricing
    Inherits ClientSpecificInterface.clsPricing

    Private _typConsignment As ClientSpecificInterface.clsConsignment

    Public Overrides Property Consignment() As ClientSpecificInterface.clsConsignment
        Get
            Return _typConsignment
        End Get
        Set(ByVal value As ClientSpecificInterface.clsConsignment)
            _typConsignment = value
        End Set
    End Property

End Class
