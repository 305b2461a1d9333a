' Stand-in for the Crystal Reports runtime (CrystalDecisions.CrystalReports.Engine), which no registry serves here and
' which is a native Windows report engine. It reads a plain XML report definition from the .rpt/.rptr file:
'   <REPORT PAGES="3"><TABLE NAME="Orders" SERVER="Old" DATABASE="Sales"/>
'     <PARAMETER NAME="Year" TYPE="6" KIND="0" MULTI="False"/><SUBREPORT NAME="Lines"><TABLE .../></SUBREPORT></REPORT>
' and renders or exports a plain text of what the page applied to it. Only what src/Default.aspx.vb uses; the README
' names it.

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Load parses the definition once into a Database of tables, a DataDefinition of parameters
    ''' and one Section whose SubreportObjects each wrap a nested ReportDocument read the same way.
    ''' Rendered, which throws before Load, turns that state and whatever logons, formula and
    ''' parameter values were applied into the text that both exports and the viewer show.
    ''' </summary>
    Public Class ReportDocument
        Friend ReportName As String
        Friend Pages As Integer
        Private _database As Database
        Private _definition As ReportDefinition
        Private _data As DataDefinition

        Public Property RecordSelectionFormula As String = ""

        ''' <summary>
        ''' The method argument is ignored here, whereas the real OpenReportByTempCopy opens a
        ''' temporary copy of the file.
        ''' </summary>
        Public Sub Load(ByVal filename As String, ByVal method As OpenReportMethod)
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            Try
                ' By path, as the engine opens a report file: no URI unescaping of the name.
                Using stream As IO.Stream = IO.File.OpenRead(filename)
                    doc.Load(stream)
                End Using
            Catch ex As Exception
                Throw New Exception("Load report failed: " & ex.Message, ex)
            End Try
            Read(IO.Path.GetFileNameWithoutExtension(filename.Replace("\", "/")), doc.DocumentElement)
        End Sub

        Private Sub Read(ByVal name As String, ByVal node As XmlElement)
            ReportName = name
            Pages = Math.Max(1, CInt(Val(node.GetAttribute("PAGES"))))
            _database = New Database
            For Each t As XmlElement In node.SelectNodes("TABLE")
                _database.Tables.Add(New Table(t.GetAttribute("NAME"), t.GetAttribute("SERVER"), t.GetAttribute("DATABASE")))
            Next
            _data = New DataDefinition
            For Each p As XmlElement In node.SelectNodes("PARAMETER")
                _data.ParameterFields.Add(New ParameterFieldDefinition(p.GetAttribute("NAME"), CInt(Val(p.GetAttribute("TYPE"))),
                                                                       CInt(Val(p.GetAttribute("KIND"))), p.GetAttribute("MULTI") = "True"))
            Next
            Dim section As New Section
            For Each s As XmlElement In node.SelectNodes("SUBREPORT")
                Dim subreport As New ReportDocument
                subreport.Read(s.GetAttribute("NAME"), s)
                section.ReportObjects.Add(New SubreportObject(subreport))
            Next
            _definition = New ReportDefinition
            _definition.Sections.Add(section)
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property ReportDefinition As ReportDefinition
            Get
                Return _definition
            End Get
        End Property

        Public ReadOnly Property DataDefinition As DataDefinition
            Get
                Return _data
            End Get
        End Property

        ' The engine's files and caches are not held open here, so a closed report still renders when it is bound again.
        Public Sub Close()
        End Sub

        ''' <summary>
        ''' Empty in this stub, unlike the real ReportDocument, whose Dispose releases the loaded
        ''' report.
        ''' </summary>
        Public Sub Dispose()
        End Sub

        Friend Function Rendered() As String
            If _database Is Nothing Then Throw New InvalidOperationException("The report is not loaded.")
            Dim s As New System.Text.StringBuilder
            s.AppendLine("Report " & ReportName & ", " & Pages & " page(s)")
            If RecordSelectionFormula <> "" Then s.AppendLine("Selection formula: " & RecordSelectionFormula)
            AppendTables(s, "")
            For Each o As SubreportObject In _definition.Sections(0).ReportObjects
                s.AppendLine("Subreport " & o.Name)
                o.OpenSubreport(o.SubreportName).AppendTables(s, "  ")
            Next
            For Each p As ParameterFieldDefinition In _data.ParameterFields
                s.AppendLine("Parameter " & p.Name & ": " & String.Join(" | ", p.CurrentValues.Select(Function(v) v.Text())))
            Next
            Return s.ToString()
        End Function

        Private Sub AppendTables(ByVal s As System.Text.StringBuilder, ByVal indent As String)
            For Each t As Table In _database.Tables
                Dim c As ConnectionInfo = t.LogOnInfo.ConnectionInfo
                s.AppendLine(indent & "Table " & t.Location & ": server " & c.ServerName & ", database " & c.DatabaseName &
                             ", user " & c.UserID & ", integrated security " & c.IntegratedSecurity)
            Next
        End Sub

        ''' <summary>
        ''' formatType is ignored: every format gets the same plain text, where the real engine
        ''' writes the chosen format.
        ''' </summary>
        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal fileName As String)
            IO.File.WriteAllText(fileName, Rendered())
        End Sub

        Public Sub ExportToHttpResponse(ByVal formatType As ExportFormatType, ByVal response As HttpResponse,
                                        ByVal asAttachment As Boolean, ByVal attachmentName As String)
            ' The body is that text for every format; only the extension in the header follows
            ' formatType.
            Dim body As String = Rendered()
            Dim extensions() As String = {"pdf", "rtf", "xls", "xls", "rtf", "doc", "rpt", "xlsx", "rptr"}
            response.ClearContent()
            response.AddHeader("Content-Disposition", If(asAttachment, "attachment", "inline") &
                               "; filename=""" & attachmentName & "." & extensions(formatType) & """")
            response.Write(body)
            response.Flush()
            response.Close()
            response.End()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables

        Public Sub Dispose()
        End Sub
    End Class

    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Table
        Private _logOnInfo As New TableLogOnInfo

        Friend Sub New(ByVal name As String, ByVal server As String, ByVal database As String)
            Location = name
            _logOnInfo.ConnectionInfo.ServerName = server
            _logOnInfo.ConnectionInfo.DatabaseName = database
        End Sub

        Public Property Location As String

        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Return _logOnInfo
            End Get
        End Property

        Public Sub ApplyLogOnInfo(ByVal logOnInfo As TableLogOnInfo)
            _logOnInfo = logOnInfo
        End Sub
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Sections
    End Class

    Public Class Sections
        Inherits List(Of Section)
    End Class

    Public Class Section
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class ReportObjects
        Inherits List(Of ReportObject)
    End Class

    Public MustInherit Class ReportObject
        Public MustOverride ReadOnly Property Kind As ReportObjectKind
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Private ReadOnly _subreport As ReportDocument

        Friend Sub New(ByVal subreport As ReportDocument)
            _subreport = subreport
        End Sub

        Public Overrides ReadOnly Property Kind As ReportObjectKind
            Get
                Return ReportObjectKind.SubreportObject
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _subreport.ReportName
            End Get
        End Property

        Public ReadOnly Property SubreportName As String
            Get
                Return _subreport.ReportName
            End Get
        End Property

        ' The main report keeps its subreport, so the logons applied to what this returns stay with the report.
        Public Function OpenSubreport(ByVal subreportName As String) As ReportDocument
            ' subreportName is ignored, unlike the real OpenSubreport, which picks the subreport
            ' by that name.
            Return _subreport
        End Function
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New ParameterFieldDefinitions
    End Class

    Public Class ParameterFieldDefinitions
        Inherits List(Of ParameterFieldDefinition)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As ParameterFieldDefinition
            Get
                Return Find(Function(p) p.Name = name)
            End Get
        End Property
    End Class

    Public Class ParameterFieldDefinition
        Friend Sub New(ByVal name As String, ByVal valueType As Integer, ByVal kind As Integer, ByVal multi As Boolean)
            Me.Name = name
            Me.ValueType = valueType
            DiscreteOrRangeKind = kind
            EnableAllowMultipleValue = multi
        End Sub

        Public ReadOnly Property Name As String
        ' 6 number, 7 currency, 8 boolean, 9 date, 10 time, 11 string, 15 date-time, as in the definition file
        Public ReadOnly Property ValueType As Integer
        ' 0 discrete, 1 range
        Public ReadOnly Property DiscreteOrRangeKind As Integer
        Public ReadOnly Property EnableAllowMultipleValue As Boolean
        Friend Property CurrentValues As New List(Of ParameterValue)

        Public Sub ApplyCurrentValues(ByVal values As ParameterValues)
            CurrentValues = New List(Of ParameterValue)(values)
        End Sub
    End Class

End Namespace
