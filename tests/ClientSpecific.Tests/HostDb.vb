' The host's part for the tests: the globals, a clean database with the seed rows, and helpers that
' add rows and read what the ledger reported.
Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base for every test class. xUnit builds a new instance for each Fact, so this constructor resets
''' the shared globals and reruns seed.sql before every test. A derived constructor runs after it,
''' so its rows land on top of the seed. All tests share one database and these globals, which is
''' why parallel test runs are switched off for the assembly.
''' </summary>
Public MustInherit Class LedgerTest
    ''' <summary>
    ''' The two-argument If returns the environment variable when it is set and falls back to the
    ''' local default only when it is Nothing.
    ''' </summary>
    Protected Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("CLIENTSPECIFIC_DB"), "Host=localhost;Username=postgres;Password=postgres;Database=clientspecific")

    Protected ReadOnly Ledger As ClientSpecific.clsGeneralLedger

    Protected Sub New()
        ' The order follows the constructor arguments: the handler feeds the connection, and the
        ' connection feeds both the connector and the parameter manager.
        gchlHandler = New CentralHandlerLibrary.clsCentralHandler
        gtypConnection = New DBConnector.DBConnection(ConnectionString, gchlHandler)
        gdbcConnector = New DBConnector.clsDBConnector(gtypConnection)
        gprmParam = New ManageParameters.clsManageParameters(gtypConnection, gdbcConnector)
        gcmlFunction = New CommonLibrary.CommonLibraryFunctions
        ' seed.sql is read from the test output folder. The ledger is built only after the globals
        ' exist and the seed has run.
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.sql")))
        Ledger = New ClientSpecific.clsGeneralLedger
    End Sub

    ''' <summary>The plug-in as the host holds it.</summary>
    Protected ReadOnly Property Host As ClientSpecificInterface.clsGeneralLedger
        Get
            ' Returns the same object as Ledger, typed as the host's class. Tests call members the
            ' host type declares through Host, and the plug-in's own extra members through Ledger.
            Return Ledger
        End Get
    End Property

    Protected Shared Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A GL matrix row: code, account, location, cost centre and table type / id pairs.</summary>
    Protected Shared Sub Matrix(ByVal lCodeID As Long, ByVal lAccountID As Long, ByVal lLocationID As Long, Optional ByVal lCostCentreID As Long = 0,
                                Optional ByVal lType1 As Long = 0, Optional ByVal lID1 As Long = 0, Optional ByVal lType2 As Long = 0, Optional ByVal lID2 As Long = 0)
        ' Optional arguments left out are stored as 0, so a plain row has cost centre 0 and no
        ' table type or id pairs.
        Exec("INSERT INTO GL_Matrix (GL_MatrixCodeID, AccountID, LocationID, CostCentreID, GLMatrixTableTypeID_1, GL_MatrixTableID_1, GLMatrixTableTypeID_2, GL_MatrixTableID_2) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             lCodeID, lAccountID, lLocationID, lCostCentreID, lType1, lID1, lType2, lID2)
    End Sub

    Protected Shared Sub Pref(ByVal sGroup As String, ByVal sName As String, ByVal value As Object)
        ' The value is stored as text through CStr. PrefYes therefore writes "11".
        Exec("INSERT INTO DefaultValue (GroupName, Name, Value) VALUES (@p0, @p1, @p2)", sGroup, sName, CStr(value))
    End Sub

    ''' <summary>Sets a preference to the Yes value.</summary>
    Protected Shared Sub PrefYes(ByVal sGroup As String, ByVal sName As String)
        ' YES is the id of the Yes row in seed.sql, not a Boolean.
        Pref(sGroup, sName, Seed.YES)
    End Sub

    Protected Shared Function Shown() As List(Of String)
        ' Entries read as "Kind Key [detail]", for example "Exclamation TradeDebtorAccount_1".
        ' Tests split on the space to compare keys alone.
        Return gchlHandler.Shown
    End Function

    Protected Shared Function ShownKey(ByVal sKey As String) As Boolean
        ' Substring match, so a key also matches longer entries that contain it.
        Return gchlHandler.Shown.Any(Function(s) s.Contains(sKey))
    End Function

    ''' <summary>Lines as "account/location=amount", sorted, for exact comparison.</summary>
    Protected Shared Function Posted(ByVal lines As IEnumerable(Of cls_FMS_DistributionDetail)) As String
        ' Sorting makes the comparison independent of the order the ledger emits its lines.
        ' Repeated account/location pairs stay as separate entries, for example "1000/7=-3.00
        ' 1000/7=88.00".
        Return String.Join(" ", lines.Select(Function(l) $"{l.GL_AccountID}/{l.GL_LocationID}={l.Amount:0.00}").OrderBy(Function(s) s))
    End Function
End Class

''' <summary>IDs of the rows in seed.sql.</summary>
Public Module Seed
    ''' <summary>
    ''' Each constant must equal the matching row id in seed.sql. Tests pass them where the ledger
    ''' expects matrix code, matrix table, route type or record type ids.
    ''' </summary>
    Public Const YES As Long = 11
    ' GL_MATRIX_NAME
    Public Const SALES_ACC As Long = 101, SALES_ACC_BY_ROUTE_TYPE As Long = 102, SALES_ACC_BY_FREIGHT_TYPE As Long = 103
    Public Const SALES_ACC_FOR_CONSOL_CONS As Long = 104, SALES_LOC As Long = 105, SALES_LOC_DEFAULT As Long = 106
    Public Const TAX As Long = 107, SERVICETAX As Long = 108, TRADE_DEBTORS As Long = 109, TRADE_DEBTORS_BY_CUSTGROUP As Long = 110
    Public Const FOREIGN_CURRENCY_ROUNDING As Long = 111, FOREIGN_TRADE_DEBTOR As Long = 112, FOREIGN_TRADE_CREDITOR As Long = 113
    Public Const FOREIGN_CURRENCY_REALISED_LOSS As Long = 114, WAREHOUSE_LOCATION As Long = 115, STOCK_SALES As Long = 116
    Public Const SALES_PRODUCT_TYPE As Long = 117, CUST_GROUP_SALES As Long = 118, CUST_GROUP_DISCOUNT As Long = 119
    Public Const CASHRECEIPT_WTAX As Long = 120, CASHRECEIPT_ADJUSTMENTS As Long = 121, SALES_DISCOUNT As Long = 122
    Public Const SALES_EC_DISCOUNT As Long = 123, HEAD_OFFICE_COST_CENTRE As Long = 124, DEPOT_COST_CENTRE As Long = 125
    Public Const COGS_SALES_FREIGHT_ACCT As Long = 126, SALES_FREIGHT_PROVISION_ACCT As Long = 127, SALES_COGS As Long = 128
    Public Const SALES_RAW_STOCK As Long = 129, SALES_LABOUR As Long = 130, SALES_LABOUR_VARIANCE As Long = 131
    Public Const TAX_PURCHASE As Long = 132, SERVICETAX_PURCHASE As Long = 133, TRADE_CREDITOR As Long = 134
    Public Const TRADE_CREDITORS_BY_CREDGROUP As Long = 135, DISCOUNT_PURCHASE As Long = 136, CREDPAYMENT_WTAX As Long = 137
    Public Const CREDPAYMENT_ADJUSTMENTS As Long = 138, WARRANTY_CLAIM As Long = 139, SETT_DISCOUNT As Long = 140
    Public Const ASSET_DEPR_DEFAULT As Long = 141, ASSET_DEPR_CATEG As Long = 142, SUSPENSE As Long = 143
    Public Const MANIFEST_INV_COST As Long = 144, MANIFEST_INV_ADMIN_FEE As Long = 145
    ' MATRIX_TABLE
    Public Const T_DEPOT As Long = 201, T_WAREHOUSE As Long = 202, T_PROD_TYPE As Long = 203, T_SALES_ORDER_TYPE As Long = 204
    Public Const T_CUST_GROUP As Long = 205, T_ASSET_CATEG As Long = 206, T_ROUTE_TYPE As Long = 207, T_FREIGHT_TYPE As Long = 208
    Public Const T_CREDITOR_GROUP As Long = 209, T_CURRENCY As Long = 210
    ' ROUTE_TYPE and INVOICE_RECORD_TYPE
    Public Const ROUTE_LOCAL As Long = 301, ROUTE_SHIPPING As Long = 302
    Public Const REC_INVOICE As Long = 311, REC_CREDIT As Long = 312, REC_SERVICE_INVOICE As Long = 314, REC_SERVICE_CREDIT As Long = 315
End Module
