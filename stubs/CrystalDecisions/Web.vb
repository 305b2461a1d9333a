' Stand-in for the Crystal Reports web viewer (CrystalDecisions.Web), which draws reports with the native engine. It
' renders, inside its style, size and border, the toolbar that its settings enable, the page and zoom shown, and the
' plain text of its ReportSource; its zoom list posts the page back and raises ViewZoom. Only what src/Default.aspx.vb
' uses; the README names it.

Namespace CrystalDecisions.Web

    ''' <summary>
    ''' Zoom, ShowNthPage and ShowLastPage only set fields that start again at 100%, page 1 and
    ''' not-last on each request, and ShowLastPage holds until the next ShowNthPage. The page line
    ''' and report text appear only when ReportSource is a loaded ReportDocument, with the page
    ''' clamped to 1 through its page count, so ShowNthPage(5) on a three-page report shows page 3.
    ''' </summary>
    Public Enum ToolPanelViewType
        None
        GroupTree
        ParameterPanel
    End Enum

    Public Enum PrintMode
        Pdf
        ActiveX
    End Enum

    Public Class ZoomEventArgs
        Inherits EventArgs

        Public Sub New(ByVal newZoomFactor As Integer)
            Me.NewZoomFactor = newZoomFactor
        End Sub

        Public ReadOnly Property NewZoomFactor As Integer
    End Class

    Public Class CrystalReportViewer
        Inherits WebControl
        Implements IPostBackEventHandler

        Private Shared ReadOnly ZoomFactors() As Integer = {25, 50, 75, 100, 125, 150, 200, 300, 400}
        Private _zoom As Integer = 100
        Private _page As Integer = 1
        Private _lastPage As Boolean

        Public Event ViewZoom(ByVal source As Object, ByVal e As ZoomEventArgs)

        Public Property ReportSource As Object
        Public Property ToolPanelWidth As Integer
        Public Property ToolPanelView As ToolPanelViewType
        Public Property PrintMode As PrintMode
        ''' <summary>
        ''' Stored but never drawn here, while the real viewer uses it to size itself to the report
        ''' page.
        ''' </summary>
        Public Property BestFitPage As Boolean
        Public Property PDFOneClickPrinting As Boolean
        Public ReadOnly Property GroupTreeStyle As New Style
        Public Property HasExportButton As Boolean = True
        Public Property HasPrintButton As Boolean = True
        Public Property HasRefreshButton As Boolean = True
        Public Property HasToggleGroupTreeButton As Boolean = True
        Public Property HasToggleParameterPanelButton As Boolean = True
        Public Property HasSearchButton As Boolean = True
        Public Property HasZoomFactorList As Boolean = True
        Public Property HasPageNavigationButtons As Boolean = True
        Public Property HasDrillUpButton As Boolean = True
        Public Property HasCrystalLogo As Boolean = True

        Public Sub Zoom(ByVal zoomFactor As Integer)
            _zoom = zoomFactor
        End Sub

        Public Sub ShowNthPage(ByVal pageNumber As Integer)
            _page = pageNumber
            _lastPage = False
        End Sub

        Public Sub ShowLastPage()
            _lastPage = True
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim factor As Integer = CInt(Val(eventArgument))
            If factor > 0 AndAlso factor <> _zoom Then
                _zoom = factor
                RaiseEvent ViewZoom(Me, New ZoomEventArgs(factor))
            End If
        End Sub

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim report As ReportDocument = TryCast(ReportSource, ReportDocument)
            Dim buttons As New List(Of String)
            For Each b As KeyValuePair(Of String, Boolean) In New Dictionary(Of String, Boolean) From {
                    {"Export", HasExportButton}, {"Print", HasPrintButton}, {"Refresh", HasRefreshButton},
                    {"GroupTree", HasToggleGroupTreeButton}, {"ParameterPanel", HasToggleParameterPanelButton},
                    {"Search", HasSearchButton}, {"PageNavigation", HasPageNavigationButtons},
                    {"DrillUp", HasDrillUpButton}, {"Logo", HasCrystalLogo}}
                If b.Value Then buttons.Add(b.Key)
            Next
            writer.Write("<div>Buttons: " & String.Join(", ", buttons) & "; print mode " & PrintMode.ToString() & "; zoom " & _zoom & "%")
            If HasZoomFactorList Then
                Page.ClientScript.GetPostBackEventReference(Me, "")
                writer.Write(" <select onchange=""__doPostBack('" & UniqueID & "',this.value)"">")
                For Each f As Integer In ZoomFactors
                    writer.Write("<option value=""" & f & """" & If(f = _zoom, " selected", "") & ">" & f & "%</option>")
                Next
                writer.Write("</select>")
            End If
            writer.Write("</div>")
            GroupTreeStyle.AddAttributesToRender(writer)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            writer.Write("Tool panel " & ToolPanelView.ToString() & ", width " & ToolPanelWidth)
            writer.RenderEndTag()
            If report Is Nothing OrElse report.Database Is Nothing Then Return
            Dim pageShown As Integer = If(_lastPage, report.Pages, Math.Min(Math.Max(_page, 1), report.Pages))
            writer.Write("<div>Page " & pageShown & " of " & report.Pages & "</div><pre>")
            writer.Write(HttpUtility.HtmlEncode(report.Rendered()))
            writer.Write("</pre>")
        End Sub
    End Class

End Namespace
