Namespace SBSTools
    Public Module to005
        Public Function CheckFile(path As String) As Boolean
            Return File.Exists(path)
        End Function
    End Module

    Public Module to001
        ' Whether the folder exists; creates it when create is True.
        Public Function to001_CheckPath(path As String, create As Boolean) As Boolean
            If path = "" Then Return False
            Try
                If create AndAlso Not Directory.Exists(path) Then Directory.CreateDirectory(path)
            Catch
            End Try
            Return Directory.Exists(path)
        End Function

        ' Appends "." & type (lower case) unless the name ends with it already.
        Public Function to001_GetFileNameExt(file As String, type As String) As String
            Dim ext = "." & LCase(Trim(type))
            If ext = "." OrElse LCase(file).EndsWith(ext) Then Return file
            Return file & ext
        End Function

        ' One line in <temp>/<logName>.log.
        Public Sub MsgLog(text As String, logName As String, type As EventLogEntryType)
            Try
                File.AppendAllText(Path.Combine(Path.GetTempPath(), logName & ".log"),
                    Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & type.ToString & " " & text & Environment.NewLine)
            Catch
            End Try
        End Sub
    End Module
End Namespace
