Namespace SBSTools
    Public Module to020
        ' Each & of the format is a digit: ("5", "&&") gives "05".
        Public Function StrNumFmt(text As String, format As String) As String
            ' Only pads and never cuts: ("123", "&&") stays "123", and Nothing with "&&&" gives
            ' "000"; other format characters are not counted.
            Return (text & "").PadLeft(format.Count(Function(c) c = "&"c), "0"c)
        End Function

        ' 18: day.month.year and a blank; 7: hours:minutes:seconds.
        Public Function GetDate(kind As Integer, d As Date, sepDate As String, sepTime As String, longYear As Boolean) As String
            Select Case kind
                Case 18
                    ' Without longYear only the last two digits of the year remain, so a year
                    ' ending in 07 gives "07".
                    Return d.Day.ToString("00") & sepDate & d.Month.ToString("00") & sepDate &
                        If(longYear, d.Year.ToString("0000"), (d.Year Mod 100).ToString("00")) & " "
                Case 7
                    Return d.Hour.ToString("00") & sepTime & d.Minute.ToString("00") & sepTime & d.Second.ToString("00")
                Case Else
                    ' Any other kind uses the current culture's default date and time text.
                    Return d.ToString()
            End Select
        End Function

        Public Function StrToBoolean(text As String) As Boolean
            ' Case and surrounding blanks are ignored; Nothing, "", "0" and any word not in the
            ' list give False.
            Return {"1", "-1", "true", "wahr", "j", "ja", "y", "yes", "x"}.Contains(LCase(Trim(text)))
        End Function

        Public Function CsvToList(text As String, separator As String, keepEmpty As Boolean) As Collection
            CsvToList = New Collection
            ' Split on an empty text yields one empty element, so keepEmpty True gives one empty
            ' item and False gives none.
            For Each s In Split(text & "", separator)
                If keepEmpty OrElse s.Trim <> "" Then CsvToList.Add(s.Trim)
            Next
        End Function
    End Module
End Namespace
