Imports Npgsql
Imports SBSTools
Imports SBSTools.SysVar
Imports ks800_Print

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What a host does before printing, plus the test's own rows, report files and dialog closer.</summary>
Public Module TestEnv
    ''' <summary>
    ''' Every folder the tests create lives under this temporary root.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ks800tests")

    Public Sub Start()
        ' The connection is opened once and kept for all tests; KS800_DB, if set, replaces the
        ' local default connection string.
        If DBCon Is Nothing Then
            DBCon = New NpgsqlConnection(If(Environment.GetEnvironmentVariable("KS800_DB"),
                                            "Host=localhost;Database=ks800;Username=ks800;Password=ks800"))
            DBCon.Open()
        End If
        Titles.Clear()
        ' A Windows Forms timer ticks through the message loop, which a modal dialog keeps
        ' running, so every 50 ms CloseDialogs can close a message box the code under test opened.
        Closer = New Timer With {.Interval = 50}
        AddHandler Closer.Tick, AddressOf CloseDialogs
        Closer.Start()
        ' The tester belongs to group TGRP, under which Config stores print configurations; P030
        ' printer rows are dropped so no test inherits another's settings.
        G_User.UserId = "tester"
        Gs_REPORTPATH = Folder("reports")
        Gs_REPORTPATHCUST = ""
        Gs_REPORTDATAPATH = Folder("data")
        Exec("DELETE FROM S001 WHERE S001_UserId = @p0", "tester")
        Exec("INSERT INTO S001 (S001_UserId, S001_Group) VALUES (@p0, 'TGRP')", "tester")
        Exec("DELETE FROM P030 WHERE P030_UserId = @p0", "tester")
        ' t_ord is refilled with rows 1 to 3 for every test, and S998 gives TstTitle the German
        ' text Testtitel $FOMID.
        Exec("CREATE TABLE IF NOT EXISTS t_ord (nr integer PRIMARY KEY, name text)")
        Exec("DELETE FROM t_ord")
        Exec("DELETE FROM S998 WHERE S998_Key = 'TstTitle'")
        Exec("INSERT INTO S998 (S998_Lang, S998_Type, S998_Key, S998_Text) VALUES ('DE', 'TABLE', 'TstTitle', 'Testtitel $FOMID')")
        Exec("INSERT INTO t_ord VALUES (1, 'Alpha'), (2, 'Beta'), (3, 'Gamma')")
    End Sub

    ''' <summary>
    ''' Earlier content is deleted, so each test starts with an empty folder; the trailing separator
    ''' lets callers append a file name directly.
    ''' </summary>
    Public Function Folder(name As String) As String
        Dim p As String = Path.Combine(Root, name)
        If Directory.Exists(p) Then Directory.Delete(p, True)
        Directory.CreateDirectory(p)
        Return p & Path.DirectorySeparatorChar
    End Function

    Public Sub Exec(sql As String, ParamArray values() As Object)
        Using cmd = DBCon.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim p = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = values(i)
                cmd.Parameters.Add(p)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(sql As String) As DataTable
        Return ks000.GetDataSql("Q", sql, Nothing, Nothing, "", Nothing).Tables("Q")
    End Function

    ''' <summary>A print configuration of the tester's group; xml is the content of root.</summary>
    Public Sub Config(name As String, xml As String)
        ' Deleting first lets a name be redefined without a duplicate row.
        Exec("DELETE FROM S997 WHERE S997_Group = 'TGRP' AND S997_Name = @p0", name)
        Exec("INSERT INTO S997 (S997_Group, S997_ApplKz, S997_Name, S997_Type, S997_Xml) VALUES ('TGRP', 'DG1K800', @p0, 'PRINT', @p1)",
             name, "<root>" & xml & "</root>")
    End Sub

    ''' <summary>A report file of the Crystal stand-in's format; body holds its sections and tables.</summary>
    Public Sub Report(file As String, body As String, Optional folder As String = Nothing)
        ' Without a folder the file goes to Gs_REPORTPATH as it stands at the call, the standard
        ' report folder.
        IO.File.WriteAllText(If(folder, Gs_REPORTPATH) & file, "<Report>" & body & "</Report>")
    End Sub

    Public Function Sec(ParamArray items() As String) As String
        Return "<Section name=""S"">" & String.Join("", items) & "</Section>"
    End Function

    Public Function Txt(name As String, text As String) As String
        Return "<Text name=""" & name & """>" & text & "</Text>"
    End Function

    Public Function Service(name As String, panel As Panel) As PrintService
        ' The service is returned whether or not ReadConfig found the configuration.
        Dim ps As New PrintService With {.GCLVars = GCL_Vars, .ParentFrm = New Form, .FParent = panel}
        ps.ReadConfig(name)
        Return ps
    End Function

    Public Function Table(ParamArray rows()() As Object) As DataTable
        ' The table sits in a DataSet, so a test can detach it; each row gives nr and then name.
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("T")
        dt.Columns.Add("nr", GetType(Integer))
        dt.Columns.Add("name")
        For Each r In rows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    ''' <summary>The text the viewer placed on the panel shows.</summary>
    Public Function Shown(panel As Control) As String
        ' The first control is the viewer and its first child the stub's text box; this also fits
        ' a DGForm whose first control is the viewer.
        Return panel.Controls(0).Controls(0).Text
    End Function

    Public Function Spool(printer As String) As String
        Return Path.Combine(Path.GetTempPath(), "ks800spool_" & printer & ".txt")
    End Function

    ''' <summary>The last message that Msg logged.</summary>
    Public Function LastMsg() As String
        Dim s As String = File.ReadAllText(Path.Combine(Path.GetTempPath(), "Msg.log"))
        Return s.Substring(s.LastIndexOf("MSG0")).TrimEnd()
    End Function

    Private ReadOnly Titles As New List(Of String)
    Private Closer As Timer

    ''' <summary>Closes each modal dialog while a test runs, so a message box never blocks it.</summary>
    Private Sub CloseDialogs(sender As Object, e As EventArgs)
        ' OpenForms is copied first because closing a form changes it during the loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal Then Titles.Add(f.Text) : f.Close()
        Next
    End Sub

    ''' <summary>Runs the action and returns the titles of the dialogs it opened.</summary>
    Public Function Dialogs(action As Action) As List(Of String)
        ' Clearing before and after keeps this action's dialogs apart from those Finish checks.
        Titles.Clear()
        action()
        Dim seen = Titles.ToList()
        Titles.Clear()
        Return seen
    End Function

    ''' <summary>Ends a test: a dialog that no test step expected fails it.</summary>
    Public Sub Finish()
        ' Any title still listed came from a dialog outside Dialogs, which fails the test.
        Closer.Dispose()
        Assert.Empty(Titles)
    End Sub
End Module
