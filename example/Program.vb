Imports Npgsql
Imports SBSTools
Imports SBSTools.SysVar
Imports ks800_Print

''' <summary>
''' The host's part: opens the database, sets the globals, shows a grid of the configured list and
''' prints the selected rows (or all of them) through PrintService.
''' Start: ks800PrintExample.exe [PRINTNAME], default ORDERS.
''' </summary>
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim printName As String = If(args.Length > 0, args(0), "ORDERS")

        DBCon = New NpgsqlConnection(If(Environment.GetEnvironmentVariable("KS800_DB"),
                                        "Host=localhost;Database=ks800;Username=ks800;Password=ks800"))
        DBCon.Open()
        G_User.UserId = If(Environment.GetEnvironmentVariable("KS800_USER"), "demo")
        Gs_REPORTPATH = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "reports") & Path.DirectorySeparatorChar
        Gs_REPORTDATAPATH = Path.Combine(Path.GetTempPath(), "ks800data") & Path.DirectorySeparatorChar

        Dim frm As New Form With {.Text = "ks800 Print - " & printName, .IsMdiContainer = True, .Width = 1000, .Height = 750}
        Dim grid As New DataGridView With {.Dock = DockStyle.Top, .Height = 200, .ReadOnly = True,
            .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Dim btn As New Button With {.Text = "Drucken", .Dock = DockStyle.Top}
        Dim pnl As New Panel With {.Dock = DockStyle.Bottom, .Height = 450}
        frm.Controls.AddRange(New Control() {pnl, btn, grid})

        Dim ps As New PrintService With {.GCLVars = GCL_Vars, .ParentFrm = frm, .FParent = pnl}
        ps.ReadConfig(printName)
        ' Used when the configuration exports (EXPORTPATH with PREVIEW 0).
        ps.ExportFile = printName & ".pdf"

        Dim ds As DataSet = ks000.GetDataSql("LIST", ps.claPrintMenue.prtSqlList, Nothing, Nothing, "", Nothing)
        If ds IsNot Nothing Then grid.DataSource = ds.Tables("LIST")

        AddHandler btn.Click, Sub() ps.PrintTable("", Nothing, grid)
        Application.Run(frm)
        ps.dispose()
        DBCon.Close()
    End Sub

End Module
