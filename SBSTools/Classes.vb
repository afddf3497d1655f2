Namespace SBSTools
    Public Class CLA_User
        Public UserId As String = ""
    End Class

    Public Class CLA_Comp
        Public Name1 As String = ""
        Public Mail As String = ""
        Public Web As String = ""
    End Class

    ''' <summary>
    ''' Print configuration; the host runs prtSqlList through GetDataSql and shows the result as the
    ''' grid it prints from.
    ''' </summary>
    Public Class CLA_PrintMenue
        Public prtSqlList As String = ""
        Public prtSqlListField As String = ""
        Public ConfigParam As String = ""
        Public ConfigMasks As String = ""
        Public ConfigParamSel As String = ""
        Public ConfigMasksSel As String = ""
        Public ExportPath As String = ""
        Public ExportFile As String = ""
        Public ExportTyp As String = ""
        Public ShowSortSelection As Boolean
        ''' <summary>
        ''' This is a VB Collection, so indexes start at 1 and an item added with a key can be
        ''' fetched by that key.
        ''' </summary>
        Public prtcl_Sort As New Collection
    End Class

    ''' <summary>
    ''' The initial values are the defaults that P030Get keeps for a missing row or a NULL column;
    ''' the Show flags are not read there and stay True.
    ''' </summary>
    Public Class CLA_PrinterSettings
        Public PrinterName As String = ""
        Public Orientation As String = ""
        Public Copies As Integer = 1
        Public PageVon As Integer = 1
        Public PageBis As Integer = 9999
        Public Preview As Boolean = True
        Public Zoom As Integer = 100
        Public ShowExportButton As Boolean = True
        Public ShowCloseButton As Boolean = True
        Public ShowGotoPageButton As Boolean = True
        Public ShowGroupTreeButton As Boolean = True
        Public ShowPageNavigateButtons As Boolean = True
        Public ShowZoomButton As Boolean = True
        Public ShowPrintButton As Boolean = True
        Public ShowRefreshButton As Boolean = True
        Public ShowTextSearchButton As Boolean = True
    End Class
End Namespace
