Imports CrystalDecisions.CrystalReports.Engine
Imports SBSTools
Imports SBSTools.SysVar
Imports ks800_Print

Public Class PrintServiceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Start resets the tester's rows, folders and
    ''' dialog closer before every test, and Dispose runs Finish after it.
    ''' </summary>
    Public Sub New()
        Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Finish()
    End Sub

    <Fact>
    Public Sub ReadConfig_ReadsTheGroupsConfigurationAndGlobalsWin()
        ' The subreport entries are listed B before A and keep that order in Clv_SubReports, and
        ' the two SORT entries land in prtcl_Sort at indexes 1 and 2.
        Config("RC", "<REPORT>R.rpt</REPORT><TABLE>T_ORD</TABLE><SQLDATA>t_ord</SQLDATA><PREVIEW>1</PREVIEW><MENUPERMANENT>1</MENUPERMANENT>" &
               "<SORT><S>nr</S><S>name</S></SORT><FOODLINE><FOMID>mid</FOMID></FOODLINE><SUBREPORT>" &
               "<REPORT><NAME>B</NAME><SQLDATA>qb</SQLDATA></REPORT><REPORT><NAME>A</NAME><SQLDATA>qa</SQLDATA></REPORT></SUBREPORT>")
        ' Put takes the value first and the name second; a $Preview of 0 outweighs the
        ' configuration's PREVIEW of 1, so bPreview comes out False.
        GCLV.Put("0", "$Preview")
        GCLV.Put(Root, "$ExportPath")
        Dim ps = Service("rc", New Panel)
        Dim menue As CLA_PrintMenue = ps.claPrintMenue
        Assert.Equal({"R.rpt", "t_ord", "T_ORD", Root}, {ps.prtReport, ps.prtSql, menue.ConfigParam, menue.ExportPath})
        Assert.True(ps.bPrintMenuPermanent)
        Assert.False(ps.bPreview)
        Assert.Equal({"nr", "name"}, {CStr(menue.prtcl_Sort(1)), CStr(menue.prtcl_Sort(2))})
        Assert.Equal({"B", "qb", "A", "qa"}, {ps.Clv_SubReports.CLVars(0).FieldName, ps.Clv_SubReports.CLVars(0).Value,
                                              ps.Clv_SubReports.CLVars(1).FieldName, ps.Clv_SubReports.CLVars(1).Value})
        ' With no FURIGHT in the FOODLINE, $FURIGHT takes cPelnefenComp and $FULEFT the report
        ' file name; in the P2 test a FURIGHT of Firma replaces it.
        Assert.Equal({"mid", "R.rpt", cPelnefenComp, Now.ToString("yyMM"), Now.ToString("MMdd")},
                     {"$FOMID", "$FULEFT", "$FURIGHT", "$NOWYYMM", "$NOWMMDD"}.Select(Function(n) GCLV_Print.GetValue(n)))
        Assert.StartsWith(Now.ToString("dd.MM.yyyy "), GCLV_Print.GetValue("$TIMESTAMP"))
        ' dispose empties $Preview, so a service read afterwards falls back to the configuration's
        ' PREVIEW of 1.
        ps.dispose()
        Assert.Equal("", GCLV.GetValue("$Preview"))
        Assert.True(Service("RC", New Panel).bPreview)
    End Sub

    <Fact>
    Public Sub ReadConfig_FailsWithoutConfigurationAndStopsAtNonNumericDirectPrint()
        ' ReadConfig answers False when the group has no configuration of that name.
        Assert.False(New PrintService With {.GCLVars = GCL_Vars}.ReadConfig("NOSUCH"))
        Config("BAD", "<DIRECTPRINT>ja</DIRECTPRINT><PREVIEW>0</PREVIEW>")
        ' DIRECTPRINT ja is not numeric, so reading stops there: the PREVIEW of 0 behind it never
        ' applies, bPreview keeps True and PrinterSettings stays Nothing.
        Dim ps = Service("BAD", New Panel)
        Assert.True(ps.bPreview)
        Assert.Null(ps.PrinterSettings)
    End Sub

    <Fact>
    Public Sub PrintTable_DataTable_PreviewShowsTranslatedTextsVariablesAndRows()
        ' TstTitle is translated through S998 into Testtitel $FOMID, and the variable then becomes
        ' m@x; the formula shows $FULEFT as the report file name and $FURIGHT as the configured
        ' Firma.
        Report("P2.rpt", Sec(Txt("T", "TstTitle"), "<Formula name=""F"">$FULEFT/$FURIGHT</Formula>"))
        Config("P2", "<REPORT>P2.rpt</REPORT><FOODLINE><FOMID>m@x</FOMID><FURIGHT>Firma</FURIGHT></FOODLINE>")
        Dim pnl As New Panel
        Dim t = Table({1, "Alpha"}, {2, "Beta"})
        ' The table is taken out of its DataSet before printing; this run leaves P2.xsd in the
        ' report data folder.
        t.DataSet.Tables.Remove(t)
        Dim ps = Service("P2", pnl)
        ps.PrinterSettings = Nothing
        ps.PrintTable("", t)
        Dim s = Shown(pnl)
        Assert.Contains("Testtitel m@x", s)
        Assert.Contains("P2.rpt/Firma", s)
        ' The rendered text lists the column names and then each row, with values joined by a bar.
        Assert.Contains("nr | name", s)
        Assert.Contains("2 | Beta", s)
        Assert.True(File.Exists(Gs_REPORTDATAPATH & "P2.xsd"))
    End Sub

    <Fact>
    Public Sub PrintTable_NoTable_RunsTheJobThenTheConfiguredViewWithParam5()
        Report("P3.rpt", Sec(Txt("T", "Liste")))
        ' The SQLJOB runs before the data is read, so names become Job1 to Job3; Param5 then
        ' restricts the SQLDATA rows, and nr >= 2 keeps rows 2 and 3 and drops Job1.
        Config("P3", "<REPORT>P3.rpt</REPORT><TABLE>T_ORD</TABLE><SQLJOB>UPDATE t_ord SET name = 'Job' || nr</SQLJOB><SQLDATA>t_ord</SQLDATA>")
        Dim pnl As New Panel
        Dim ps = Service("P3", pnl)
        ps.Param5 = "nr >= 2"
        ps.PrintTable("")
        Dim s = Shown(pnl)
        Assert.Contains("2 | Job2", s)
        Assert.Contains("3 | Job3", s)
        Assert.DoesNotContain("Job1", s)
    End Sub

    <Fact>
    Public Sub PrintTable_NoRowsOrFailingSql_SetsPrintErrorAndPrintsNothing()
        Report("P3.rpt", Sec(Txt("T", "Liste")))
        Config("P3", "<REPORT>P3.rpt</REPORT><TABLE>T_ORD</TABLE><SQLDATA>t_ord</SQLDATA>")
        Config("ERR", "<REPORT>P3.rpt</REPORT><TABLE>T_ORD</TABLE><SQLDATA>SELECT nosuch FROM t_ord</SQLDATA>")
        Dim pnl As New Panel
        Dim ps = Service("P3", pnl)
        ' No row has nr above 100, so the empty result yields one dialog and bPrintError instead
        ' of a report.
        ps.Param5 = "nr > 100"
        Assert.Single(Dialogs(Sub() ps.PrintTable("")))
        Assert.True(ps.bPrintError)
        ' Selecting a missing column fails in SQL; MSG0042 carries the database error and the
        ' failing statement, and neither run adds a viewer to the panel.
        ps = Service("ERR", pnl)
        Assert.Single(Dialogs(Sub() ps.PrintTable("")))
        Assert.True(ps.bPrintError)
        Assert.Matches("^MSG0042 .*nosuch[\s\S]*SELECT nosuch FROM t_ord", LastMsg())
        Assert.Empty(pnl.Controls)
    End Sub

    <Fact>
    Public Sub PrintTable_Grid_FillsTheUsersWorkTableAndPrintsIt()
        ' The work table is emptied and given one row of another user, which the tester's print
        ' must leave alone.
        ks000.CreateTableTmp("PRT_T_ORD", False)
        Exec("DELETE FROM PRT_T_ORD")
        Exec("INSERT INTO PRT_T_ORD (PRT_T_ORD_User, PRT_T_ORD_ID) VALUES ('other', 7)")
        Report("P4.rpt", Sec(Txt("T", "Auswahl")))
        ' SQLLISTFIELD takes the grid columns nr and name plus the literal FIX; SQLDATA reads the
        ' work table through _TMPTABLE, which stands for PRT_T_ORD here.
        Config("P4", "<REPORT>P4.rpt</REPORT><TABLE>T_ORD</TABLE><SQLLISTFIELD>nr;name;FIX</SQLLISTFIELD><SQLDATA>SELECT _TMPTABLE_ID AS id, " &
               "_TMPTABLE_Text2 AS name FROM _TMPTABLE WHERE _TMPTABLE_User = 'tester' ORDER BY 1</SQLDATA>")
        Dim grid As New DataGridView With {.AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        grid.Columns.Add("nr", "nr")
        grid.Columns.Add("name", "name")
        grid.Rows.Add(1, "Alpha")
        grid.Rows.Add(2, "Beta")
        grid.Rows.Add(3, "Gamma")
        ' Only rows 0 and 2 are selected, so just Alpha and Gamma reach the work table.
        grid.Rows(0).Selected = True
        grid.Rows(2).Selected = True
        Dim pnl As New Panel
        Dim ps = Service("P4", pnl)
        ps.PrintTable("", Nothing, grid)
        Assert.Contains("3 | Gamma", Shown(pnl))
        Dim sql = "SELECT string_agg(concat_ws(' ', prt_t_ord_id, prt_t_ord_num1, prt_t_ord_text2, prt_t_ord_text3), ',' ORDER BY prt_t_ord_id) " &
                  "FROM prt_t_ord WHERE prt_t_ord_user = "
        ' The tester's rows get IDs 1 and 3, with nr in Num1, name in Text2 and FIX in Text3,
        ' while the other user's row 7 stays.
        Assert.Equal("1 1 Alpha FIX,3 3 Gamma FIX", Query(sql & "'tester'").Rows(0)(0))
        Assert.Equal("7", Query(sql & "'other'").Rows(0)(0))
        ' With bPrintasSelected and no grid the run still prints, and the tester's rows carry IDs
        ' 1 and 2 afterwards.
        ps.bPrintasSelected = True
        ps.PrintTable("")
        Assert.Contains("Auswahl", Shown(pnl))
        Assert.Equal("1,2", Query("SELECT string_agg(prt_t_ord_id::text, ',' ORDER BY 1) FROM prt_t_ord WHERE prt_t_ord_user = 'tester'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PrintTable_DirectOutput_ExportsOrSpoolsWithThePrinterSettings()
        Report("P5.rpt", Sec(Txt("T", "Direkt")))
        Dim target = Folder("export")
        ' The export path is given without a trailing separator, yet the file lands at target plus
        ' Liste.pdf, named from $ExportFile and $ExportTyp.
        Config("P5", "<REPORT>P5.rpt</REPORT><PREVIEW>0</PREVIEW><EXPORTPATH>" & target.TrimEnd(Path.DirectorySeparatorChar) & "</EXPORTPATH>")
        GCLV.Put("Liste", "$ExportFile")
        GCLV.Put("PDF", "$ExportTyp")
        Dim ps = Service("P5", New Panel)
        ps.PrintTable("", Table({1, "Alpha"}))
        ps.dispose()
        Assert.Contains("1 | Alpha", File.ReadAllText(target & "Liste.pdf"))

        ' The P030 row binds printer settings to this user, host, application and configuration;
        ' the spool line shows its printer, 2 copies, pages 1 to 3 and landscape.
        Exec("INSERT INTO P030 VALUES ('tester', @p0, 'DG1K800', 'P5S', 'TestPrn', 'LANDSCAPE', 2, 1, 3, true, 100)", G_HostName)
        ' Clearing the spool first makes the read see only this run's output.
        File.Delete(Spool("TestPrn"))
        Config("P5S", "<REPORT>P5.rpt</REPORT><PREVIEW>0</PREVIEW>")
        Service("P5S", New Panel).PrintTable("", Table({2, "Beta"}))
        Dim s = File.ReadAllText(Spool("TestPrn"))
        Assert.Contains("PRINTER TestPrn COPIES 2 PAGES 1-3 ORIENTATION Landscape", s)
        Assert.Contains("2 | Beta", s)
    End Sub

    <Fact>
    Public Sub PrintTable_Subreports_ByPositionOrForXmlReportsByName()
        ' Both report files hold Head.rpt before Pos_xml.rpt, while the configuration lists POS
        ' before HEAD.
        Dim subs = "<Subreport name=""Head.rpt"">" & Sec(Txt("H", "Kopf")) & "</Subreport><Subreport name=""Pos_xml.rpt"">" & Sec(Txt("P", "Pos")) & "</Subreport>"
        Report("P6.rpt", Sec(subs))
        Report("P6_xml.rpt", Sec(subs))
        Dim entries = "<SUBREPORT><REPORT><NAME>POS</NAME><SQLDATA>SELECT 'p1' AS pos</SQLDATA></REPORT>" &
                      "<REPORT><NAME>HEAD</NAME><SQLDATA>SELECT 'h1' AS head</SQLDATA></REPORT></SUBREPORT>"
        Config("P6", "<REPORT>P6.rpt</REPORT>" & entries)
        Config("P6X", "<REPORT>P6_xml.rpt</REPORT>" & entries)
        Dim pnl As New Panel
        Service("P6", pnl).PrintTable("", Table({1, "Alpha"}))
        ' P6.rpt pairs entries with subreports by position, so the POS data p1 lands in Head.rpt.
        Assert.Matches("--- Head.rpt[\s\S]*p1[\s\S]*--- Pos_xml.rpt[\s\S]*h1", Shown(pnl))
        pnl = New Panel
        Dim t = Table({1, "Alpha"})
        t.DataSet.Tables.Remove(t)
        ' P6_xml.rpt pairs them by name instead, so h1 goes to Head.rpt, and the printed rows are
        ' written to P6_xml.xml.
        Service("P6X", pnl).PrintTable("", t)
        Assert.Matches("--- Head.rpt[\s\S]*h1[\s\S]*--- Pos_xml.rpt[\s\S]*p1", Shown(pnl))
        Assert.Contains("Alpha", File.ReadAllText(Gs_REPORTDATAPATH & "P6_xml.xml"))
    End Sub

    <Fact>
    Public Sub PrintTable_PermanentMenu_OpensThePreviewInAnMdiChild()
        Report("P7.rpt", Sec(Txt("T", "Dauer")))
        Config("P7", "<REPORT>P7.rpt</REPORT><MENUPERMANENT>1</MENUPERMANENT>")
        Using frm As New Form With {.IsMdiContainer = True}
            Dim pnl As New Panel
            Dim ps = Service("P7", pnl)
            ' With MENUPERMANENT and an MDI parent, the preview opens as a DGForm child instead of
            ' on the panel.
            ps.ParentFrm = frm
            ps.PrintTable("", Table({1, "Alpha"}))
            Assert.Contains("Dauer", Shown(Assert.IsType(Of DGFrm.DGForm)(Assert.Single(frm.MdiChildren))))
            Assert.Empty(pnl.Controls)
            ' A second print adds a second child rather than reusing the first, whose viewer still
            ' holds the one-row document.
            ps.PrintTable("", Table({2, "Beta"}))
            Dim first As CrystalDecisions.Windows.Forms.CrystalReportViewer = frm.MdiChildren(0).Controls(0)
            Assert.Equal(2, frm.MdiChildren.Length)
            Assert.Single(CType(first.ReportSource, ReportDocument).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub PrintTable_Rdl_ShowsTheFileInTheReportViewerOrSpoolsIt()
        File.WriteAllText(Gs_REPORTPATH & "P8.rdl", "<Report>rdl body</Report>")
        Config("P8", "<REPORT>P8.rdl</REPORT>")
        Config("P8D", "<REPORT>P8.rdl</REPORT><PREVIEW>0</PREVIEW>")
        Dim pnl As New Panel
        Dim ps = Service("P8", pnl)
        ps.PrinterSettings = Nothing
        ps.PrintTable("", Table({1, "Alpha"}))
        ps.PrintTable("")
        Assert.IsType(Of Microsoft.Reporting.WinForms.ReportViewer)(pnl.Controls(0))
        Assert.Contains("rdl body", Shown(pnl))
        ' With PREVIEW 0 and no P030 printer row, the RDL goes to the Default spool.
        File.Delete(Spool("Default"))
        Service("P8D", New Panel).PrintTable("", Table({1, "Alpha"}))
        Assert.Contains("rdl body", File.ReadAllText(Spool("Default")))
        File.Delete(Gs_REPORTPATH & "P8.rdl")
        pnl = New Panel
        ' Once the RDL file is gone, printing shows one dialog and places nothing on the panel.
        Assert.Single(Dialogs(Sub() Service("P8", pnl).PrintTable("", Table({1, "Alpha"}))))
        Assert.Empty(pnl.Controls)
    End Sub

    <Fact>
    Public Sub PrintTable_ReportFile_CustomerPathFirstAndMissingFileShowsMSG0038()
        ' The customer folder is searched first: Kunde shows while both files exist, Standard once
        ' the customer copy is removed.
        Gs_REPORTPATHCUST = Folder("cust")
        Report("PC.rpt", Sec(Txt("T", "Standard")))
        Report("PC.rpt", Sec(Txt("T", "Kunde")), Gs_REPORTPATHCUST)
        Config("PC", "<REPORT>PC.rpt</REPORT>")
        Dim pnl As New Panel
        Service("PC", pnl).PrintTable("", Table({1, "Alpha"}))
        Assert.Contains("Kunde", Shown(pnl))
        File.Delete(Gs_REPORTPATHCUST & "PC.rpt")
        pnl = New Panel
        Service("PC", pnl).PrintTable("", Table({1, "Alpha"}))
        Assert.Contains("Standard", Shown(pnl))
        File.Delete(Gs_REPORTPATH & "PC.rpt")
        pnl = New Panel
        Dim ps = Service("PC", pnl)
        ' With neither file present, the single dialog is titled DG1K800 - Print with a trailing
        ' space, and MSG0038 names the missing file under the standard path.
        Assert.Equal({"DG1K800 - Print "}, Dialogs(Sub() ps.PrintTable("", Table({1, "Alpha"}))))
        Assert.Contains("MSG0038 DG1K800 - Print : Die Berichtsdatei wurde nicht gefunden: " & Gs_REPORTPATH & "PC.rpt", LastMsg())
        Assert.Empty(pnl.Controls)
    End Sub

    <Fact>
    Public Sub DocumentFunctions_TranslateLogonAndFindObjects()
        Report("P9.rpt", Sec(Txt("Title", "TstTitle"), "<Picture name=""Logo""/>", "<Subreport name=""Sub.rpt"">" & Sec(Txt("ST", "Sub $FOMID")) &
               "<Table name=""ST"" type=""ODBC""/></Subreport>") & "<Table name=""A"" type=""PostgreSQL""/><Table name=""X"" type=""XML""/>")
        Dim doc As New ReportDocument With {.FileName = Gs_REPORTPATH & "P9.rpt"}
        Dim ps As New PrintService With {.GCLVars = GCL_Vars}
        GCLV_Print.Put("m@x", "$FOMID")
        ' TranslateDocument translates text objects in the main report and its subreport, then
        ' fills in variables such as $FOMID.
        ps.TranslateDocument(doc, GCL_Vars)
        Assert.Equal("Testtitel m@x", ps.GetTextObject(doc, "Title").Text)
        ' GetSubRpt returns the document's own subreport object by file name and Nothing for an
        ' unknown one; the getters also check the object kind, so Logo is a picture and no text.
        Dim subDoc = ps.GetSubRpt("Sub.rpt", doc)
        Assert.Same(doc.Subreports(0), subDoc)
        Assert.Equal("Sub m@x", ps.GetTextObject(subDoc, "ST").Text)
        Assert.Null(ps.GetSubRpt("None.rpt", doc))
        Assert.Null(ps.GetTextObject(doc, "Logo"))
        Assert.NotNull(ps.GetPictureObject(doc, "Logo"))
        Assert.Null(ps.GetPictureObject(doc, "Title"))

        ' DBSERVER and DBDATASRC join as SRV\INST, the user is trimmed, and an empty DBIS leaves
        ' IntegratedSecurity off.
        Dim globals = {"DBSERVER", "DBDATASRC", "DBNAME", "DBUSER", "DBPW", "DBIS"}
        Dim values = {"SRV", "INST", "kdb", " usr ", "pw", ""}
        For i = 0 To 5
            GCLV_Global.Put(values(i), globals(i))
        Next
        ps.LogonReport(doc)
        Dim info = Function(d As ReportDocument, n As String) d.Database.Tables.Cast(Of Table).Single(Function(t) t.Name = n).LogOnInfo.ConnectionInfo
        Dim a = info(doc, "A")
        Assert.Equal({"SRV\INST", "kdb", "usr", "pw"}, {a.ServerName, a.DatabaseName, a.UserID, a.Password})
        Assert.False(a.IntegratedSecurity)
        ' The logon reaches the ODBC table inside the subreport too, but leaves the XML table's
        ' server empty.
        Assert.Equal("SRV\INST", info(subDoc, "ST").ServerName)
        Assert.Equal("", info(doc, "X").ServerName)
        ' With DBIS True and no data source, the server is SRV alone and integrated security is
        ' on.
        GCLV_Global.Put("True", "DBIS")
        GCLV_Global.Put("", "DBDATASRC")
        ps.LogonReport(doc)
        Assert.Equal("SRV", info(doc, "A").ServerName)
        Assert.True(info(doc, "A").IntegratedSecurity)
        ' The globals are removed so that no later test logs on with them.
        For Each g In globals
            GCLV_Global.Del(g)
        Next
    End Sub
End Class
