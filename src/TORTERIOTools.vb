Namespace TORTERIOTools

    ''' <summary>
    ''' Reports messages: each one goes to the trace with its source, a dialog message also to a
    ''' message box.
    ''' </summary>
    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            Silent
            Dialog
        End Enum

        Public Shared Sub MessageAdd(ByVal Message As String, ByVal Source As String, Optional ByVal ex As Exception = Nothing, _
                                     Optional ByVal MsgType As MsgTypes = MsgTypes.Silent, Optional ByVal IsWarning As Boolean = False)
            Dim Text As String = Message
            If Not ex Is Nothing Then Text &= vbCrLf & ex.Message
            If IsWarning Then
                Trace.TraceWarning(Source & ": " & Text)
            Else
                Trace.TraceError(Source & ": " & Text)
            End If
            If MsgType = MsgTypes.Dialog Then
                MessageBox.Show(Text, Source, MessageBoxButtons.OK, If(IsWarning, MessageBoxIcon.Warning, MessageBoxIcon.Error))
            End If
        End Sub

    End Class

    Public Class TORTERIOString

        ''' <summary>
        ''' The part of Text at Index when split at Separator (0 = the first, -1 = the last); ""
        ''' where there is no such part.
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Dim Parts As String() = Split(Text, Separator)
            If Index < 0 Then Index += Parts.Length
            If Index < 0 OrElse Index >= Parts.Length Then Return ""
            Return Parts(Index)
        End Function

    End Class

End Namespace
