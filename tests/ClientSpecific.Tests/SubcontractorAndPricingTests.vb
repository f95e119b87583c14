' J14 subcontractor payment GL distribution and J15 the pricing hook.
Public Class SubcontractorAndPricingTests
    Inherits LedgerTest

    <Fact>
    Public Sub SubcontractorPayment_FillsTheParametersFromParamAndMatrix()
        ' Row 402 supplies the BAS category 9 from NumField1, delivery 6100 from NumField2 and
        ' pickup 6200 from NumField4.
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2, NumField4) VALUES (402, 'SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION', 'DEFAULT', 9, 6100, 6200)")
        Matrix(TAX_PURCHASE, 2300, 7)
        Matrix(DISCOUNT_PURCHASE, 5500, 7)
        Matrix(MANIFEST_INV_COST, 6300, 0)
        Matrix(MANIFEST_INV_ADMIN_FEE, 6400, 0)
        Dim p As New cls_SubcontractorGLDistributionParameters

        Assert.True(Host.SetSubcontractorPaymentGLDistribution(p))

        ' The tax and discount accounts and locations come from the purchase matrix rows; the
        ' linehaul accounts come from the manifest rows.
        Assert.Equal({9L, 6100L, 6200L, 2300L, 7L, 5500L, 7L, 6300L, 6400L},
                     {p.BASCategoryID, p.GLAccountID_Delivery, p.GLAccountID_Pickup, p.GLAccountID_Tax, p.GLLocationID_Tax,
                      p.GLAccountID_Disc, p.GLLocationID_Disc, p.GLAccountID_LinehaulSubcontractor, p.GLAccountID_LinehaulAdminFee})
    End Sub

    <Fact>
    Public Sub SubcontractorPayment_FalseWithoutTheAdminFeeAccount()
        Exec("INSERT INTO Param (ID, Param, Code, NumField1, NumField2, NumField4) VALUES (402, 'SUBCONTRACTOR_PAYMENT_GL_DISTRIBUTION', 'DEFAULT', 9, 6100, 6200)")
        Matrix(MANIFEST_INV_COST, 6300, 0)
        Dim p As New cls_SubcontractorGLDistributionParameters
        Dim lAccount As Long = -5

        ' With no admin fee matrix row the fill fails, yet the admin fee lookup still returns True
        ' and overwrites the -5 with 0.
        Assert.False(Host.SetSubcontractorPaymentGLDistribution(p))
        Assert.True(Host.SetLineHaulSubbiesCost_AdminFeeGLAccount(lAccount))
        Assert.Equal(0, lAccount)
    End Sub

    <Fact>
    Public Sub PricingHook_HoldsTheConsignmentAndCalculateLeavesItAsItWas()
        Exec("INSERT INTO TMS_Consignment (ID, Consignment_Number, SubTotal, Tax) VALUES (1, 'CN-1', 200, 20)")
        Dim pricing As ClientSpecificInterface.clsPricing = New ClientSpecific.clsPricing
        Dim hook As ClientSpecificInterface.clsConsignment = New ClientSpecific.clsConsignment_Pricing
        Dim consignment = clsConsignment.GetConsignment(1, gtypConnection, True)

        ' The hook starts as Nothing and holds the very object assigned to it.
        Assert.Null(pricing.Consignment)
        pricing.Consignment = hook

        Assert.Same(hook, pricing.Consignment)
        ' Calculate returns True and leaves the consignment's number, subtotal and tax unchanged.
        Assert.True(pricing.Consignment.Calculate(consignment, 0, 0))
        Assert.Equal(("CN-1", 200D, 20D), (consignment.Consignment_Number, consignment.SubTotal, consignment.Tax))
    End Sub
End Class
