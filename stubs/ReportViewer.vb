' Stand-in for Microsoft.Reporting.WinForms (ReportViewer for .rdl files): shows the report file's text; PrintDialog spools it.

Namespace Microsoft.Reporting.WinForms

    Public Class LocalReport
        Private ReadOnly Owner As ReportViewer
        Private P As String = ""
        Friend Sub New(owner As ReportViewer)
            Me.Owner = owner
        End Sub
        ' Setting it shows the file's text in the viewer; a missing file throws.
        Public Property ReportPath As String
            Get
                Return P
            End Get
            Set(v As String)
                Owner.Box.Text = File.ReadAllText(v) : P = v
            End Set
        End Property
    End Class

    Public Class ReportViewer
        Inherits Control
        Friend ReadOnly Box As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both}
        Public ReadOnly Property LocalReport As LocalReport
        Public Property ShowBackButton As Boolean = True
        Public Property ShowExportButton As Boolean = True
        Public Property ShowDocumentMapButton As Boolean = True
        Public Property ShowPrintButton As Boolean = True
        Public Property ShowProgress As Boolean = True
        Public Property ShowToolBar As Boolean = True
        Public Property ShowZoomControl As Boolean = True
        Public Property ShowPageNavigationControls As Boolean = True

        Public Sub New()
            LocalReport = New LocalReport(Me)
            Controls.Add(Box)
        End Sub

        ' Spools the report file's text to printer Default.
        Public Sub PrintDialog()
            Spool.Add("Default", "PRINTER Default REPORT " & LocalReport.ReportPath, File.ReadAllText(LocalReport.ReportPath))
        End Sub
    End Class

End Namespace
