' Stand-in for the maker's messaging library: numbered messages, shown as the host's message
' window would show them, here on standard output.
Namespace TORTERIO.TORTERIOTools

    Public NotInheritable Class TORTERIOMessaging

        Public Enum MsgTypes
            All
            MtWarning
            Errors
        End Enum

        Private Shared ReadOnly pMessages As New List(Of Tuple(Of MsgTypes, String))

        ''' <summary>Keeps a message (with the exception's text); ShowNow shows it at once.</summary>
        Public Shared Sub MessageAdd2(Text As String, Optional Ex As Exception = Nothing, Optional MsgType As MsgTypes = MsgTypes.MtWarning, Optional ShowNow As Boolean = False, Optional Owner As Object = Nothing)
            pMessages.Add(Tuple.Create(MsgType, Text & If(Ex Is Nothing, "", ": " & Ex.Message)))
            If ShowNow Then MessagesShow(pMessages.Count - 1, MsgType)
        End Sub

        ''' <summary>The number of the last message of that type (All: of any type), 0 when there is none.</summary>
        Public Shared Function MessagesLastID(Optional MsgType As MsgTypes = MsgTypes.All) As Long
            For i = pMessages.Count To 1 Step -1
                If MsgType = MsgTypes.All OrElse pMessages(i - 1).Item1 = MsgType Then Return i
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Shows the messages of that type numbered after FromId. There is no message window here,
        ''' so its owner and window options change nothing.
        ''' </summary>
        Public Shared Sub MessagesShow(FromId As Long, Optional MsgType As MsgTypes = MsgTypes.All, Optional Owner As Object = Nothing, Optional Modal As Boolean = False, Optional AutoClose As Boolean = False, Optional TopMost As Boolean = False)
            For i = CInt(FromId) + 1 To pMessages.Count
                If MsgType = MsgTypes.All OrElse pMessages(i - 1).Item1 = MsgType Then
                    Console.Out.WriteLine("[" & pMessages(i - 1).Item1.ToString & "] " & pMessages(i - 1).Item2)
                End If
            Next
        End Sub

    End Class

End Namespace
