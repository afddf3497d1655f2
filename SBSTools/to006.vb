Namespace SBSTools
    Public Class Vars
        Public FieldName As String
        Public Value As String
    End Class

    ' Named, ordered variables; names compared without regard to case.
    Public Class CollectionVars
        ''' <summary>
        ''' The key under which SysVar adds this collection to GCL_Vars.
        ''' </summary>
        Public name As String
        Public CLVars As New List(Of Vars)

        Public Sub New(Optional aName As String = "")
            name = aName
        End Sub

        Private Function Find(aName As String) As Vars
            ' Takes the first match ignoring case, so Put with "DATE" overwrites an existing
            ' "Date" instead of adding another.
            Return CLVars.Find(Function(v) String.Equals(v.FieldName, aName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Put(value As String, aName As String)
            Dim v = Find(aName)
            If v Is Nothing Then
                CLVars.Add(New Vars With {.FieldName = aName, .Value = value})
            Else
                v.Value = value
            End If
        End Sub

        Public Function GetValue(aName As String) As String
            Dim v = Find(aName)
            Return If(v Is Nothing, "", v.Value & "")
        End Function

        Public Sub Del(aName As String)
            ' An unknown name makes Find return Nothing, and List.Remove(Nothing) just returns
            ' False, so nothing happens.
            CLVars.Remove(Find(aName))
        End Sub

        Public Function Countx() As Integer
            Return CLVars.Count
        End Function
    End Class

    Public Module to006
        ' Replaces the names of all variables by their values, longer names first.
        Public Function ParseVar(text As String, col As Collection) As String
            Dim all As New List(Of Vars)
            For Each c As CollectionVars In col
                all.AddRange(c.CLVars)
            Next
            ' Longest names go first so that a name containing another is replaced whole: with
            ' "Date" and "DateFrom", "DateFrom" is replaced before "Date" could take its first
            ' four letters. Each pass works on the text left by the earlier ones, so a value
            ' holding another name is replaced too.
            For Each v In all.OrderByDescending(Function(x) (x.FieldName & "").Length)
                If text = "" Then Exit For
                If v.FieldName <> "" Then text = Replace(text, v.FieldName, v.Value & "", 1, -1, CompareMethod.Text)
            Next
            Return text & ""
        End Function
    End Module
End Namespace
