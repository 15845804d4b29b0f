' The maker's tool library TORTERIO.TORTERIOTools, as far as this plug-in calls it.
Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' The message log: each message is kept in Messages, where a caller can read it, and written to
    ''' the trace listeners.
    ''' </summary>
    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            Log
            AllGlobalErrMsg
        End Enum

        Public Shared ReadOnly Messages As New List(Of String)

        Public Shared Sub MessageAdd(ByVal MsgText As String, ByVal MsgSource As String, ByVal MsgException As Exception, _
                ByVal MsgType As MsgTypes, ByVal WithStackTrace As Boolean, ByVal AddInfo As Object)
            Dim Msg As String = MsgType.ToString & ": " & MsgText & " [" & MsgSource & "]"
            If MsgException IsNot Nothing Then
                Msg &= " " & MsgException.GetType.Name & ": " & MsgException.Message
                If WithStackTrace Then Msg &= vbCrLf & MsgException.StackTrace
            End If
            If AddInfo IsNot Nothing Then Msg &= " (" & AddInfo.ToString & ")"
            Messages.Add(Msg)
            Trace.WriteLine(Msg)
        End Sub
    End Class

    Public Class TORTERIOString
        ''' <summary>
        ''' The part Index of Text split at Separator, which may be several characters long: 0 is the
        ''' first part, 1 the second, -1 the last. A part that isn't there gives "".
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim ret As String = ""
            If Text IsNot Nothing Then
                Dim Parts() As String = Split(Text, Separator)
                If Index < 0 Then Index += Parts.Length
                If Index >= 0 AndAlso Index < Parts.Length Then ret = Parts(Index)
            End If
            Return ret
        End Function
    End Class

End Namespace
