' Stand-in for the host's CentralHandlerLibrary assembly: the handler that shows errors and
' multilingual messages. It writes one line per report to standard error and keeps what it showed.
' Message texts are not invented: the key and its arguments are the message.
Namespace CentralHandlerLibrary

    Public Class clsCentralHandler
        ''' <summary>Every line shown, oldest first, for the host to read.</summary>
        Public ReadOnly Shown As New List(Of String)

        Public Sub Err_Handler(ByVal sMethod As String, ByVal ex As Exception, ByVal eStyle As MsgBoxStyle)
            Show(eStyle.ToString() & " " & sMethod & ": " & If(ex Is Nothing, "", ex.Message))
        End Sub

        Public Sub MLMsg_Handler(ByVal sKey As String, ByVal eStyle As MsgBoxStyle, ParamArray args() As Object)
            Show(eStyle.ToString() & " " & GetMLMessage(sKey, args))
        End Sub

        Public Sub LogError(ByVal sMethod As String, ByVal sMessage As String)
            Show("Log " & sMethod & ": " & sMessage)
        End Sub

        Public Function GetMLMessage(ByVal sKey As String, ParamArray args() As Object) As String
            Return sKey & If(args.Length = 0, "", " " & String.Join(", ", args))
        End Function

        Private Sub Show(ByVal sLine As String)
            Shown.Add(sLine)
            Console.Error.WriteLine(sLine)
        End Sub
    End Class

End Namespace
