' Stand-in for the host's CommonLibrary assembly: the globals the host sets before it calls the
' plug-in, and the rounding the ledger code uses.
Namespace CommonLibrary

    Public Class CommonLibraryFunctions
        ''' <summary>Rounds midpoints away from zero; -1 places means the currency's 2 places.</summary>
        Public Function RoundNumber(ByVal value As Decimal, ByVal iPlaces As Integer) As Decimal
            Return Math.Round(value, If(iPlaces = -1, 2, iPlaces), MidpointRounding.AwayFromZero)
        End Function
    End Class

    Namespace CommonLibrary
        Public Module ApplicationGlobals
            Public gtypConnection As DBConnector.DBConnection
            Public gdbcConnector As DBConnector.clsDBConnector
            Public gprmParam As ManageParameters.clsManageParameters
            Public gchlHandler As CentralHandlerLibrary.clsCentralHandler
            Public gcmlFunction As Global.CommonLibrary.CommonLibraryFunctions
        End Module
    End Namespace

End Namespace
