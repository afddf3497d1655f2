' Stand-in for CrystalDecisions.Windows.Forms (Crystal Reports viewer): shows the text rendering of its ReportSource.
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.Windows.Forms

    Public Enum ToolPanelViewType
        None = 0
    End Enum

    Public Class CrystalReportViewer
        Inherits Control
        Private ReadOnly Box As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both}
        Public Property ReportSource As Object
        ''' <summary>
        ''' In this stub these switches only store their value, since it has no toolbar; in the
        ''' Crystal Reports viewer they show or hide the matching toolbar buttons.
        ''' </summary>
        Public Property ShowExportButton As Boolean = True
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowGotoPageButton As Boolean = True
        Public Property ShowGroupTreeButton As Boolean = True
        Public Property ShowPageNavigateButtons As Boolean = True
        Public Property ShowZoomButton As Boolean = True
        Public Property ShowPrintButton As Boolean = True
        Public Property ShowRefreshButton As Boolean = True
        Public Property ShowTextSearchButton As Boolean = True
        Public Property AllowedExportFormats As ViewerExportFormats
        Public Property ShowLogo As Boolean = True
        Public Property ToolPanelView As ToolPanelViewType

        Public Sub New()
            Controls.Add(Box)
        End Sub

        ' The text rendering has no zoom.
        Public Sub Zoom(zoomLevel As Integer)
        End Sub

        ' Shows the rendering of a ReportDocument source.
        Public Sub ShowFirstPage()
            Dim d = TryCast(ReportSource, CrystalDecisions.CrystalReports.Engine.ReportDocument)
            Box.Text = If(d Is Nothing, "", d.Render())
        End Sub

        Public Sub CloseView(reportDocument As Object)
            Box.Text = ""
            ReportSource = Nothing
        End Sub
    End Class

End Namespace
