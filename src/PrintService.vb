' Builds and outputs printed reports from configured data. ReadConfig loads the XML print
' configuration for the user's group and fills the shared "Print" variable collection with footer
' texts, timestamps and flags. PrintTable/MPrint then take one of two data paths. With a grid,
' rows are copied into a temporary table and queried back. Otherwise prtSql is queried directly,
' or a given DataTable is used. Print then picks the engine from the report file name: Crystal via
' PrintCR and ShowRPD, an .rdl file via ShowRPViewer, or a PrintDocument preview. CLVPrint is only
' assigned in ReadConfig, so ReadConfig has to run before MPrint, and dispose clears the global
' preview/export variables afterwards.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Xml
Imports SBSTools
Imports SBSTools.to005
Imports SBSTools.to006
Imports SBSTools.SysVar
Imports SBSTools.to020
Imports SBSTools.ks000
Imports SBSTools.ks001
Imports to001_Msg

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Windows.Forms
Imports DGFrm

''' <summary>
''' One instance carries one print job: fields filled by ReadConfig, or set by the caller, are read
''' later by MPrint and every method it reaches.
''' </summary>
Public Class PrintService

    ''' <summary>
    ''' Wenn Daten einer Tabelle gedruckt werden sollen,
    ''' dann sind zwei Varianten vorhanden:
    ''' 1. Druck einer TableView
    '''      TabView
    ''' 2. Es wurde eine Liste von Spalten angegeben,
    '''    dann werden die angegebenen Spalten gedruckt
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PrintType
        ''' <summary>
        ''' Chosen by MPrint when no DataGridView was supplied; data comes from prtSql or from a
        ''' DataTable handed in.
        ''' </summary>
        ptTabView = 0
        ''' <summary>
        ''' Chosen by MPrint whenever a DataGridView is set; grid rows are first copied into a
        ''' temporary table.
        ''' </summary>
        ptMultiSelect = 1
    End Enum


    ''' <summary>
    ''' Loaded by ReadConfig through P030Get for user, host, application code and print parameter;
    ''' Nothing makes ShowRPD and ShowRPViewer fall back to a default CLA_PrinterSettings.
    ''' </summary>
    Private FCLAPrinterSettings As CLA_PrinterSettings = Nothing
    ''' <summary>
    ''' Crystal viewer, recreated on every ShowRPD; the previous one is disposed first unless the
    ''' print menu is permanent.
    ''' </summary>
    Private Crv As CrystalReportViewer
    ''' <summary>
    ''' Declared as Object, so ReportViewer members used in ShowRPViewer are resolved at run time.
    ''' </summary>
    Private RV As Object
    ''' <summary>
    ''' Crystal document built by PrintCR; ShowRPD closes and disposes it after direct output,
    ''' dispose releases it otherwise.
    ''' </summary>
    Private FRPD As ReportDocument = Nothing ' Crystal 
    ''' <summary>
    ''' Print uses the PrintDocument route only when this holds a document; otherwise it sets
    ''' bPrintError.
    ''' </summary>
    Private FPD As PrintDocument = Nothing

    ''' <summary>
    ''' The collection named "Print" inside GCLVars, located in ReadConfig; holds $-variables for
    ''' reports plus the keys _REPORTFILE and _TMPTABLE used between methods.
    ''' </summary>
    Private CLVPrint As CollectionVars
    ''' <summary>
    ''' Holds values read from the configuration (ConfigParam, masks, export path/type/file, SQL
    ''' list fields, sort list) for this job.
    ''' </summary>
    Private FclaPrintMenue As New CLA_PrintMenue
    ''' <summary>
    ''' Cast to Form and used as MDI parent of the preview form when the print menu is permanent.
    ''' </summary>
    Public ParentFrm As Object
    ''' <summary>
    ''' Control that receives the viewer or dialog when no separate preview form is opened.
    ''' </summary>
    Public FParent As Object

    ''' <summary>
    ''' Prefix of the caption of the permanent preview form.
    ''' </summary>
    Public Text As String = ""

    ''' <summary>
    ''' Set by PrintTable from the configured TABLE element; names the queried DataTable and, with
    ''' "PRT_" in front, the temporary table.
    ''' </summary>
    Public FTableView As String
    Public _gridView As DataGridView = Nothing
    Public _dataTable As DataTable = Nothing

    Public FParamJob As String = ""
    ''' <summary>
    ''' Passed to GetTVWSql and published as $PARAM5 before every data query.
    ''' </summary>
    Public Param5 As String
    Public Param6 As String

    ''' <summary>
    ''' Searched by the Name of each entry; "Print" and "Global" are the entries this class reads.
    ''' </summary>
    Public GCLVars As Collection

    ''' <summary>
    ''' Set by MPrint on each run from whether a grid is present.
    ''' </summary>
    Public prttyp As PrintType
    ''' <summary>
    ''' Report file name from the REPORT element; its extension picks the output engine in Print,
    ''' and Print falls back to the table view name when it is empty.
    ''' </summary>
    Public prtReport As String = ""
    ''' <summary>
    ''' SQLDATA statement for the main report data; variables are parsed just before execution.
    ''' </summary>
    Public prtSql As String = ""
    ''' <summary>
    ''' SQLJOB statement run by MPrint before any data is read; empty means no job.
    ''' </summary>
    Public prtSqlJob As String = ""

    Public _helpNumber As String

    Public Col_Input As Collection
    Public Col_InputSel As Collection

    '-----------------------------------------------------------------
    ' Sort-Auswahl 
    '-----------------------------------------------------------------
    Public Clv_Sort As New CollectionVars
    ''' <summary>
    ''' Filled by SubReportAdd with key = sub-report name and value = its SQL; PrintCR walks it in
    ''' index order, and nothing in this class clears it between jobs.
    ''' </summary>
    Public Clv_SubReports As New CollectionVars

    ''' <summary>
    ''' Log-Applkz (Meist Prog-Master)
    ''' </summary>
    ''' <remarks></remarks>
    Public _applicationCodeSource As String = "DG1K800"

    ''' <summary>
    ''' Wartung-Applkz (Meist Prog-Current)
    ''' </summary>
    ''' <remarks></remarks>
    Private ApplKz As String = "DG1K800"

    Public PicType As String = ""

    ''' <summary>
    ''' Set on failure paths of the print chain so the caller can see that no output was produced;
    ''' never reset here.
    ''' </summary>
    Public bPrintError As Boolean = False

    ' Wahr, wenn Primaries entfernt werden sollen
    Public bDelPrimary As Boolean = False

    ' True wenn Exportfunktion angezeigt und freigegeben werden soll
    Public bShowExport As Boolean = False

    ' Wahr, wenn eine Vorschau angezeigt werden soll
    Public bPreview As Boolean = True

    ' True, wenn Selektierte Daten gedruckt werden sollen
    Public bPrintasSelected As Boolean = False

    ' Wahr, wenn das Druckformular bleiben soll
    Public bPrintMenuPermanent As Boolean = False

    ' Wahr, wenn direkt auf den Drucker gedruckt werden soll
    Public bDirectPrint As Boolean

    ''' <summary>
    ''' Typed as Object, so GetDefaultPrinter's call to InstalledPrinters through this property is
    ''' resolved at run time against whatever object is stored.
    ''' </summary>
    Public Property PrinterSettings() As Object
        Get
            Return FCLAPrinterSettings
        End Get
        Set(ByVal value As Object)
            FCLAPrinterSettings = value
        End Set
    End Property


    ' aktuelle Druckfunktion
    Public ReadOnly Property claPrintMenue() As Object
        Get
            ' Exposes the internal print-menu object so callers can read or set its configuration.
            Return FclaPrintMenue
        End Get
    End Property

    ' Exportpfad für Druck aus lokalen Template
    Public WriteOnly Property ExportPath() As Object
        Set(ByVal value As Object)
            ' A value set here can be replaced later by ReadConfig when the XML has EXPORTPATH or
            ' the global $ExportPath holds a value, so the later setting wins.
            FclaPrintMenue.ExportPath = value
        End Set
    End Property

    ' Exportdateiname für Druck aus lokalen Template
    Public WriteOnly Property ExportFile() As Object
        Set(ByVal value As Object)
            ' ReadConfig replaces this only when the global $ExportFile holds a resolved value.
            FclaPrintMenue.ExportFile = value
        End Set
    End Property


    '-------------------------------------------------------------
    '  Destroy Application
    '-------------------------------------------------------------

    Public Sub dispose()

        ' These globals are read back by ReadConfig; removing them keeps one job's preview/export
        ' choice from leaking into the next.
        GCLV.Del("$Preview")                 ' Globale Preview löschen
        GCLV.Del("$ExportPath")              ' Globale ExportPath löschen
        GCLV.Del("$ExportTyp")               ' Globale ExportTyp löschen
        GCLV.Del("$ExportFile")              ' Globale ExportFile löschen

        If Not FPD Is Nothing Then
            ' The PrintDocument is only released here; the class never replaces it.
            FPD.Dispose()
        End If

        If Not FRPD Is Nothing Then
            ' The viewer closes its view of the document before the document itself is disposed,
            ' so the viewer is not left pointing at a released report.
            Crv.CloseView(FRPD)
            FRPD.Dispose()
        End If

        If Not Crv Is Nothing Then
            ' Disposing the viewer last also removes it from its parent control or preview form.
            Crv.Dispose()
        End If
    End Sub

    '-----------------------------------------------------------------
    ' Print Aufrufroutine
    ' Ausgabe einer fertig aufbereiteten Tabelle
    ' Mit TableView wird eine TableView festgelegt
    ' Mit Dt kann eine DataTable übergeben werden
    '-----------------------------------------------------------------
    Public Sub PrintTable(ByRef ATableView As String,
                        Optional ByRef ADt As DataTable = Nothing,
                        Optional ByRef ADgv As DataGridView = Nothing)

        ' The view name comes from the configured TABLE element, not from ATableView, so
        ' ReadConfig must have run for FTableView to be set.
        FTableView = FclaPrintMenue.ConfigParam

        ' Only arguments that are not Nothing replace the stored fields; a grid stored by an
        ' earlier call stays, so a later call with just a DataTable still takes the multi-select
        ' path in MPrint.
        If ADt IsNot Nothing Or ADgv IsNot Nothing Then
            If ADt IsNot Nothing Then _dataTable = ADt
            If ADgv IsNot Nothing Then _gridView = ADgv
        End If

        ' All further work, including the choice between grid and table, happens in MPrint.
        MPrint()

    End Sub

    ''' <summary>
    ''' Einlesen der Parameter für den Ausdruck
    ''' </summary>
    ''' <param name="AParam"></param>
    ''' <remarks></remarks>
    Public Function ReadConfig(ByRef AParam As String) As Boolean
        ' Returns True only once S997Read has delivered a document; any exception is logged with
        ' the current trace marker and the function returns whatever value it held at that point.
        ReadConfig = False
        Dim tmp As String
        Dim XmlDoc As XmlDocument
        Dim XmlLinesToc As XmlNodeList
        Dim XmlLineToc As XmlNode
        Dim XmlLineTocx As XmlNode
        Dim i As Integer
        ' Setting from T900GetValue; 0 selects fixed footer texts, any other value takes mail, web
        ' and name from G_Comp.
        Dim FoodLine As Integer = 0
        ' Trace marker written into the error log so a failure can be matched to the step that was
        ' running.
        Dim tmpNr As String = "0"

        '-------------------------------------------------------------------
        ' Variablen suchen und übergeben 
        ' Bestimmte Variable sollen übergeben werden, damit sie in Berichten und Drucken
        ' zur Verfügung stehen
        ' 
        ' Das Objekt muss in der Collection vorhanden sein
        ' Es muss im Report bzw. im Druckauftrag ParseVar (to006) eingefügt werden
        '-------------------------------------------------------------------

        ' Gibt es eine Fußzeile
        Try
            FoodLine = ks001.T900GetValue("ReportsFoodLine")
            tmpNr = "1"
            ' The last entry named "Print" wins; with none, CLVPrint stays Nothing and the Put
            ' under trace "2" throws, which the Catch logs.
            For i = 1 To GCLVars.Count
                If GCLVars(i).name = "Print" Then
                    CLVPrint = GCLVars(i)
                End If
            Next

            tmpNr = "2"
            ' Mid of the four-digit year from position 3 keeps its last two digits; year and month
            ' are each formatted with the StrNumFmt pattern "&&" and joined as $NOWYYMM.
            CLVPrint.Put(StrNumFmt(Mid(Now.Year.ToString, 3, 2), "&&") & StrNumFmt(Now.Month.ToString, "&&"), "$NOWYYMM")
            tmpNr = "2 1"
            CLVPrint.Put(StrNumFmt(Now.Month.ToString, "&&") & StrNumFmt(Now.Day.ToString, "&&"), "$NOWMMDD")
            tmpNr = "2 2"
            ' Two GetDate renderings of the same moment joined into $TIMESTAMP, for use in report
            ' texts.
            CLVPrint.Put(GetDate(18, Now, G_SepDate, G_SepTime, True) & GetDate(7, Now, G_SepDate, G_SepTime, True), "$TIMESTAMP")

            tmpNr = "2.5"
            ' The group selects which print configuration S997Read returns.
            Dim usergroup As String = ks001.GetUserGroup(G_User)
            tmpNr = "3"
            If FoodLine = 0 Then
                CLVPrint.Put("info@pelnefen.com", "$FOMID")
                ' Placeholder text that is replaced by the report file name once a configuration
                ' is found.
                CLVPrint.Put("_REPORTFILE", "$FULEFT")
                CLVPrint.Put("www.pelnefen.com", "$FUMID")
                CLVPrint.Put(cPelnefenComp, "$FURIGHT")
                CLVPrint.Put(cPelnefenComp, "$FURIGHT")
            Else
                CLVPrint.Put(G_Comp.Mail, "$FOMID")
                CLVPrint.Put("_REPORTFILE", "$FULEFT")
                CLVPrint.Put(G_Comp.Web, "$FUMID")
                CLVPrint.Put(G_Comp.Name1, "$FURIGHT")
            End If

            tmpNr = "4"
            ' Einlesen der Reports für die Gruppe
            XmlDoc = ks001.S997Read(usergroup, ApplKz, AParam.ToUpper, "PRINT", Nothing)
            If XmlDoc IsNot Nothing Then
                ReadConfig = True
                ' Only direct children of the first root element are read; names are compared
                ' upper-cased, unknown elements are ignored, and a repeated element overwrites the
                ' earlier one, except SORT, which appends.
                XmlLinesToc = XmlDoc.GetElementsByTagName("root")
                XmlLineToc = XmlLinesToc.Item(0)
                If XmlLineToc IsNot Nothing Then
                    XmlLineToc = XmlLineToc.FirstChild
                    While Not XmlLineToc Is Nothing
                        ' Festlegen des Druckreports
                        If XmlLineToc.Name.ToUpper = "REPORT" Then
                            prtReport = XmlLineToc.InnerText
                        End If

                        ' Festlegen der Anzeige der Felder für die Auswahl der Selektiondaten
                        If XmlLineToc.Name.ToUpper = "SQLLIST" Then
                            FclaPrintMenue.prtSqlList = XmlLineToc.InnerText
                        End If

                        ' Festlegen der Anzeige der Felder für die Auswahl der Selektiondaten
                        If XmlLineToc.Name.ToUpper = "SQLLISTFIELD" Then
                            FclaPrintMenue.prtSqlListField = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "SQLJOB" Then
                            prtSqlJob = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "SQLDATA" Then
                            prtSql = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "TABLE" Then
                            FclaPrintMenue.ConfigParam = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "MASK" Then
                            FclaPrintMenue.ConfigMasks = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "TABLESEL" Then
                            FclaPrintMenue.ConfigParamSel = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "MASKSEL" Then
                            FclaPrintMenue.ConfigMasksSel = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "EXPORTPATH" Then
                            FclaPrintMenue.ExportPath = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "SHOWSORTSELECTION" Then
                            FclaPrintMenue.ShowSortSelection = StrToBoolean(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "DIRECTPRINT" Then
                            ' CInt turns the text into a number that becomes True when non-zero;
                            ' non-numeric text throws, and the Catch then skips everything after
                            ' it, including the printer settings.
                            bDirectPrint = CInt(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "FASTPRINT" Then
                            ' FASTPRINT and PREVIEW both write bPreview, so whichever of them
                            ' appears later in the document decides.
                            bPreview = StrToBoolean(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "PREVIEW" Then
                            bPreview = StrToBoolean(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "MENUPERMANENT" Then
                            bPrintMenuPermanent = StrToBoolean(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "PICTYPE" Then
                            PicType = XmlLineToc.InnerText
                        End If

                        If XmlLineToc.Name.ToUpper = "DELPRIMARY" Then
                            ' Same CInt rule as DIRECTPRINT: "0" keeps primary keys, any other
                            ' number removes them, text aborts the rest of ReadConfig.
                            bDelPrimary = CInt(XmlLineToc.InnerText)
                        End If

                        ' True wenn Exportfunktion angezeigt und freigegeben werden soll
                        If XmlLineToc.Name.ToUpper = "SHOWEXPORT" Then
                            bShowExport = CInt(XmlLineToc.InnerText)
                        End If

                        If XmlLineToc.Name.ToUpper = "SORT" Then
                            ' Each child's text becomes one sort entry; prtcl_Sort is not cleared
                            ' here, so repeated ReadConfig calls accumulate entries.
                            XmlLineTocx = XmlLineToc.FirstChild

                            While Not XmlLineTocx Is Nothing
                                FclaPrintMenue.prtcl_Sort.Add(XmlLineTocx.InnerText, Nothing, Nothing, Nothing)
                                XmlLineTocx = XmlLineTocx.NextSibling
                            End While
                        End If

                        XmlLineToc = XmlLineToc.NextSibling

                    End While
                End If

                tmpNr = "5"

                ' GetElementsByTagName searches the whole document at any depth and matches the
                ' exact upper-case name, unlike the case-insensitive loop above.
                XmlLinesToc = XmlDoc.GetElementsByTagName("SUBREPORT")
                If XmlLinesToc IsNot Nothing Then
                    For i = 0 To XmlLinesToc.Count - 1
                        XmlLineToc = XmlLinesToc.Item(i)
                        If XmlLineToc IsNot Nothing Then
                            XmlLineToc = XmlLineToc.FirstChild
                            While Not XmlLineToc Is Nothing
                                If XmlLineToc.Name.ToUpper = "REPORT" Then
                                    ' Each REPORT child is read for NAME and SQLDATA and stored in
                                    ' Clv_SubReports; PrintCR later binds them in this order.
                                    SubReportAdd(XmlLineToc, Clv_SubReports)
                                End If

                                XmlLineToc = XmlLineToc.NextSibling
                            End While
                        End If
                    Next
                End If

                tmpNr = "6"

                ' Festlegen der Übergabe der Settings der Fußzeilen
                XmlLinesToc = XmlDoc.GetElementsByTagName("FOODLINE")
                ' The report file name becomes the default left footer; a FOODLINE block can still
                ' override it together with the other footer variables.
                CLVPrint.Put(prtReport, "$FULEFT")
                If XmlLinesToc IsNot Nothing Then
                    For i = 0 To XmlLinesToc.Count - 1
                        XmlLineToc = XmlLinesToc.Item(i)
                        If XmlLineToc IsNot Nothing Then
                            XmlLineToc = XmlLineToc.FirstChild
                            While Not XmlLineToc Is Nothing
                                If XmlLineToc.Name.ToUpper = "FOMID" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FOMID")
                                End If
                                If XmlLineToc.Name.ToUpper = "FULEFT" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FULEFT")
                                End If
                                If XmlLineToc.Name.ToUpper = "FUMID" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FUMID")
                                End If
                                If XmlLineToc.Name.ToUpper = "FURIGHT" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FURIGHT")
                                End If
                                If XmlLineToc.Name.ToUpper = "FOL1TXT" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FOL1TXT")
                                End If
                                If XmlLineToc.Name.ToUpper = "FUL1TXT" Then
                                    CLVPrint.Put(XmlLineToc.InnerText, "$FUL1TXT")
                                End If
                                XmlLineToc = XmlLineToc.NextSibling
                            End While
                        End If
                    Next
                End If
                ' Set a second time after the sub-report and footer steps, so it stays True when
                ' those steps finish without an exception.
                ReadConfig = True
            End If

            tmpNr = "7"

            ' Globale Variable zur Drucksteuerung 
            tmp = "$DirectPrint"
            ' ParseVar resolves the variable against GCL_Vars; a result that is empty or still
            ' starts with "$" counts as unset and leaves the configured flag alone.
            tmp = ParseVar(tmp, GCL_Vars)
            If tmp.Length > 0 And Mid(tmp, 1, 1) <> "$" Then
                bDirectPrint = StrToBoolean(tmp)
            End If

            tmp = "$Preview"
            ' Global $Preview, when set, overrides the PREVIEW/FASTPRINT value from the
            ' configuration.
            tmp = ParseVar(tmp, GCL_Vars)
            If tmp.Length > 0 And Mid(tmp, 1, 1) <> "$" Then
                bPreview = StrToBoolean(tmp)
            End If

            tmpNr = "8"

            'Exportpath setzen
            tmp = "$ExportPath"
            ' The export settings follow the same rule: only a resolved, non-empty global replaces
            ' what the configuration or the property setters gave.
            tmp = ParseVar(tmp, GCL_Vars)
            If tmp.Length > 0 And Mid(tmp, 1, 1) <> "$" Then
                FclaPrintMenue.ExportPath = tmp
            End If

            'Exporttyp setzen
            tmp = "$ExportTyp"
            tmp = ParseVar(tmp, GCL_Vars)
            If tmp.Length > 0 And Mid(tmp, 1, 1) <> "$" Then
                FclaPrintMenue.ExportTyp = Trim(tmp)
            End If

            'Exportfile setzen
            tmp = "$ExportFile"
            tmp = ParseVar(tmp, GCL_Vars)
            If tmp.Length > 0 And Mid(tmp, 1, 1) <> "$" Then
                FclaPrintMenue.ExportFile = Trim(tmp)
            End If

            tmpNr = "9"
            ' Lies die Druckersettings für den User
            FCLAPrinterSettings = P030Get(G_User.UserId, G_HostName, _applicationCodeSource, AParam)
            ' Stored so reports can show their own file name through _REPORTFILE.
            CLVPrint.Put(prtReport, "_REPORTFILE")

            tmpNr = "10"
            ' The report data path is checked here because PrintCR and PrintGetDataTable write XSD
            ' and XML files into it.
            to001_CheckPath(Gs_REPORTDATAPATH, True)

        Catch ex As Exception
            ' Errors are only logged, never shown or rethrown, so a failing configuration surfaces
            ' later as missing data or settings.
            Dim msgt As String = "cla800.ReadConfig Trace " & tmpNr & " Fehler:" & ex.Message
            MsgLog(msgt, "PrintServiceErr", EventLogEntryType.Information)
        End Try
    End Function

    '**************************************************************
    ' Druck
    '**************************************************************
    Public Sub MPrint()

        Dim SQL As String = ""

        ' Published as $LASTVALUE in the global print variables before any SQL is parsed.
        GCLV_Print.Put("Last_Value", "$LASTVALUE")


        ' Führe ggf Sql Job aus
        If prtSqlJob.Length > 0 Then
            ' The job statement runs after variable parsing and before the data queries, so it can
            ' prepare rows that the report SQL then reads.
            SQL = ParseVar(prtSqlJob, GCL_Vars)
            SQLDirect(SQL, "MPrint SqlJob", Nothing, "", False)
        End If


        ' Temp Tabelle anlegen
        prttyp = PrintType.ptTabView
        ' The path depends only on whether a grid is set, not on prttyp's earlier value.
        If Not _gridView Is Nothing Then
            prttyp = PrintType.ptMultiSelect
        End If

        If Not _gridView Is Nothing Then
            ' Must run before PrintTableView_MS, which reads the temporary table name from
            ' _TMPTABLE; if table creation fails, that key keeps any value from an earlier run.
            TmpTableCreate(FTableView, _gridView)
        End If

        If prttyp = PrintType.ptTabView Then
            ' Drucken
            PrintTabView(FTableView, _dataTable)
        End If

        If prttyp = PrintType.ptMultiSelect Then
            ' Drucken
            PrintTableView_MS(FTableView, _gridView)
        End If

    End Sub

    ''' <summary>
    ''' Reads the temporary table filled from the grid back through prtSql and prints it; any query
    ''' or print exception is shown and reported through MSG0042 together with the SQL.
    ''' </summary>
    Private Sub PrintTableView_MS(ByRef ATableView As String,
                                  ByRef ADgv As DataGridView)

        Dim ldt As DataTable
        ' "true" is the no-error marker; any other text means an exception was caught.
        Dim ErrTxt As String = "true"
        Dim Tmptab As String = ""

        ' Variable selbst mitgeben
        Dim qsql As String = prtSql

        ' Holen Tabellenname
        Tmptab = CLVPrint.GetValue("_TMPTABLE")

        ' Pro Select holen 
        ldt = PrintGetDataTable(qsql, Param5, Tmptab)

        Try
            If Not ldt Is Nothing Then
                If bDelPrimary Then
                    ' Clearing the primary key lets rows with repeated key values reach the
                    ' report.
                    ldt.PrimaryKey = Nothing
                End If
                Print(ATableView, ldt)
            End If

        Catch ex As System.Exception
            ErrTxt = ex.Message
            bPrintError = True
            MsgBox(ex.Message)
        End Try

        If ErrTxt <> "true" Then
            ' The error text and the SQL go into _Msg1 so the message MSG0042 can show both.
            GCLV_Msg.Put(ErrTxt & vbCr &
                         qsql, "_Msg1")
            Msg(MsgType.Info, Nothing, "MSG0042", ErrTxt, 0, Nothing, CType(-1, MessageBoxButtons), MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If

    End Sub


    '-----------------------------------------------------------------
    ' Ausgabe des Ergebnisses eines SQL Statements als DataTable
    '   Anwendung für Drucke auf Basis von
    '   einzelnen Datasets
    ' ATmpTabName - Bei Selektion ist der Tempname , bei Select der aktuelle Tabellenname 
    '-----------------------------------------------------------------
    Private Function PrintGetDataTable(ByRef ASql As String,
                                       AParam5 As String,
                                       ATmpTabName As String) As DataTable

        ' Runs one report statement and returns its DataTable, or Nothing when GetDataSql returns
        ' nothing twice; the schema is written to the report data path so the report can bind to
        ' it.
        Dim dt As DataTable = Nothing
        Dim ErrTxt As String = "true"
        Dim ErrCol As New Collection
        Dim i As Integer
        Dim tmpSql As String
        Dim al As DataSet
        Dim cmd As Object = Nothing

        ' $PARAM5 is published from the field Param5 before parsing.
        GCLV_Print.Put(Param5, "$PARAM5")

        ' Variables are resolved only against the "Print" and "Global" collections; VB's
        ' Collection.Add throws on a repeated key, so two entries with the same one of these names
        ' raise here.
        For i = 1 To GCLVars.Count
            Select Case GCLVars(i).name
                Case "Print", "Global"
                    ErrCol.Add(GCLVars(i), GCLVars(i).name)
            End Select
        Next

        ' Bestimmen des SQL Statements 
        ' Funktion GetTVWSql , siehe ks000
        GetTVWSql(ASql, Param5, Nothing)
        ' Variablen, falls vorhanden parsen
        tmpSql = ParseVar(ASql, ErrCol)
        ' At log level 60 or above the final SQL is written to the log.
        If SysVar.G_Log >= 60 Then
            MsgLog(tmpSql, "SQL", CType(0, EventLogEntryType))
        End If


        ' A Nothing result is retried once with an empty error-text argument; if that also yields
        ' Nothing, the function returns Nothing.
        al = GetDataSql(ATmpTabName, tmpSql, cmd, Nothing, ErrTxt, Nothing)
        If al Is Nothing Then
            al = GetDataSql(ATmpTabName, tmpSql, cmd, Nothing, "", Nothing)
        End If

        If Not al Is Nothing Then
            ' Schema file name is the table name plus ".xsd", e.g. table "PRT_Orders" gives
            ' PRT_Orders.xsd in Gs_REPORTDATAPATH.
            al.WriteXmlSchema(Gs_REPORTDATAPATH & ATmpTabName & ".xsd")
            ' The table is taken by the same name that was passed to GetDataSql.
            dt = al.Tables(ATmpTabName)
        End If

        Return dt

    End Function

    '-----------------------------------------------------------------
    ' Drucke Ausgabe eines Objekts
    ' 
    '-----------------------------------------------------------------
    Private Sub Print(ByRef ATableView As String,
                      ByRef ADT As DataTable)

        ' 0 = Crystal document, 1 = PrintDocument preview, 2 = .rdl ReportViewer.
        Dim ReportArt As Integer = 1 ' Normale Ausgabe

        If Me.prtReport.Length = 0 Then
            ' The fallback is stored in the field, so later prints of this instance keep using the
            ' table view name.
            prtReport = ATableView
        End If

        ' InStr is a case-sensitive substring test: "Orders.rpt" gives 0, "Orders.rdl" gives 2,
        ' "Orders.RPT" stays 1; a name containing both is treated as rdl because that test runs
        ' last.
        If InStr(prtReport, ".rpt") > 0 Then
            ReportArt = 0
        End If

        If InStr(prtReport, ".rdl") > 0 Then
            ReportArt = 2
        End If

        ' Updated before output so report texts see the report actually being printed.
        CLVPrint.Put(prtReport, "_REPORTFILE")
        Try

            If ReportArt = 0 Then
                ' A previous document is released before a new one is built into the same field,
                ' unless a permanent menu still shows it in its own preview form.
                If FRPD IsNot Nothing And Not bPrintMenuPermanent Then FRPD.Dispose()

                ' 1. Schritt: ReportDocument
                FRPD = PrintCR(prtReport, ADT)

                If Not FRPD Is Nothing Then
                    ' bPreview decides between showing the viewer and printing or exporting
                    ' directly.
                    ShowRPD(FCLAPrinterSettings, bPreview)
                Else
                    bPrintError = True
                End If

                ' Leaves the method before the other engine checks once the Crystal route has
                ' failed.
                If FRPD Is Nothing Then Exit Sub
            End If

            If ReportArt = 1 Then
                If Not FPD Is Nothing Then
                    ShowPD()
                Else
                    bPrintError = True
                End If
            End If

            If ReportArt = 2 Then
                ' The .rdl file is located again by CheckFile inside ShowRPViewer.
                Me.ShowRPViewer(prtReport, FCLAPrinterSettings, bPreview)
            End If

        Catch ex As Exception
            ' Every exception from the output engines ends here with a message that names the
            ' Crystal installation.
            MsgBox("Fehler in >Print< bei Erstellung des ReportDocuments!" & vbCr _
                    & " Prüfen Sie die Installation von CrystalReports!" & vbCr _
                    & ex.Message)
        End Try

    End Sub

    '-----------------------------------------------------------------
    ' Drucke Ausgabe eines Objekts
    '   DataSet Übergabe 
    '   Ausdruck des DataSets 
    '-----------------------------------------------------------------
    Private Function PrintCR(ByVal APrtFile As String,
                            ByRef ADT As DataTable) As ReportDocument


        ' Builds a Crystal ReportDocument for APrtFile bound to ADT and to the configured
        ' sub-report tables. A file name containing "_xml" also writes the data as XML next to its
        ' schema. Sub-reports are bound by name, or by position when only one is configured.
        ' Returns Nothing on any failure after showing a message.
        Dim RPDPrint As ReportDocument
        Dim i As Integer
        Dim il As Integer
        Dim iProc As Boolean = False
        Dim tabv As String

        Dim ReportPath As String = ""
        Dim XML_Style As Boolean = False
        Dim DS As DataSet = ADT.DataSet

        ' A table outside any DataSet is written through a DataSet holding a copy of it.
        If DS Is Nothing Then
            DS = New DataSet
            DS.Tables.Add(ADT.Copy())
        End If

        ' Übergabe des Schemas als XSD File
        DS.WriteXmlSchema(Gs_REPORTDATAPATH &
            Mid(prtReport, 1, prtReport.Length - 3) & "xsd")
        ' Returns the full path from the customer or standard report folder, or an empty string
        ' after showing MSG0038.
        ReportPath = CheckFile(APrtFile) ' Prüfen, ob Reporteintrag vorhanden

        ' Wenn es den Report nicht gibt, dann raus hier 
        If ReportPath.Length = 0 Then
            Return Nothing
        End If

        If SysVar.G_Log >= 60 Then
            MsgLog("PRINTCR WriteXML:" & ReportPath, "SQL", CType(0, EventLogEntryType))
        End If

        ' A table without rows stops the print with a message; Print then sets bPrintError.
        If ADT Is Nothing = False And ADT.Rows.Count = 0 Then
            MsgBox("Keine Daten zum Druck vorhanden")
            Return Nothing
        End If

        Try

            ' Creating the document is the first call into the Crystal engine, so a failure here
            ' is reported as a missing installation.
            RPDPrint = New ReportDocument
        Catch ex As Exception
            MsgBox("Fehler in >PrintCR< bei Erstellen des ReportDocuments!" & vbCr _
                    & "Vorraussichtlich ist CrystalReports nicht installiert!" & vbCr _
                    & ex.Message)
            Return Nothing

        End Try
        Try
            '---------------------------------
            ' Einlesen des Reports 
            '---------------------------------
            RPDPrint.FileName = ReportPath
        Catch ex As Exception
            MsgBox("Fehler in >PrintCR< bei Übergabe Report an CrystalReports:" & vbCr & ex.Message)
            Return Nothing
        End Try


        ' Entweder XMLDatei übergeben oder DataTable übergeben
        If InStr(APrtFile, "_xml") > 0 Then
            XML_Style = True
        End If
        Dim DT As DataTable = Nothing
        If XML_Style = False Then

            Try
                ' Primaries löschen
                If bDelPrimary Then
                    ' Removed before binding so duplicate key values in the data do not block
                    ' SetDataSource.
                    ADT.PrimaryKey = Nothing
                End If

                RPDPrint.SetDataSource(ADT)

                ' Setzen der Subreports
                For i = 0 To Clv_SubReports.Countx - 1
                    Dim SubVar As Vars = Clv_SubReports.CLVars(i)

                    ' Hole aus der Collektion alle anderen/weiteren Datentabellen
                    DT = PrintGetDataTable(SubVar.Value, Param5, SubVar.FieldName)

                    If DT IsNot Nothing Then
                        ' Wenn weitere Daten im SubReport gefüllt werden können
                        If RPDPrint.Subreports.Count - 1 >= i Then
                            RPDPrint.Subreports(i).SetDataSource(DT)
                        End If
                    End If

                Next

            Catch ex As Exception
                MsgBox("Fehler bei DataSource Zuweisung  in >ks800_PrintCR< " & vbCr _
                                                & ex.Message)
                ' Any failure while binding main or sub-report data discards the whole document.
                Return Nothing
            End Try

        End If
        ' XMLDatei direkt als XSD+XML Datei übergeben 
        If XML_Style Then
            If SysVar.G_Log >= 60 Then
                MsgLog("PRINTCR WriteXML:" & Gs_REPORTDATAPATH &
                       Mid(prtReport, 1, prtReport.Length - 3) _
                            & "xsd", "SQL", CType(0, EventLogEntryType))
            End If

            ' The data is written as XML next to the schema with the same base name, e.g.
            ' "Orders_xml.rpt" gives Orders_xml.xml.
            DS.WriteXml(Gs_REPORTDATAPATH &
                    Mid(prtReport, 1, prtReport.Length - 3) _
                    & "xml")

            Try
                RPDPrint.SetDataSource(ADT)
            Catch ex As Exception
                MsgBox("Fehler bei DataSource Zuweisung  in >ks800_PrintCR< " & vbCr _
                                                & ex.Message)
                Return Nothing
            End Try


            ' Setzen der Subreports
            For i = 0 To Clv_SubReports.Countx - 1
                Dim SubVar As Vars = Clv_SubReports.CLVars(i)

                ' Hole aus der Collektion alle anderen/weiteren Datentabellen
                DT = PrintGetDataTable(SubVar.Value, Param5, SubVar.FieldName)

                If DT IsNot Nothing Then

                    If SysVar.G_Log >= 60 Then
                        MsgLog("PRINTCR WriteXML-Subreport:" & Gs_REPORTDATAPATH &
                               SubVar.FieldName & ".xsd", "SQL", CType(0, EventLogEntryType))
                    End If

                    ' Each sub-report gets its own schema file named after its configured name.
                    DT.DataSet.WriteXmlSchema(Gs_REPORTDATAPATH & SubVar.FieldName & ".xsd")
                    ' With several configured sub-reports, each is bound to every sub-report whose
                    ' name, upper-cased and without ".RPT", equals its configured name:
                    ' "Items.rpt" matches "items".
                    If Clv_SubReports.Countx > 1 Then
                        iProc = False
                        For il = 0 To RPDPrint.Subreports.Count - 1

                            tabv = RPDPrint.Subreports(il).Name.ToUpper
                            tabv = Replace(tabv, ".RPT", "")
                            If tabv.ToUpper = SubVar.FieldName.ToUpper Then
                                RPDPrint.Subreports(il).SetDataSource(DT)
                                iProc = True
                            End If
                        Next
                        ' Only when no sub-report matched, a second pass also strips "_XML", so
                        ' "Items_xml.rpt" matches "items".
                        If iProc = False Then
                            For il = 0 To RPDPrint.Subreports.Count - 1
                                tabv = RPDPrint.Subreports(il).Name.ToUpper
                                tabv = Replace(tabv, ".RPT", "")
                                tabv = Replace(tabv, "_XML", "")
                                If tabv.ToUpper = SubVar.FieldName.ToUpper Then
                                    RPDPrint.Subreports(il).SetDataSource(DT)
                                End If
                            Next
                        End If
                    Else
                        ' Identischer SubReport
                        If RPDPrint.Subreports.Count - 1 >= i Then
                            RPDPrint.Subreports(i).SetDataSource(DT)
                        End If
                    End If

                End If

            Next
        End If

        ' The document is returned ready for TranslateDocument and LogonReport in ShowRPD.
        Return RPDPrint

    End Function

    '-------------------------------------------------------------
    ' Prüfung einer Dateiexistenz
    '-------------------------------------------------------------
    Private Function CheckFile(APrtFile As String) As String

        Dim Ausgabetext As String = APrtFile
        Dim FileFound As Boolean
        ' Both the requested name and the final path are logged, so a missing file can be traced
        ' from the log.
        MsgLog("Printfile " & APrtFile, "PrintServiceErr", EventLogEntryType.Information)

        ' Cust Path
        If Gs_REPORTPATHCUST.Length > 0 Then
            ' The customer folder is tried first, so a customer copy of a report replaces the
            ' standard one.
            Ausgabetext = Gs_REPORTPATHCUST & APrtFile
            FileFound = to005.CheckFile(Ausgabetext)
        End If

        ' FileFound starts as False, so an empty customer path goes straight to the standard
        ' path.
        If FileFound = False Then
            ' E.g. a file missing from Gs_REPORTPATHCUST but present in Gs_REPORTPATH resolves to
            ' Gs_REPORTPATH & APrtFile.
            Ausgabetext = Gs_REPORTPATH & APrtFile
            FileFound = to005.CheckFile(Ausgabetext)
        End If

        MsgLog("Printfile mit Pfad " & Ausgabetext, "PrintServiceErr", EventLogEntryType.Information)

        ' The last path tried goes into _Msg1 for MSG0038, and the empty result tells callers to
        ' stop.
        If FileFound = False Then
            MsgLog("cla800 Checkfile Druck wird abgebrochen Datei nicht da? " & Ausgabetext, "PrintServiceErr", EventLogEntryType.Information)
            ' Eintrag nicht vorhanden
            GCLV_Msg.Put(Ausgabetext, "_Msg1")
            Msg(MsgType.Info, Nothing, "MSG0038", ApplKz & " - Print ", "", Nothing, CType(-1, MessageBoxButtons), MessageBoxDefaultButton.Button1, Nothing, Nothing)
            Ausgabetext = ""
        End If

        Return Ausgabetext

    End Function

    '-----------------------------------------------------------------
    ' Temporäre Tabelle anlegen und füllen
    '-----------------------------------------------------------------
    Private Function TmpTableCreate(ByRef ATableView As String,
                                    ByRef ADgv As DataGridView) As String

        ' Creates the temporary table for the grid and fills it with one row per grid row or
        ' selected row; returns the table name, or Nothing when CreateTableTmp fails.
        Dim boId As String
        Dim boNum As String
        Dim boTx As String
        Dim Boda As String
        Dim cmd As System.Data.IDbCommand = Nothing

        ' Temporäre Tabelle anlegen
        TmpTableCreate = "PRT_" & ATableView

        If CreateTableTmp(TmpTableCreate, True) Then

            boId = TmpTableCreate & "_ID"
            boNum = TmpTableCreate & "_Num"
            boTx = TmpTableCreate & "_Text"
            Boda = TmpTableCreate & "_Date"

            ' Published so PrintTableView_MS finds the table to query.
            CLVPrint.Put(TmpTableCreate, "_TMPTABLE")
            cmd = SysVar.DBCon.CreateCommand
            ' bPrintasSelected switches between the selected-rows-only insert and the grid-order
            ' insert; both take their column list from the SQLLISTFIELD configuration.
            If bPrintasSelected Then
                InsTmpTabSelect(cmd, TmpTableCreate, boId, boTx, boNum, Boda, FclaPrintMenue.prtSqlListField, ADgv)
            Else
                InsTmpTabView(cmd, TmpTableCreate, boId, boTx, boNum, Boda, FclaPrintMenue.prtSqlListField, ADgv)
            End If

            ' The insert routines catch their own exceptions, so the command is disposed even when
            ' an insert fails.
            cmd.Dispose()

            Return TmpTableCreate

        End If

    End Function

    '-----------------------------------------------------------------
    ' Temporäre Tabelle löschen
    '-----------------------------------------------------------------
    Private Sub TmpTableDelete(ByRef ASqlCmd As System.Data.IDbCommand,
                                ByRef Asqltra As SqlTransaction,
                               ByRef ATmpTabName As String,
                               ByRef ATmpFldId As String,
                                ByRef ATmpFldTxt As String,
                                ByRef ATmpFldNum As String,
                                ByRef ASelFld As String,
                                ByRef ADgv As DataGridView)


    End Sub

    '-----------------------------------------------------------------
    ' Parameter an einen Befehl anhängen, Rückgabe ist der Parametername
    '-----------------------------------------------------------------
    Private Function AddTmpParam(ByVal ACmd As System.Data.IDbCommand,
                                 ByVal AValue As Object) As String

        ' Names follow the current parameter count, so after Parameters.Clear they run @p0, @p1,
        ' ... and stay unique within one statement.
        Dim prm As System.Data.IDbDataParameter = ACmd.CreateParameter()
        prm.ParameterName = "@p" & ACmd.Parameters.Count.ToString
        ' Nothing becomes an empty string, so an empty cell is stored as "" rather than left
        ' unset.
        If AValue Is Nothing Then AValue = ""
        prm.Value = AValue
        ACmd.Parameters.Add(prm)
        Return prm.ParameterName

    End Function

    '-----------------------------------------------------------------
    ' Selektierte Zeilen in die temporäre Tabelle übernehmen
    '-----------------------------------------------------------------
    Private Sub InsTmpTabSelect(ByRef ASqlCmd As System.Data.IDbCommand,
                            ByRef ATmpTabName As String,
                            ByRef ATmpFldId As String,
                            ByRef ATmpFldTxt As String,
                            ByRef ATmpFldNum As String,
                            ByRef ATmpFldDate As String,
                            ByRef ASelFld As String,
                            ByRef ADgv As DataGridView)

        ' Inserts the selected rows, or every row when nothing is selected, into the temporary
        ' table. Each configured field is stored three times, as number, text and date, so the
        ' report can use whichever type fits.
        Dim sql As String
        Dim inTxt As String
        Dim inNum As Double
        Dim inDate As String
        Dim row As DataGridViewRow
        ' Aktuelles Feld
        Dim ifr As Integer
        Dim il As Integer
        Dim ild As Integer
        ' "Name;Amount" gives two fields, so each row fills Num1/Text1/Date1 and Num2/Text2/Date2.
        Dim fldlist As Collection = CsvToList(ASelFld, ";", False)
        Dim fld As Object


        ' Hole SelektionsFelder
        '-----------------------

        If ADgv.SelectedRows.Count > 0 Then

            Try

                ' Sätze durchlaufen
                ild = 0
                ' Selected rows are walked from the last index down to 0, and ild numbers them
                ' 1..n in that order as the row ID.
                For il = ADgv.SelectedRows.Count - 1 To 0 Step -1

                    ild = ild + 1
                    row = ADgv.SelectedRows(il)
                    ' Cleared per row so parameter names restart at @p0 for every statement.
                    ASqlCmd.Parameters.Clear()

                    ' Bilden Select 
                    '--------------------
                    sql = "INSERT INTO " & ATmpTabName & "("
                    ' Feldangaben
                    sql = sql & ATmpTabName & "_User,"
                    ' Table and column names are concatenated into the text, while all values go
                    ' through parameters.
                    sql = sql & ATmpFldId & ", "
                    For ifr = 1 To fldlist.Count
                        sql = sql & ATmpFldNum & ifr.ToString & ","
                        sql = sql & ATmpFldTxt & ifr.ToString & ","
                        sql = sql & ATmpFldDate & ifr.ToString
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next


                    sql = sql & " ) VALUES ("
                    ' With two fields, @p0 = user, @p1 = row number, @p2–@p4 = first field,
                    ' @p5–@p7 = second field.
                    sql = sql & AddTmpParam(ASqlCmd, G_User.UserId) & ", "
                    sql = sql & AddTmpParam(ASqlCmd, ild) & ","


                    ' Daten
                    For ifr = 1 To fldlist.Count

                        ' Feld aus Listen-View 
                        Try
                            ' A configured field that is not a grid column throws here; the entry
                            ' is then parsed as variable text, so a $-variable or a fixed text can
                            ' be printed in that slot.
                            fld = row.Cells.Item(fldlist.Item(ifr)).Value
                        Catch ex As Exception
                            fld = ParseVar(fldlist.Item(ifr), GCL_Vars)
                        End Try

                        Try
                            ' Implicit conversion: numeric text or numbers pass, anything else
                            ' throws and stores 0.0; an empty cell (Nothing) converts to 0.
                            inNum = fld
                        Catch ex As Exception
                            inNum = 0.0
                        End Try

                        Try
                            ' A value that cannot become text stores an empty string; Nothing
                            ' stays Nothing and AddTmpParam turns it into "".
                            inTxt = fld
                        Catch ex As Exception
                            inTxt = ""
                        End Try
                        ' Only values IsDate accepts are stored as dates; all others get a fixed
                        ' default date so the date column is never empty.
                        If IsDate(fld) Then
                            inDate = fld
                        Else
                            inDate = "01.01.1900"
                        End If
                        ' Feld aus Listen-View 
                        sql = sql & AddTmpParam(ASqlCmd, inNum) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inTxt) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inDate)
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next

                    sql = sql & ");"

                    ASqlCmd.CommandText = sql
                    ' Each row is executed separately; an exception stops the remaining rows,
                    ' while rows already inserted stay in the table.
                    ASqlCmd.ExecuteNonQuery()

                Next

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else

            Try
                ' Without a selection every grid row is copied in display order; Rows also
                ' contains the new-row line when the grid allows adding rows, and that line is
                ' inserted with empty values.
                For il = 0 To ADgv.Rows.Count - 1

                    ild = ild + 1
                    row = ADgv.Rows(il)
                    ASqlCmd.Parameters.Clear()

                    ' Bilden Select 
                    '--------------------
                    sql = "INSERT INTO " & ATmpTabName & "("
                    ' Feldangaben
                    sql = sql & ATmpTabName & "_User,"
                    sql = sql & ATmpFldId & ", "
                    For ifr = 1 To fldlist.Count
                        sql = sql & ATmpFldNum & ifr.ToString & ","
                        sql = sql & ATmpFldTxt & ifr.ToString & ","
                        sql = sql & ATmpFldDate & ifr.ToString
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next


                    sql = sql & " ) VALUES ("
                    sql = sql & AddTmpParam(ASqlCmd, G_User.UserId) & ", "
                    sql = sql & AddTmpParam(ASqlCmd, ild) & ","


                    ' Daten
                    For ifr = 1 To fldlist.Count

                        ' Feld aus Listen-View 
                        Try
                            fld = row.Cells.Item(fldlist.Item(ifr)).Value
                        Catch ex As Exception
                            fld = ParseVar(fldlist.Item(ifr), GCL_Vars)
                        End Try

                        Try
                            inNum = fld
                        Catch ex As Exception
                            inNum = 0.0
                        End Try

                        Try
                            inTxt = fld
                        Catch ex As Exception
                            inTxt = ""
                        End Try

                        If IsDate(fld) Then
                            inDate = fld
                        Else
                            inDate = "01.01.1900"

                        End If

                        ' Feld aus Listen-View 
                        sql = sql & AddTmpParam(ASqlCmd, inNum) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inTxt) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inDate)
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next

                    sql = sql & ");"

                    ASqlCmd.CommandText = sql
                    ASqlCmd.ExecuteNonQuery()

                Next

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub

    '-----------------------------------------------------------------
    ' Zeilen der Ansicht in die temporäre Tabelle übernehmen
    ' Die Tabelle muss id , txt , num als Spalten haben. 
    '-----------------------------------------------------------------
    Private Sub InsTmpTabView(ByRef ASqlCmd As System.Data.IDbCommand,
                                ByRef ATmpTabName As String,
                                ByRef ATmpFldId As String,
                                ByRef ATmpFldTxt As String,
                                ByRef ATmpFldNum As String,
                                ByRef ATmpFldDate As String,
                                ByRef ASelFld As String,
                                ByRef ADgv As DataGridView)


        ' Same insert as InsTmpTabSelect, but it walks the grid in display order. When rows are
        ' selected, only those are inserted, while their IDs keep the grid position.
        Dim sql As String
        Dim inTxt As String
        Dim inNum As Double
        Dim inDate As String
        Dim row As DataGridViewRow
        ' Aktuelles Feld
        Dim ifr As Integer
        Dim il As Integer
        Dim ild As Integer
        Dim fldlist As Collection = CsvToList(ASelFld, ";", False)

        Dim fld As Object

        ' Hole SelektionsFelder
        '-----------------------


        If ADgv.SelectedRows.Count > 0 Then

            Try

                ' Sätze durchlaufen
                ild = 0
                ' ild counts every row, selected or not, so selecting rows 2 and 5 stores IDs 2
                ' and 5, unlike InsTmpTabSelect, which numbers 1..n.
                For il = 0 To ADgv.Rows.Count - 1

                    ild = ild + 1
                    row = ADgv.Rows(il)

                    ' Unselected rows are skipped after ild has been counted up.
                    If row.Selected = True Then

                        ASqlCmd.Parameters.Clear()

                        ' Bilden Select 
                        '--------------------
                        sql = "INSERT INTO " & ATmpTabName & "("
                        ' Feldangaben
                        sql = sql & ATmpTabName & "_User,"
                        sql = sql & ATmpFldId & ", "
                        For ifr = 1 To fldlist.Count
                            sql = sql & ATmpFldNum & ifr.ToString & ","
                            sql = sql & ATmpFldTxt & ifr.ToString & ","
                            sql = sql & ATmpFldDate & ifr.ToString
                            If ifr < fldlist.Count Then
                                sql = sql & ","
                            End If
                        Next


                        sql = sql & " ) VALUES ("
                        sql = sql & AddTmpParam(ASqlCmd, G_User.UserId) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, ild) & ","


                        ' Daten
                        For ifr = 1 To fldlist.Count

                            ' Feld aus Listen-View 
                            Try
                                ' Same fallback as in InsTmpTabSelect: a name that is not a column
                                ' is parsed as variable text.
                                fld = row.Cells.Item(fldlist.Item(ifr)).Value
                            Catch ex As Exception
                                fld = ParseVar(fldlist.Item(ifr), GCL_Vars)
                            End Try

                            Try
                                ' Non-numeric values store 0.0; text and date follow the same
                                ' rules as in InsTmpTabSelect.
                                inNum = fld
                            Catch ex As Exception
                                inNum = 0.0
                            End Try

                            Try
                                inTxt = fld
                            Catch ex As Exception
                                inTxt = ""
                            End Try

                            If IsDate(fld) Then
                                inDate = fld
                            Else
                                inDate = "01.01.1900"

                            End If

                            ' Feld aus Listen-View 
                            sql = sql & AddTmpParam(ASqlCmd, inNum) & ", "
                            sql = sql & AddTmpParam(ASqlCmd, inTxt) & ", "
                            sql = sql & AddTmpParam(ASqlCmd, inDate)
                            If ifr < fldlist.Count Then
                                sql = sql & ","
                            End If
                        Next

                        sql = sql & ");"

                        ASqlCmd.CommandText = sql
                        ' Executed per selected row; an exception ends the loop and is shown,
                        ' earlier inserts remain.
                        ASqlCmd.ExecuteNonQuery()

                    End If


                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else

            Try
                ' Without a selection every row is inserted, with ild running 1..n in grid order.
                For il = 0 To ADgv.Rows.Count - 1

                    ild = ild + 1
                    row = ADgv.Rows(il)
                    ASqlCmd.Parameters.Clear()

                    ' Bilden Select 
                    '--------------------
                    sql = "INSERT INTO " & ATmpTabName & "("
                    ' Feldangaben
                    sql = sql & ATmpTabName & "_User,"
                    sql = sql & ATmpFldId & ", "
                    For ifr = 1 To fldlist.Count
                        sql = sql & ATmpFldNum & ifr.ToString & ","
                        sql = sql & ATmpFldTxt & ifr.ToString & ","
                        sql = sql & ATmpFldDate & ifr.ToString
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next


                    sql = sql & " ) VALUES ("
                    sql = sql & AddTmpParam(ASqlCmd, G_User.UserId) & ", "
                    sql = sql & AddTmpParam(ASqlCmd, ild) & ","


                    ' Daten
                    For ifr = 1 To fldlist.Count

                        ' Feld aus Listen-View 
                        Try
                            fld = row.Cells.Item(fldlist.Item(ifr)).Value
                        Catch ex As Exception
                            fld = ParseVar(fldlist.Item(ifr), GCL_Vars)
                        End Try

                        Try
                            inNum = fld
                        Catch ex As Exception
                            inNum = 0.0
                        End Try

                        Try
                            inTxt = fld
                        Catch ex As Exception
                            inTxt = ""
                        End Try

                        If IsDate(fld) Then
                            inDate = fld
                        Else
                            inDate = "01.01.1900"

                        End If

                        ' Feld aus Listen-View 
                        sql = sql & AddTmpParam(ASqlCmd, inNum) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inTxt) & ", "
                        sql = sql & AddTmpParam(ASqlCmd, inDate)
                        If ifr < fldlist.Count Then
                            sql = sql & ","
                        End If
                    Next

                    sql = sql & ");"

                    ASqlCmd.CommandText = sql
                    ASqlCmd.ExecuteNonQuery()

                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub


    '-----------------------------------------------------------------
    ' SubReports 
    '-----------------------------------------------------------------
    Private Sub SubReportAdd(ByVal ANode As XmlNode, ByRef AClv_SubRpt As CollectionVars)

        ' Reads NAME and SQLDATA from one REPORT node; a missing child leaves an empty string in
        ' its place.
        Dim ltNode As XmlNode
        Dim tmpReportName As String
        Dim tmpSqlName As String

        ' Grundwerte
        tmpReportName = ""
        tmpSqlName = ""

        ltNode = ANode.FirstChild
        While Not ltNode Is Nothing
            ' Child names are compared upper-cased, and a repeated child overwrites the earlier
            ' value.
            If ltNode.Name.ToUpper = "NAME" Then
                tmpReportName = ltNode.InnerText
            End If

            If ltNode.Name.ToUpper = "SQLDATA" Then
                tmpSqlName = ltNode.InnerText
            End If

            ltNode = ltNode.NextSibling
        End While

        ' In Clv aufnehmen
        AClv_SubRpt.Put(tmpSqlName, tmpReportName)
    End Sub

    '-----------------------------------------------------------------
    ' Vorbereitung wenn bei Starten eines Drucks noch ein Job ausgeführt 
    ' werden soll 
    '-----------------------------------------------------------------
    Private Sub Job_BeforePrintx(ByVal ATmpTable As String)


    End Sub

    '-----------------------------------------------------------------
    ' Drucke Ausgabe eines Objekts
    '-----------------------------------------------------------------
    Private Sub PrintTabView(ByRef ATableView As String,
                            ByRef ADT As DataTable)

        ' Prints the table view either from a DataTable handed in or, when none is given, from
        ' prtSql queried under the view's name; query errors are shown as MSG0042 and set
        ' bPrintError.
        Dim sqlTab As String
        Dim cmd As Object = Nothing
        Dim dat As DataSet
        Dim ErrTxt As String = "true"

        ' Without a view name nothing is printed and no error is flagged.
        If ATableView Is Nothing Then Exit Sub

        ' $PARAM5 must be set before prtSql is parsed.
        GCLV_Print.Put(Param5, "$PARAM5")


        ' A DataTable from the caller is printed as is; only a missing one triggers the query.
        If ADT Is Nothing Then
            GetTVWSql(prtSql, Param5, Nothing)
            'Variablen parsen
            sqlTab = ParseVar(prtSql, GCL_Vars)

            Try

                ' The result table is looked up under the view name used for the query.
                dat = GetDataSql(ATableView, sqlTab, cmd, Nothing, ErrTxt, Nothing)

                If Not dat Is Nothing Then
                    ADT = dat.Tables(ATableView)
                    ' Queried data always loses its primary key here, independent of bDelPrimary.
                    ADT.PrimaryKey = Nothing
                End If

            Catch ex As Exception
                ErrTxt = ex.Message & vbCrLf
                MsgBox(ex.Message)
            End Try

            ' "false" marks the case where no table came back but no error text was set, so it is
            ' still reported.
            If ADT Is Nothing Then
                If ErrTxt = "true" Then
                    ErrTxt = "false"
                End If
            End If

            If ErrTxt <> "true" Then
                bPrintError = True
                ' The error text and the parsed SQL go into _Msg1 for the message.
                GCLV_Msg.Put(ErrTxt & sqlTab, "_Msg1")
                Msg(MsgType.Info, Nothing, "MSG0042", ErrTxt, 0, Nothing, CType(-1, MessageBoxButtons), MessageBoxDefaultButton.Button1, Nothing, Nothing)
            End If
        End If

        ' Print runs only when there is data; after a reported error, ADT is Nothing.
        If Not ADT Is Nothing Then
            ' Neuer Druck und direkte Angabe des DataTables
            Print(ATableView, ADT)
        End If

    End Sub

    '--------------------------------------------------------------
    ' Anzeigeform für Druckvorschau für Reports aus ReportDocument
    '--------------------------------------------------------------
    Private Sub ShowRPD(
                        ByVal AClaSettings As CLA_PrinterSettings,
                        APreview As Object)

        '_____________________________________________________
        ' Variablen 
        '_____________________________________________________
        Dim Copiesx As Integer = 1
        ' Defaults when no printer settings exist: one copy, pages 1 to 9999.
        Dim PageVonx As Integer = 1
        Dim PageBisx As Integer = 9999
        Dim bPreviewx As Boolean
        Dim ExportFormats As ViewerExportFormats = CType(1031, ViewerExportFormats)
        Dim qtext As String = ""
        Dim PrintForm As DGForm = Nothing

        ' A permanent menu gets a new MDI child form per print, so earlier previews stay open;
        ' otherwise the previous viewer is disposed and the new one goes into FParent.
        If bPrintMenuPermanent Then
            PrintForm = New DGForm
            PrintForm.MdiParent = CType(ParentFrm, Form)
            ' Caption is Text followed by the translated word for "Preview" in the current
            ' language.
            PrintForm.Text = Text & " " & ks001.GetText(Gs_LANG, "FORM", "Preview", Nothing, Nothing, "")
            PrintForm.KeyPreview = True
            PrintForm.Show()
        Else
            If Crv IsNot Nothing Then Crv.Dispose()
        End If

        ' Erzeugen des Anzeigefensters
        Crv = New CrystalReportViewer
        If bPrintMenuPermanent Then
            Crv.Parent = PrintForm
        Else
            Crv.Parent = FParent ' Control
        End If
        Crv.Dock = DockStyle.Fill
        ' Texts and formulas are rewritten and logons applied before Refresh, so the refreshed
        ' report uses the substituted texts and the configured database.
        TranslateDocument(FRPD, GCLVars)
        LogonReport(FRPD)
        FRPD.Refresh()

        If Not AClaSettings Is Nothing Then
            Try
                ' Only LANDSCAPE and PORTRAIT (any case) change the orientation; other values, and
                ' any exception, leave the report's own setting.
                Select Case AClaSettings.Orientation.ToUpper
                    Case Is = "LANDSCAPE"
                        FRPD.PrintOptions.PaperOrientation = PaperOrientation.Landscape
                    Case Is = "PORTRAIT"
                        FRPD.PrintOptions.PaperOrientation = PaperOrientation.Portrait
                    Case Else
                End Select
            Catch ex As Exception
            End Try

            ' Printer name, copies and page range come from the stored settings whenever they
            ' exist.
            FRPD.PrintOptions.PrinterName = AClaSettings.PrinterName

            Copiesx = AClaSettings.Copies
            PageVonx = AClaSettings.PageVon
            PageBisx = AClaSettings.PageBis
        End If

        ' Without stored printer settings the defaults are used.
        If AClaSettings Is Nothing Then AClaSettings = New CLA_PrinterSettings
        bPreviewx = AClaSettings.Preview
        ' Print passes the Boolean bPreview, which is never Nothing once boxed, so that flag
        ' decides over the stored Preview setting.
        If Not APreview Is Nothing Then bPreviewx = APreview


        If bPreviewx Then

            ' ReportDocument direkt an den Viewer übergeben
            Crv.ReportSource = FRPD
            Crv.Zoom(AClaSettings.Zoom)
            Crv.ShowExportButton = AClaSettings.ShowExportButton
            Crv.ShowCloseButton = AClaSettings.ShowCloseButton
            Crv.ShowGotoPageButton = AClaSettings.ShowGotoPageButton
            Crv.ShowGroupTreeButton = AClaSettings.ShowGroupTreeButton
            Crv.ShowPageNavigateButtons = AClaSettings.ShowPageNavigateButtons
            Crv.ShowZoomButton = AClaSettings.ShowZoomButton
            Crv.ShowPrintButton = AClaSettings.ShowPrintButton
            Crv.ShowRefreshButton = AClaSettings.ShowRefreshButton
            Crv.ShowTextSearchButton = AClaSettings.ShowTextSearchButton
            Crv.AllowedExportFormats = ExportFormats
            Crv.ShowLogo = False
            Crv.ShowFirstPage()
            Crv.ToolPanelView = ToolPanelViewType.None
        Else
            ' Drucken direkt
            Try
                ' A non-empty export path turns direct output into a PDF file; its name comes from
                ' to001_GetFileNameExt with ExportFile and ExportTyp, placed under the path.
                If FclaPrintMenue.ExportPath.Length > 0 Then
                    ' Exportziel Verzeichnis prüfen
                    to001_CheckPath(FclaPrintMenue.ExportPath, True)
                    ' Exportdateityp prüfen
                    qtext = FclaPrintMenue.ExportPath & "\" &
                            to001_GetFileNameExt(FclaPrintMenue.ExportFile, FclaPrintMenue.ExportTyp)
                    FRPD.ExportToDisk(ExportFormatType.PortableDocFormat, qtext)
                Else
                    ' Prints collated copies of the page range; without settings that is one copy
                    ' of pages 1 to 9999.
                    FRPD.PrintToPrinter(Copiesx, True, PageVonx, PageBisx)
                End If
            Catch ex As Exception
                ' Direct-output errors are only logged, not shown to the user.
                MsgLog("PRINTCR ShowRPD Fehler bei Direktausgabe:" & qtext & " " & vbCrLf & ex.Message,
                           "ErrLog", CType(0, EventLogEntryType))
            Finally

                ' 3. Schritt: Reportdokument freigeben
                '---------------------------------
                FRPD.Close()
                ' After direct output the document is closed and disposed in every case, because
                ' no viewer keeps it.
                FRPD.Dispose()
            End Try

        End If

    End Sub

    '--------------------------------------------------------------------
    ' Ausgabe im ReportViewer
    '--------------------------------------------------------------------
    Private Sub ShowRPViewer(
                            ByVal AReportfile As String,
                            ByVal AClaSettings As CLA_PrinterSettings,
                            APreview As Object)

        '_____________________________________________________
        ' Variablen 
        '_____________________________________________________
        Dim bPreviewx As Boolean
        ' Shows or prints an .rdl report through a ReportViewer docked into FParent; the file is
        ' located again with CheckFile, and nothing happens when it is missing.
        Dim ret As String = ""

        ' Members are called late-bound because RV is typed as Object.
        If Not RV Is Nothing Then RV.Dispose()
        ret = CheckFile(AReportfile)
        ' CheckFile has already shown MSG0038, so the method just ends.
        If ret.Length = 0 Then Exit Sub

        ' Erzeugen des Anzeigefensters
        RV = New ReportViewer
        RV.Parent = FParent ' Control
        RV.Dock = DockStyle.Fill

        ' Without stored printer settings the defaults are used.
        If AClaSettings Is Nothing Then AClaSettings = New CLA_PrinterSettings
        ' As in ShowRPD, the Boolean passed by Print overrides the stored Preview setting.
        bPreviewx = AClaSettings.Preview
        If Not APreview Is Nothing Then bPreviewx = APreview

        If bPreviewx Then
            RV.LocalReport.ReportPath = ret
            RV.ShowBackButton = True
            RV.ShowExportButton = False
            RV.ShowDocumentMapButton = True
            RV.ShowPrintButton = True
            RV.ShowProgress = True
            RV.ShowToolBar = True
            RV.ShowZoomControl = True
            RV.ShowPageNavigationControls = True
            ' Preview shows the viewer with navigation, zoom and print, but export hidden.
            RV.Show()

        Else
            ' Drucken direkt
            RV.LocalReport.ReportPath = ret
            ' Without preview, the viewer's print dialog is opened instead of showing the report.
            RV.PrintDialog()
        End If


    End Sub

    '--------------------------------------------------------------------
    ' Ausgabe über Print Preview Dialog Element
    '--------------------------------------------------------------------
    Private Sub ShowPD()

        ' Shows FPD in a non-modal print preview dialog after pointing it at the first installed
        ' printer.
        Dim PrevDlg = New PrintPreviewDialog

        ' Setzen Default Printer
        GetDefaultPrinter(FPD)

        ' Anzeigen Preview-Dialog
        PrevDlg.Parent = FParent
        PrevDlg.ShowIcon = True
        PrevDlg.Document = FPD
        PrevDlg.Show()

    End Sub

    '--------------------------------------------------------------------
    'Einlesen des Default Printers
    '--------------------------------------------------------------------
    Private Function GetDefaultPrinter(ByRef APrintDocument As PrintDocument) As String

        ' Sets the document's printer to the first installed printer and returns an empty string;
        ' with no printers installed, the document keeps its printer.
        Dim i As Integer
        Dim strText As String = ""
        Dim hlpText As String

        For i = 0 To CInt(Me.PrinterSettings.InstalledPrinters.Count - 1)

            ' Each entry is turned into its name text, and only index 0 is applied.
            Dim v As Object = Me.PrinterSettings.InstalledPrinters(i)
            hlpText = v.ToString

            If i = 0 Then APrintDocument.PrinterSettings.PrinterName = hlpText

        Next
        Return strText

    End Function


    'Translate the database for crystal report
    Public Sub TranslateDocument(ByRef ARpd As ReportDocument,
                                 ByRef AGCL_Vars As Collection)

        ' Translates the main report first and then each sub-report found in any section;
        ' sub-reports are opened by name and reached one level deep.
        Dim CRsec As Sections = ARpd.ReportDefinition.Sections
        TranslateDocumentSub(ARpd, AGCL_Vars)
        Dim CRsecObjs As ReportObjects
        Dim Sobj As SubreportObject
        Dim SRpd As ReportDocument
        For Each CRsecx As CrystalDecisions.CrystalReports.Engine.Section In CRsec
            CRsecObjs = CRsecx.ReportObjects
            For Each CRsecobj As ReportObject In CRsecObjs
                If CRsecobj.Kind = ReportObjectKind.SubreportObject Then
                    Sobj = CType(CRsecobj, CrystalDecisions.CrystalReports.Engine.SubreportObject)
                    SRpd = Sobj.OpenSubreport(Sobj.SubreportName)
                    ' Each sub-report gets the same variable collection as the main report.
                    TranslateDocumentSub(SRpd, AGCL_Vars)
                End If
            Next CRsecobj
        Next CRsecx

    End Sub


    ''' <summary>
    ''' Replaces variables and translated texts in the report's text objects and variables in
    ''' formula fields; an exception on one object is swallowed, so the remaining objects are still
    ''' processed.
    ''' </summary>
    Private Sub TranslateDocumentSub(ByRef ARpd As ReportDocument,
                                     ByRef AGCL_Vars As Collection)

        Try
            Dim rptText As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim rptField As CrystalDecisions.CrystalReports.Engine.FieldObject
            Dim rptFormula As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition


            For il As Integer = 0 To ARpd.ReportDefinition.ReportObjects.Count - 1

                Try
                    If TypeOf ARpd.ReportDefinition.ReportObjects(il) Is CrystalDecisions.CrystalReports.Engine.TextObject Then
                        rptText = CType(ARpd.ReportDefinition.ReportObjects(il), CrystalDecisions.CrystalReports.Engine.TextObject)
                        ' Variables are resolved, the result is looked up as a key in the "TABLE"
                        ' texts of the current language, and the outcome is parsed again, so a
                        ' translation may itself contain $-variables.
                        rptText.Text = ParseVar(rptText.Text, AGCL_Vars)
                        rptText.Text = ks001.GetText(Gs_LANG, "TABLE", rptText.Text, Nothing, Nothing, "")
                        rptText.Text = ParseVar(rptText.Text, AGCL_Vars)

                    End If

                    If TypeOf ARpd.ReportDefinition.ReportObjects(il) Is CrystalDecisions.CrystalReports.Engine.FieldObject Then


                        rptField = CType(ARpd.ReportDefinition.ReportObjects(il),
                                         CrystalDecisions.CrystalReports.Engine.FieldObject)

                        ' Only field objects backed by a formula are changed; their formula text
                        ' is parsed for variables but not translated.
                        If TypeOf rptField.DataSource Is CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition Then


                            rptFormula = CType(rptField.DataSource, FormulaFieldDefinition)
                            rptFormula.Text = ParseVar(rptFormula.Text, AGCL_Vars)
                        End If

                    End If

                Catch ex As Exception

                End Try

            Next il

        Catch ex As Exception
            ' Reached only when reading the object list itself fails.
            MsgBox("Fehler in >ks800_TranslateDocument< !" & vbCr & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Returns the named report object when it is a text object, otherwise Nothing.
    ''' </summary>
    Public Function GetTextObject(
                    ByRef RptDoc As ReportDocument,
                    ByVal RptObjName As String) As CrystalDecisions.CrystalReports.Engine.TextObject


        If TypeOf RptDoc.ReportDefinition.ReportObjects(RptObjName) Is CrystalDecisions.CrystalReports.Engine.TextObject Then

            Dim tx As CrystalDecisions.CrystalReports.Engine.TextObject
            tx = CType(RptDoc.ReportDefinition.ReportObjects(RptObjName), CrystalDecisions.CrystalReports.Engine.TextObject)

            Return tx

        Else
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Returns the named report object when it is a picture object, otherwise Nothing.
    ''' </summary>
    Public Function GetPictureObject(
                            ByRef RptDoc As ReportDocument,
                            ByVal RptObjName As String) As CrystalDecisions.CrystalReports.Engine.PictureObject

        ' Picture
        Dim tx As CrystalDecisions.CrystalReports.Engine.PictureObject = Nothing

        If TypeOf RptDoc.ReportDefinition.ReportObjects(RptObjName) Is CrystalDecisions.CrystalReports.Engine.PictureObject Then
            tx = CType(RptDoc.ReportDefinition.ReportObjects(RptObjName), CrystalDecisions.CrystalReports.Engine.PictureObject)
        End If

        Return tx


    End Function

    '------------------------------------------------------------
    ' Laden Foto
    '------------------------------------------------------------
    Public Sub LoadPictureFromFile(ByRef ARptDoc As ReportDocument)

        ' Reads the T910_foto value of every row of the document; a row whose value cannot be read
        ' as a string shows the error and the loop goes on.
        Dim rtab As CrystalDecisions.CrystalReports.Engine.Table
        Dim i As Integer
        Dim row As CrystalDecisions.ReportAppServer.CrystalReportDataRowView
        Dim picStr As String = ""


        ' Testen , ob Fotos in Report vorhanden
        '---------------------------------------
        For i = 0 To ARptDoc.Rows.Count - 1
            row = ARptDoc.Rows(i)
            Try
                picStr = CStr(row.Item("T910_foto"))
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Next

        For Each rtab In ARptDoc.Database.Tables
            ' testen , ob Fotos im Report vorkommen
            If rtab.Fields("T910_foto").Name.Length > 0 Then
            End If
        Next

    End Sub

    '**************************************************************
    ' LogonReport
    ' 
    '**************************************************************
    Public Sub LogonReport(ByRef ARptDoc As ReportDocument)
        ' The main report's tables are set first, then those of its sub-reports.
        LogonRpt(ARptDoc)

        LogonSubRpt(ARptDoc)
    End Sub


    '**************************************************************
    ' LogonReport
    '**************************************************************
    Public Sub LogonRpt(ByRef ARptDoc As ReportDocument)
        ' Points every non-XML table of the report at the database described by the global
        ' variables DBSERVER, DBDATASRC, DBNAME, DBIS, DBUSER and DBPW.
        Dim rtab As Table
        Dim Logoninfo As TableLogOnInfo
        Dim ConInfo As New ConnectionInfo
        Dim Dbuser As String = ""
        Dim Dbpw As String = ""
        Dim DbType As String = ""


        Dim DBSERVER As String = GCLV_Global.GetValue("DBSERVER")
        Dim DBDATASRC As String = GCLV_Global.GetValue("DBDATASRC")
        Dim DBNAME As String = GCLV_Global.GetValue("DBNAME")
        Dim DBIS As String = GCLV_Global.GetValue("DBIS")

        Dbuser = Trim(GCLV_Global.GetValue("DBUSER"))
        Dbpw = Trim(GCLV_Global.GetValue("DBPW"))


        ConInfo.AllowCustomConnection = True

        ' "TRUE" in any case selects integrated security; otherwise user and password are set only
        ' when they are non-empty after trimming.
        If DBIS.ToUpper = "TRUE" Then
            ConInfo.IntegratedSecurity = True
        Else
            ConInfo.IntegratedSecurity = False
            If Dbuser.Length > 0 Then ConInfo.UserID = Dbuser
            If Dbpw.Length > 0 Then ConInfo.Password = Dbpw
        End If

        ' A data source name is appended as an instance, giving "server\instance"; without one,
        ' the plain server name is used.
        If DBDATASRC.Length > 0 Then
            ConInfo.ServerName = DBSERVER & "\" & DBDATASRC
        Else
            ConInfo.ServerName = DBSERVER
        End If
        ConInfo.DatabaseName = DBNAME

        For Each rtab In ARptDoc.Database.Tables
            Logoninfo = CType(rtab.LogOnInfo.Clone, TableLogOnInfo)
            ' The database type is read from a clone of the table's logon info, so this lookup
            ' leaves the table itself unchanged.
            DbType = Logoninfo.ConnectionInfo.Attributes.Collection.LookupNameValuePair("QE_DatabaseType").Value.ToString

            ' XML-based tables are skipped, so reports fed from XML files or ADO.NET data keep
            ' their own source.
            Select Case DbType.ToUpper
                Case "XML", "ADO.NET (XML)"

                Case Else
                    ' Siehe auch: ks800_PrintCR
                    Logoninfo = rtab.LogOnInfo
                    Logoninfo.ConnectionInfo.AllowCustomConnection = True
                    Logoninfo.ConnectionInfo.IntegratedSecurity = True
                    ConInfo.Type = ConnectionInfoType.CRQE
                    ' The same ConInfo object is assigned to every non-XML table, so all of them
                    ' share server, database and credentials.
                    Logoninfo.ConnectionInfo = ConInfo
                    rtab.ApplyLogOnInfo(Logoninfo)

            End Select
        Next


    End Sub

    Private Sub LogonRptISTruex(ByRef ARptDoc As ReportDocument)

        ' Takes server, database and credentials from the open connection's connection string and
        ' applies them to every non-XML data source connection of the report, with integrated
        ' security when the string uses it.
        Dim Cb As New SqlConnectionStringBuilder(SysVar.DBCon.ConnectionString)
        Dim DBTyp As String = ""

        ' Setzen der Credentials und Parameter für ein Script an die Datenbank
        For Each ConnInfo As CrystalDecisions.CrystalReports.Engine.InternalConnectionInfo In ARptDoc.DataSourceConnections
            DBTyp = ConnInfo.Attributes.Collection.LookupNameValuePair("QE_DatabaseType").Value.ToString

            Select Case DBTyp
                Case "XML"
                    ' Ist ein XML Report
                Case Else
                    If Cb.IntegratedSecurity Then
                        ConnInfo.SetConnection(Cb.DataSource, Cb.InitialCatalog, True)
                    Else
                        ConnInfo.SetConnection(Cb.DataSource, Cb.InitialCatalog, Cb.UserID, Cb.Password)
                        ConnInfo.IntegratedSecurity = False
                    End If
            End Select
        Next

    End Sub


    '**************************************************************
    ' LogonReport für alle Subreports
    '**************************************************************
    Public Sub LogonSubRpt(ByRef ARptDoc As ReportDocument)
        ' Applies LogonRpt to every sub-report in any section; sub-reports nested inside
        ' sub-reports are not visited.
        Dim CRsec As Sections = ARptDoc.ReportDefinition.Sections

        ' Laden des Controls vom Typ SubReportObject 
        Dim CRsecObjs As ReportObjects
        Dim Sobj As SubreportObject
        Dim SRpd As ReportDocument

        For Each CRsecx As CrystalDecisions.CrystalReports.Engine.Section In CRsec

            CRsecObjs = CRsecx.ReportObjects
            ' Durchlaufen der ReportObjekte
            For Each CRsecobj As ReportObject In CRsecObjs
                If CRsecobj.Kind = ReportObjectKind.SubreportObject Then
                    Sobj = CType(CRsecobj, SubreportObject)
                    SRpd = Sobj.OpenSubreport(Sobj.SubreportName)
                    LogonRpt(SRpd)
                End If
            Next CRsecobj


        Next CRsecx

    End Sub


    '**************************************************************
    ' GetSubRpt
    ' 
    '**************************************************************
    Public Function GetSubRpt(ByRef ARptName As String, ByRef ARptDoc As ReportDocument) As ReportDocument
        ' Returns the first sub-report whose Name equals ARptName exactly (case-sensitive), or
        ' Nothing when none matches; each sub-report is opened while searching.
        Dim CRsec As Sections = ARptDoc.ReportDefinition.Sections
        Dim SRpd As ReportDocument = Nothing
        ' Laden des Controls vom Typ SubReportObject 
        Dim CRsecObjs As ReportObjects
        Dim Sobj As SubreportObject

        For Each CRsecx As CrystalDecisions.CrystalReports.Engine.Section In CRsec

            CRsecObjs = CRsecx.ReportObjects
            ' Durchlaufen der ReportObjekte
            For Each CRsecobj As ReportObject In CRsecObjs
                If CRsecobj.Kind = ReportObjectKind.SubreportObject Then
                    Sobj = CType(CRsecobj, SubreportObject)
                    SRpd = Sobj.OpenSubreport(Sobj.SubreportName)
                    If SRpd.Name = ARptName Then
                        GetSubRpt = SRpd
                        Exit Function
                    End If
                End If
            Next CRsecobj


        Next CRsecx

    End Function

End Class
