' Stand-in for the host's ManageParameters assembly: parameter groups read from the Param table
' (ID, Param = the group, Code, Description, NumField1..5, FlagField1..2, Active).
Imports DBConnector

Namespace ManageParameters

    Public Enum SearchParam_Types
        g_ePARAM_CODE = 0
        ID = 1
        Code = 2
        IsNUM = 3
        IsCHAR = 4
        Manual = 5
        NumField1 = 6
    End Enum

    Public Enum SearchParam_SortByTypes
        g_eSORT_DEFAULT
        ID
        Code
        SortByCode
        Name
        Description
    End Enum

    Public Enum ReturnTypes
        ID
        CODE
        Code_Name
        Desc_Name
        DESCRIPTION_1
        [String]
        StringType
        [Integer]
        NumericType
    End Enum

    Public Class cls_Param
        Public ID As Long
        Public Description As String = ""
        Public NumField1 As Decimal
        Public NumField2 As Decimal
        Public NumField3 As Decimal
        Public NumField4 As Decimal
        Public NumField5 As Decimal
        Public FlagField2 As Integer
    End Class

    Public Class clsManageParameters
        Private ReadOnly _connector As clsDBConnector
        Private ReadOnly _connection As DBConnection

        Public Sub New(ByVal connection As DBConnection, ByVal connector As clsDBConnector)
            _connection = connection
            _connector = connector
        End Sub

        ''' <summary>The group's rows; sFilter is a WHERE fragment written by the caller.</summary>
        Public Function GetParamDataset(ByVal sParam As String, ByVal bActiveOnly As Boolean, ByVal bSorted As Boolean, Optional ByVal sFilter As String = "") As DataSet
            Dim sSQL = "SELECT * FROM Param WHERE Param = @p0"
            If bActiveOnly Then sSQL &= " AND Active = 1"
            If sFilter <> "" Then sSQL &= " AND (" & sFilter & ")"
            Return _connector.GetDataSet(sSQL & " ORDER BY ID", sParam)
        End Function

        Public Function GetParamClass(ByVal sParam As String, ByVal lID As Long) As cls_Param
            Return FirstParam(_connection, "SELECT * FROM Param WHERE Param = @p0 AND ID = @p1", sParam, lID)
        End Function

        Public Function GetParamClass_Code(ByVal sParam As String, ByVal sCode As String) As cls_Param
            Return FirstParam(_connection, "SELECT * FROM Param WHERE Param = @p0 AND Code = @p1", sParam, sCode)
        End Function

        ''' <summary>
        ''' Finds a row of the group: the codes search the Code column, IsCHAR the Description,
        ''' NumField1 that field, and ID, IsNUM and Code (whose callers pass ids) the ID. A search
        ''' by ID returns the column the sort type names (Code, Description or ID); any other
        ''' search returns the ID, "0" when nothing is found.
        ''' </summary>
        Public Function GetParamID(ByVal sParam As String, ByVal eSearch As SearchParam_Types, ByVal value As Object, ByVal eSort As SearchParam_SortByTypes) As String
            Dim sColumn As String = "ID"
            Select Case eSearch
                Case SearchParam_Types.g_ePARAM_CODE, SearchParam_Types.Manual
                    sColumn = "Code"
                Case SearchParam_Types.IsCHAR
                    sColumn = "Description"
                Case SearchParam_Types.NumField1
                    sColumn = "NumField1"
            End Select
            Dim sql = "SELECT * FROM Param WHERE Param = @p0 AND " & sColumn & "::text = @p1 ORDER BY ID"
            Dim table = clsDBConnector.Fetch(_connection, sql, sParam, CStr(value))
            If table.Rows.Count = 0 Then Return If(sColumn = "ID", "", "0")
            If sColumn = "ID" Then
                Select Case eSort
                    Case SearchParam_SortByTypes.Code, SearchParam_SortByTypes.SortByCode
                        Return table.Rows(0).Item("Code").ToString
                    Case SearchParam_SortByTypes.Name, SearchParam_SortByTypes.Description
                        Return table.Rows(0).Item("Description").ToString
                End Select
            End If
            Return table.Rows(0).Item("ID").ToString
        End Function

        Friend Shared Function FirstParam(ByVal connection As DBConnection, ByVal sSQL As String, ParamArray values() As Object) As cls_Param
            Return DBStructure.Loader.First(Of cls_Param)(connection, sSQL, values)
        End Function
    End Class

End Namespace
