' Stand-in for the host's DBConnector assembly: the connection, the connector that runs SQL
' against the stand-in PostgreSQL database, and the enums that src reads.
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace DBConnector

    Public Enum TrueFalseErrorType
        True_Field = -1
        [True] = -1
        DatasetEmpty = -1
        False_Field = 0
        [False] = 0
        DatasetNotEmpty = 0
        Neither = -2
        Any_Error = -2
        ErrorOccurred = -2
        ErrorType = -2
    End Enum

    Public Enum YesNoType
        No = 0
        Yes = 1
        ctYes = 1
        NotSet = -1
        Uninitialised = -1
    End Enum

    ''' <summary>What the host hands every loader: where the database is and who reports.</summary>
    Public Class DBConnection
        Public ConnectionString As String
        Public chlHandler As CentralHandlerLibrary.clsCentralHandler

        Public Sub New(ByVal sConnectionString As String, ByVal handler As CentralHandlerLibrary.clsCentralHandler)
            ConnectionString = sConnectionString
            chlHandler = handler
        End Sub
    End Class

    Public Class clsDBConnector
        Private ReadOnly _connection As DBConnection
        Private _lastError As Exception

        Public Sub New(ByVal connection As DBConnection)
            _connection = connection
        End Sub

        ''' <summary>Runs SQL Server flavoured SQL after bridging it, values bound as @p0, ...; Nothing when it fails.</summary>
        Public Function GetDataSet(ByVal sSQL As String, ParamArray values() As Object) As DataSet
            Try
                Dim ds As New DataSet
                ds.Tables.Add(Fetch(_connection, sSQL, values))
                _lastError = Nothing
                Return ds
            Catch ex As Exception
                _lastError = ex
                Return Nothing
            End Try
        End Function

        Public Function DatasetIsEmpty(ByVal ds As DataSet) As TrueFalseErrorType
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return TrueFalseErrorType.Neither
            If ds.Tables(0).Rows.Count = 0 Then Return TrueFalseErrorType.True_Field
            Return TrueFalseErrorType.False_Field
        End Function

        Public Function GetErrorException() As Exception
            Return _lastError
        End Function

        Public Function Str2SQL(ByVal sValue As String) As String
            Return "'" & sValue.Replace("'", "''") & "'"
        End Function

        Public Function Date2SQL(ByVal dteValue As Date) As String
            Return "'" & dteValue.ToString("yyyy-MM-dd") & "'"
        End Function

        ''' <summary>Runs bridged SQL with values bound as @p0, @p1, ...; throws on failure.</summary>
        Friend Shared Function Fetch(ByVal connection As DBConnection, ByVal sSQL As String, ParamArray values() As Object) As DataTable
            Using conn As New NpgsqlConnection(connection.ConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand(Bridge(sSQL), conn)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, values(i))
                    Next
                    Dim table As New DataTable
                    Using reader = cmd.ExecuteReader()
                        table.Load(reader)
                    End Using
                    ' Callers write their results back into the rows, as they can in the host's.
                    For Each column As DataColumn In table.Columns
                        column.ReadOnly = False
                    Next
                    Return table
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Rewrites the SQL Server dialect into PostgreSQL's: [name] to name, isnull( to
        ''' coalesce(, OUTER APPLY (SELECT TOP n ...) AS x to LEFT JOIN LATERAL (SELECT ... LIMIT n)
        ''' AS x ON TRUE, and any other TOP n to LIMIT n at the end of its own SELECT.
        ''' </summary>
        Friend Shared Function Bridge(ByVal sSQL As String) As String
            sSQL = Regex.Replace(sSQL, "\[(\w+)\]", "$1")
            sSQL = Regex.Replace(sSQL, "\bisnull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
            Dim applyMatch = Regex.Match(sSQL, "OUTER\s+APPLY\s*\(", RegexOptions.IgnoreCase)
            While applyMatch.Success
                Dim closeAt = ClosingParen(sSQL, applyMatch.Index + applyMatch.Length - 1)
                Dim aliasMatch = Regex.Match(sSQL.Substring(closeAt + 1), "^\s*(AS\s+)?\w+", RegexOptions.IgnoreCase)
                Dim aliasEnd = closeAt + 1 + aliasMatch.Length
                sSQL = sSQL.Substring(0, applyMatch.Index) & "LEFT JOIN LATERAL " & sSQL.Substring(applyMatch.Index + applyMatch.Length - 1, aliasEnd - applyMatch.Index - applyMatch.Length + 1) & " ON TRUE" & sSQL.Substring(aliasEnd)
                applyMatch = Regex.Match(sSQL, "OUTER\s+APPLY\s*\(", RegexOptions.IgnoreCase)
            End While
            Dim topMatch = Regex.Match(sSQL, "\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            While topMatch.Success
                Dim openAt = sSQL.LastIndexOf("("c, topMatch.Index)
                Dim endAt = If(openAt >= 0 AndAlso ClosingParen(sSQL, openAt) > topMatch.Index, ClosingParen(sSQL, openAt), sSQL.Length)
                sSQL = sSQL.Substring(0, topMatch.Index) & "SELECT " & sSQL.Substring(topMatch.Index + topMatch.Length, endAt - topMatch.Index - topMatch.Length) & " LIMIT " & topMatch.Groups(1).Value & sSQL.Substring(endAt)
                topMatch = Regex.Match(sSQL, "\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            End While
            Return sSQL
        End Function

        Private Shared Function ClosingParen(ByVal sSQL As String, ByVal openAt As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = openAt To sSQL.Length - 1
                If sSQL(i) = "("c Then depth += 1
                If sSQL(i) = ")"c Then depth -= 1
                If depth = 0 Then Return i
            Next
            Return sSQL.Length
        End Function
    End Class

End Namespace
