Imports SBSTools

' Messages from the S998 texts (type MSG), in the global namespace.
Public Module to001_Msg
    ''' <summary>
    ''' The order serves as an index into the icon and log-type arrays in Msg, so it must stay Info,
    ''' Warning, Error, Question.
    ''' </summary>
    Public Enum MsgType
        Info
        Warning
        [Error]
        Question
    End Enum

    ' p5, p6, p9, p10 are accepted and not used.
    Public Function Msg(type As MsgType, form As Object, msgNo As String, title As String, p5 As Object, p6 As Object,
                        buttons As MessageBoxButtons, defaultButton As MessageBoxDefaultButton, p9 As Object, p10 As Object) As DialogResult
        ' Looks up S998 type MSG in Gs_LANG, falling back to msgNo, then replaces every variable
        ' name from GCL_Vars by its value.
        Dim text = ParseVar(ks001.GetText(Gs_LANG, "MSG", msgNo, Nothing, Nothing, ""), GCL_Vars)
        Dim icon = {MessageBoxIcon.Information, MessageBoxIcon.Warning, MessageBoxIcon.Error, MessageBoxIcon.Question}(type)
        ' Question is logged as Information; a value outside 0 to 3 throws
        ' IndexOutOfRangeException.
        Dim logType = {EventLogEntryType.Information, EventLogEntryType.Warning, EventLogEntryType.Error, EventLogEntryType.Information}(type)
        MsgLog(msgNo & " " & title & ": " & text, "Msg", logType)
        If Not [Enum].IsDefined(GetType(MessageBoxButtons), buttons) Then buttons = MessageBoxButtons.OK
        Return MessageBox.Show(TryCast(form, IWin32Window), text, title, buttons, icon, defaultButton)
    End Function
End Module

Namespace DGFrm
    Public Class DGForm
        Inherits Form
    End Class
End Namespace
