' Stand-in for CrystalDecisions.Shared (Crystal Reports): connection and log-on info and the enums PrintService uses.
Namespace CrystalDecisions.Shared

    Public Enum ConnectionInfoType
        CRQE = 5
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation = 0
        Portrait = 1
        Landscape = 2
    End Enum

    ''' <summary>
    ''' Only PDF export is defined in this stub, while the Crystal Reports enum lists many more
    ''' formats.
    ''' </summary>
    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

    ''' <summary>
    ''' Only NoFormat is defined in this stub; the Crystal Reports enum also has a flag for each
    ''' export format, such as PDF and Excel.
    ''' </summary>
    <Flags> Public Enum ViewerExportFormats
        NoFormat = 0
    End Enum

    Public Enum ReportObjectKind
        FieldObject = 1
        TextObject = 2
        PictureObject = 6
        SubreportObject = 8
    End Enum

    Public Class NameValuePair
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
        Friend Sub New(n As String, v As Object)
            Name = n : Value = v
        End Sub
    End Class

    Public Class NameValuePairs
        Friend D As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Nothing for a name that is not set.
        Public Function LookupNameValuePair(name As String) As NameValuePair
            Return If(D.ContainsKey(name), New NameValuePair(name, D(name)), Nothing)
        End Function
    End Class

    Public Class ConnectionAttributes
        Public ReadOnly Property Collection As New NameValuePairs
    End Class

    Public Class ConnectionInfo
        Public Property AllowCustomConnection As Boolean
        Public Property IntegratedSecurity As Boolean
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property Type As ConnectionInfoType
        Public ReadOnly Property Attributes As New ConnectionAttributes

        Friend Function Copy() As ConnectionInfo
            Dim c = CType(MemberwiseClone(), ConnectionInfo)
            c._Attributes = New ConnectionAttributes
            For Each p In _Attributes.Collection.D : c._Attributes.Collection.D(p.Key) = p.Value : Next
            Return c
        End Function
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo

        ' A copy with its own ConnectionInfo.
        Public Function Clone() As TableLogOnInfo
            Return New TableLogOnInfo With {.ConnectionInfo = ConnectionInfo.Copy()}
        End Function
    End Class

End Namespace
