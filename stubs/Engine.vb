' Stand-in for CrystalDecisions.CrystalReports.Engine (Crystal Reports): loads a plain XML report file, holds the data
' source and renders one plain text used by ExportToDisk, PrintToPrinter and the viewer.
' Report file: root element (Report) with Section and Table children. In a Section, in file order: <Text name=..>text</Text>,
' <Formula name=..>formula text</Formula> (a FieldObject with a FormulaFieldDefinition), <Picture name=../>,
' <Subreport name="Pos.rpt"> holding its own Section and Table elements. <Table name=.. type=..> (type answers
' "QE_DatabaseType") with <Field name=../> children.
' Rendering: texts and formula texts in file order; with a data source its column names and one line per row, joined
' by " | "; then per subreport "--- " & name and its rendering. Printing appends to %TEMP%/ks800spool_<printer>.txt.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportAppServer

Friend Module Spool
    ' Appends a header line and the body to the spool file of the printer.
    Friend Sub Add(printer As String, header As String, body As String)
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "ks800spool_" & printer & ".txt"), header & vbCrLf & body & vbCrLf)
    End Sub
End Module

Namespace CrystalDecisions.ReportAppServer
    Public Class CrystalReportDataRowView
        Private ReadOnly R As DataRow
        Friend Sub New(r As DataRow)
            Me.R = r
        End Sub
        Default Public ReadOnly Property Item(column As String) As Object
            Get
                Return R(column)
            End Get
        End Property
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ItemList(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly L As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return L(index)
            End Get
        End Property
        Private Function GetEnum() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return L.GetEnumerator()
        End Function
        Private Function GetEnum1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class ReportObjects
        Inherits ItemList(Of ReportObject)
        ' Nothing for an unknown name.
        Default Public Overloads ReadOnly Property Item(name As String) As ReportObject
            Get
                Return L.Find(Function(o) String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class Sections
        Inherits ItemList(Of Section)
    End Class

    Public Class Section
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Sections
        ' The objects of all sections of this document.
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class ReportObject
        Public ReadOnly Property Name As String
        Public ReadOnly Property Kind As ReportObjectKind
        Friend Sub New(name As String, kind As ReportObjectKind)
            Me.Name = name : Me.Kind = kind
        End Sub
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String
        Friend Sub New(name As String, text As String)
            MyBase.New(name, ReportObjectKind.TextObject)
            Me.Text = text
        End Sub
    End Class

    Public Class FormulaFieldDefinition
        Public Property Text As String
    End Class

    Public Class FieldObject
        Inherits ReportObject
        Public ReadOnly Property DataSource As FormulaFieldDefinition
        Friend Sub New(name As String, formula As String)
            MyBase.New(name, ReportObjectKind.FieldObject)
            DataSource = New FormulaFieldDefinition With {.Text = formula}
        End Sub
    End Class

    Public Class PictureObject
        Inherits ReportObject
        Friend Sub New(name As String)
            MyBase.New(name, ReportObjectKind.PictureObject)
        End Sub
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Private ReadOnly Owner As ReportDocument
        Public ReadOnly Property SubreportName As String
        Friend Sub New(name As String, owner As ReportDocument)
            MyBase.New(name, ReportObjectKind.SubreportObject)
            SubreportName = name : Me.Owner = owner
        End Sub
        ' The owner's Subreports entry of that name, Nothing when it has none.
        Public Function OpenSubreport(name As String) As ReportDocument
            Return Owner.Subreports.L.Find(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DatabaseField
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DatabaseFields
        Inherits ItemList(Of DatabaseField)
        ' Nothing for a field the table lacks.
        Default Public Overloads ReadOnly Property Item(name As String) As DatabaseField
            Get
                Return L.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class Table
        Private ReadOnly DbType As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property LogOnInfo As New TableLogOnInfo
        Public ReadOnly Property Fields As New DatabaseFields
        Friend Sub New(name As String, type As String)
            Me.Name = name : DbType = type
            SetType()
        End Sub
        Private Sub SetType()
            _LogOnInfo.ConnectionInfo.Attributes.Collection.D("QE_DatabaseType") = DbType
        End Sub
        ' Keeps a copy of the info; the table's database type stays in its attributes.
        Public Sub ApplyLogOnInfo(info As TableLogOnInfo)
            _LogOnInfo = info.Clone()
            SetType()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New ItemList(Of Table)
    End Class

    ' The connection of one table.
    Public Class InternalConnectionInfo
        Private ReadOnly C As ConnectionInfo
        Friend Sub New(t As Table)
            C = t.LogOnInfo.ConnectionInfo
        End Sub
        Public ReadOnly Property Attributes As ConnectionAttributes
            Get
                Return C.Attributes
            End Get
        End Property
        Public Property IntegratedSecurity As Boolean
            Get
                Return C.IntegratedSecurity
            End Get
            Set(v As Boolean)
                C.IntegratedSecurity = v
            End Set
        End Property
        Public Sub SetConnection(server As String, database As String, integratedSecurity As Boolean)
            C.ServerName = server : C.DatabaseName = database : C.IntegratedSecurity = integratedSecurity
        End Sub
        Public Sub SetConnection(server As String, database As String, user As String, password As String)
            C.ServerName = server : C.DatabaseName = database : C.UserID = user : C.Password = password
        End Sub
    End Class

    Public Class PrintOptions
        Public Property PaperOrientation As PaperOrientation
        Public Property PrinterName As String = ""
    End Class

    Public Class ReportDocument
        Implements IDisposable
        Private FName As String = ""
        Private Data As DataTable
        Public ReadOnly Property Name As String = ""
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Subreports As New ItemList(Of ReportDocument)
        Public ReadOnly Property PrintOptions As New PrintOptions

        ' Setting it loads the report file; a file that can't be read or parsed throws.
        Public Property FileName As String
            Get
                Return FName
            End Get
            Set(v As String)
                Dim x = XDocument.Load(v).Root
                _ReportDefinition = New ReportDefinition : _Database = New Database : _Subreports = New ItemList(Of ReportDocument)
                Data = Nothing : FName = v : _Name = Path.GetFileName(v)
                Load(x)
            End Set
        End Property

        Private Sub Load(x As XElement)
            For Each e In x.Elements
                If e.Name.LocalName = "Table" Then
                    Dim t As New Table(e.@name, e.@type)
                    For Each f In e.<Field> : t.Fields.L.Add(New DatabaseField(f.@name)) : Next
                    _Database.Tables.L.Add(t)
                ElseIf e.Name.LocalName = "Section" Then
                    Dim s As New Section
                    For Each o In e.Elements
                        Dim r As ReportObject
                        Select Case o.Name.LocalName
                            Case "Text" : r = New TextObject(o.@name, o.Value)
                            Case "Formula" : r = New FieldObject(o.@name, o.Value)
                            Case "Picture" : r = New PictureObject(o.@name)
                            Case "Subreport"
                                Dim d As New ReportDocument With {._Name = o.@name}
                                d.Load(o)
                                _Subreports.L.Add(d)
                                r = New SubreportObject(o.@name, Me)
                            Case Else : Continue For
                        End Select
                        s.ReportObjects.L.Add(r) : _ReportDefinition.ReportObjects.L.Add(r)
                    Next
                    _ReportDefinition.Sections.L.Add(s)
                End If
            Next
        End Sub

        Public Sub SetDataSource(dataTable As DataTable)
            Data = dataTable
        End Sub

        ' The rows of the data source.
        Public ReadOnly Property Rows As ItemList(Of CrystalReportDataRowView)
            Get
                Dim r As New ItemList(Of CrystalReportDataRowView)
                If Data IsNot Nothing Then
                    For Each d As DataRow In Data.Rows : r.L.Add(New CrystalReportDataRowView(d)) : Next
                End If
                Return r
            End Get
        End Property

        ' One per table of this document.
        Public ReadOnly Property DataSourceConnections As ItemList(Of InternalConnectionInfo)
            Get
                Dim r As New ItemList(Of InternalConnectionInfo)
                For Each t In _Database.Tables : r.L.Add(New InternalConnectionInfo(t)) : Next
                Return r
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub; the real Refresh reloads the report's data.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Friend Function Lines() As List(Of String)
            Dim r As New List(Of String)
            For Each o In _ReportDefinition.ReportObjects
                If TypeOf o Is TextObject Then r.Add(CType(o, TextObject).Text)
                If TypeOf o Is FieldObject Then r.Add(CType(o, FieldObject).DataSource.Text)
            Next
            If Data IsNot Nothing Then
                r.Add(String.Join(" | ", Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each d As DataRow In Data.Rows
                    r.Add(String.Join(" | ", d.ItemArray.Select(Function(v) Convert.ToString(v))))
                Next
            End If
            For Each s In _Subreports
                r.Add("--- " & s.Name) : r.AddRange(s.Lines())
            Next
            Return r
        End Function

        Friend Function Render() As String
            Return String.Join(vbCrLf, Lines())
        End Function

        ' Writes the rendering (UTF-8); the format is not rendered.
        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            ' The real ExportToDisk writes the file in the given format, such as PDF.
            File.WriteAllText(fileName, Render())
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Dim p = If(String.IsNullOrEmpty(PrintOptions.PrinterName), "Default", PrintOptions.PrinterName)
            ' collated is ignored and the page numbers only go into the header line, whereas the
            ' real method prints the copies and only the given page range on the printer.
            Spool.Add(p, "PRINTER " & p & " COPIES " & nCopies & " PAGES " & startPageN & "-" & endPageN &
                      " ORIENTATION " & PrintOptions.PaperOrientation.ToString(), Render())
        End Sub

        ' Releases the data source of the document and its subreports; harmless more than once.
        Public Sub Close()
            Data = Nothing
            For Each s In _Subreports : s.Close() : Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
