Imports System.IO
Imports System.Security
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.IO.IsolatedStorage
Imports System.IO.FileStream
Imports System.Runtime.InteropServices.Marshal
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports System.Web.Mail
Imports System.Net.Mime
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.HttpContext
Imports System.Configuration

''' <summary>
''' Shows or exports a Crystal report described by an XML file named in the query string. Page_Init
''' runs a license check once per application and then ConfigureCrystalReports. That method reads
''' the XML, applies the referer or cookie gate, loads the report, points its tables at the
''' configured connections and fills its parameters. It then hands off to Apercu for viewing or
''' Exporter for files. The loaded ReportDocument is kept in Session under "Report" plus the number
''' held in Label1, so postbacks, Button1 and Page_Disposed can find it again.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents myCrystalReportViewer As Global.CrystalDecisions.Web.CrystalReportViewer
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DocumentR As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Report for this request; on postbacks it is fetched back from Session under the Label1
    ''' number instead of being reloaded from disk.
    ''' </summary>
    Private oReport As ReportDocument
    ''' <summary>
    ''' The layout fields here are Shared, so there is one copy per application domain for all page
    ''' instances: Apercu writes them on a first render and Page_Init reapplies them on later
    ''' requests.
    ''' </summary>
    Private Shared currentColor As Color = New Color
    Private Shared toolPanelWidth, treeBorderStyle As Long
    Private Shared treeBackColor, treeBorderWidth, treeBorderColor, treeForeColor, viewerWidth, viewerHeight, viewerTop, viewerLeft As String
    ''' <summary>
    ''' Set from the "mode" query value on first requests only: "E" shows the viewer, a value
    ''' starting with "EX" exports, and its third character picks the export format. On postbacks it
    ''' stays Nothing, so Left(Mode, 2) yields "" and the viewer branches are taken.
    ''' </summary>
    Private Mode As String
    ''' <summary>
    ''' Export format index parsed from Mode; Exporter maps 0 to 8 to file formats and anything else
    ''' to PDF.
    ''' </summary>
    Private formatEX As Integer
    ''' <summary>
    ''' Etat is the report file name without extension, rfetat the page requested through "r",
    ''' modesrv the "s" switch that Exporter uses to choose between streaming and saving only.
    ''' </summary>
    Private Etat, rfetat, modesrv As String
    ''' <summary>
    ''' Two-letter prefix of the browser's first language; "fr" selects French messages and a
    ''' day-first timestamp in export names, anything else English and month-first.
    ''' </summary>
    Private localpays As String
    ''' <summary>
    ''' Set to "Eval" during a trial and "Full" for a full license.
    ''' </summary>
    Private Shared Lics As String
    ''' <summary>
    ''' Option values read from the XML: 0 export, 1 print, 2 refresh, 3 group tree, 4 search, 5
    ''' zoom list, 6 zoom percent, 7 and 16 page navigation, 8 print mode, 9 APPLYCINFO, 14
    ''' parameter panel, 15 drill up. Shared, so the postback branch of Apercu reuses the values
    ''' from the latest first render.
    ''' </summary>
    Private Shared OPT(17) As Integer
    ''' <summary>
    ''' Incremented on each first render; starting at -1 makes the first number 0. Its text goes
    ''' into Label1 and forms the Session key.
    ''' </summary>
    Private Shared reportNumber As Long = -1
    ''' <summary>
    ''' Last plain text produced by Decrypte, with hyphens removed.
    ''' </summary>
    Private Shared CalcSerial As String
    Private fois As Integer
    ''' <summary>
    ''' Days left in the trial, shown in the license message.
    ''' </summary>
    Private Shared Restent As Long = 0
    ''' <summary>
    ''' Connection table filled from the CONNEXn elements, rows 0 to 19. Columns: 1 server to use, 2
    ''' database to use, 3 user id, 4 password, 5 "True" for integrated security, 6 and 7 the server
    ''' and database names that the report's tables carry, which Connexion matches against.
    ''' </summary>
    Private T10(19, 7) As String
    ''' <summary>
    ''' Record selection formula from the XML; when empty the report keeps its own formula.
    ''' </summary>
    Private selectenr As String = ""
    ''' <summary>
    ''' Current zoom percent, default 100; written by Apercu and by the viewer's zoom event and
    ''' reapplied on postbacks.
    ''' </summary>
    Private Shared zoom As Integer = 100
    Private UserIPP As String = ""
    Private Shared Prod As String
    ''' <summary>
    ''' Number of T10 rows that were filled; Connexion only scans rows below this count.
    ''' </summary>
    Private nbconnect As Integer
    ''' <summary>
    ''' Expected Referer value read and decrypted from the XML; "+" or empty disables the referer
    ''' gate.
    ''' </summary>
    Private HTTPREF As String
    Private COOKIENAME As String
    Private COOKIEVALUE As String
    Private COOKIEGET As String
    ''' <summary>
    ''' Optional root folder for saved exports from the XML; "+" is turned into "" so the
    ''' application folder is used instead.
    ''' </summary>
    Private EXPORTPATH As String

    ''' <summary>
    ''' Runs when the page object is disposed after each request: it takes the report stored under
    ''' the current Label1 number and closes and disposes it, ignoring any error.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            oReport = Session("Report" & Trim(Label1.Text))
            If oReport IsNot Nothing Then
                Try
                    ' Database disposal has its own Try so that a failure there still lets Close
                    ' and Dispose run on the report.
                    If oReport.Database IsNot Nothing Then
                        oReport.Database.Dispose()
                    End If
                Catch
                End Try

                oReport.Close()
                oReport.Dispose()

                ' The forced collection and wait for finalizers make the released report objects
                ' get collected now instead of at some later collection.
                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' An expiry of -1 marks the response as already expired, so browsers do not reuse
                ' a cached copy.
                Response.Expires = -1

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: the license block sets Application("Lic"), which ConfigureCrystalReports
    ''' and Exporter read, and ConfigureCrystalReports runs in Init so that Mode, rfetat and the
    ''' Shared layout values are known before the styling below and before Page_Load navigates
    ''' pages.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        Try

            Dim verif1 As String
            ' "fr-FR" gives "fr". With no Accept-Language header the indexing throws and the outer
            ' Catch skips the whole license block, leaving localpays Nothing, which is unequal to
            ' "fr", so English is used later.
            localpays = Left(HttpContext.Current.Request.UserLanguages(0), 2)
            If IsPostBack = False Then
                ' Application("Lic") is empty only until a check has run, so the registry is read
                ' once per application; the failure paths call Application.Clear, which empties it
                ' again and makes the next request repeat the check.
                If Application("Lic") = "" Then
                    Lics = ""
                    Dim verif2 As Double
                    Dim key As RegistryKey = Nothing
                    Dim Serial As String
                    Dim Haka As String
                    Dim boaa As Integer = 0
                    Label1.Text = "-1"
                    Try
                        ' Opened writable because starting a trial writes a new Haka value back.
                        ' An error while opening is swallowed and handled like a missing key.
                        key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\SYLEZA\\PikaOne", True)
                    Catch
                    End Try
                    ' Without the install key nothing else can run: the message goes to the page
                    ' and the TITLE header, and Exit Sub leaves Page_Init before
                    ' ConfigureCrystalReports is reached.
                    If key Is Nothing Then

                        If localpays = "fr" Then
                            Application("Lic") = "Le produit n'est pas correctement installé. (err 9011)"
                            Response.Write("Le produit n'est pas correctement installé. (err 9011)")
                        Else
                            Application("Lic") = "The product is not correctly installed. (err 9011)"
                            Response.Write("The product is not correctly installed. (err 9011)")
                        End If
                        Session("Lics") = Application("Lic")
                        Response.AppendHeader("TITLE", Session("Lics"))
                        Application.Clear()
                        Exit Sub
                    End If

                    ' Haka holds the trial state: either the literal checked below, which means
                    ' the trial has not started, or the day count on which it ends.
                    Haka = key.GetValue("Haka", "")
                    verif1 = key.GetValue("Company", "")
                    Dim User As String = key.GetValue("Name", "")

                    ' Serial and Prod are stored encrypted; Decrypte hands back its input
                    ' unchanged when decryption fails.
                    Serial = Decrypte(key.GetValue("Serial", ""))
                    Prod = Decrypte(key.GetValue("Prod", ""))

                    ' A full license is recognised when the decrypted Prod text occurs inside the
                    ' decrypted Serial; boaa = 1 records that.
                    If InStr(Serial, Prod) <> 0 Then
                        boaa = 1
                    End If

                    If boaa = 0 Then

                        ' A Haka equal to this literal starts the trial: the stored value becomes
                        ' the day count from 1/1/1900 to today plus 30, so later requests can
                        ' compute the days left. Example: if today is day 45000, 45030 is written
                        ' and Restent is 30.
                        If Haka = "25147584" Then

                            verif2 = DateDiff(DateInterval.Day, #1/1/1900#, (DateAdd(DateInterval.Day, 30, Today())), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
                            key.SetValue("Haka", CStr(verif2))
                            Restent = 30
                            Lics = "Eval"
                            If localpays = "fr" Then
                                Application("Lic") = "Crystal Web Viewer URL : Votre version expirera dans " & Restent & " jour(s)."
                            Else
                                Application("Lic") = "Crystal Web Viewer URL : This trial version will expire in " & Restent & " day(s)."
                            End If

                        Else
                            Try
                                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\SYLEZA\\PikaOne", True)
                            Catch
                            End Try
                            ' Days left are the stored end day minus today's day count. Example:
                            ' stored 45030 with today 45018 gives 12, which becomes Restent. Zero
                            ' or less means expired; more than 30 cannot come from the trial start
                            ' above and is reported as a bad install. A non-numeric Haka throws,
                            ' and the outer Catch ends the check.
                            verif2 = Haka - (DateDiff(DateInterval.Day, #1/1/1900#, (Today()), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1))
                            If CInt(verif2) <= 0 Then
                                If localpays = "fr" Then
                                    Application("Lic") = "Votre version d'évaluation a expirée."
                                    Response.Write("Votre version d'évaluation a expirée.")
                                Else
                                    Application("Lic") = "Your version of evaluation expired."
                                    Response.Write("Your version of evaluation expired.")
                                End If
                                Session("Lics") = Application("Lic")
                                Response.AppendHeader("TITLE", Session("Lics"))
                                Application.Clear()
                                Exit Sub
                            ElseIf CInt(verif2) > 30 Then
                                If localpays = "fr" Then
                                    Application("Lic") = "Le produit n'est pas correctement installé. (err 9012)"
                                    Response.Write("Le produit n'est pas correctement installé. (err 9012)")
                                Else
                                    Application("Lic") = "The product is not correctly installed. (err 9012)"
                                    Response.Write("The product is not correctly installed. (err 9012)")
                                End If
                                Session("Lics") = Application("Lic")
                                Response.AppendHeader("TITLE", Session("Lics"))
                                Application.Clear()
                                Exit Sub
                            Else
                                Restent = CInt(verif2)
                                Lics = "Eval"
                                If localpays = "fr" Then
                                    Application("Lic") = "Crystal Web Viewer URL : Votre version expirera dans " & Restent & " jour(s)."
                                Else
                                    Application("Lic") = "Crystal Web Viewer URL : This trial version will expire in " & Restent & " day(s)."
                                End If

                            End If
                        End If
                    Else
                        If boaa = 0 Then
                            If localpays = "fr" Then
                                Application("Lic") = "Le produit n'est pas correctement installé. (err 9012b)"
                                Response.Write("Le produit n'est pas correctement installé. (err 9012b)")
                            Else
                                Application("Lic") = "The product is not correctly installed. (err 9012b)"
                                Response.Write("The product is not correctly installed. (err 9012b)")
                            End If
                            Session("Lics") = Application("Lic")
                            Response.AppendHeader("TITLE", Session("Lics"))
                            Application.Clear()
                            Exit Sub
                        Else
                            ' "-" marks a full license: ConfigureCrystalReports then uses the XML
                            ' TITLE as page title and Exporter leaves out the "Evaluation-" prefix
                            ' in file names.
                            Application("Lic") = "-"
                            Lics = "Full"
                        End If

                    End If

                End If
            End If
        Catch
        End Try

        ' "r" asks for a page: "l" for the last page or a number for that page; "" or "0" leaves
        ' the viewer on its first page.
        rfetat = UrlDecode(Request.QueryString("r"))

        ' Runs on every request, postbacks included, and also when the license block threw; the
        ' IsPostBack test inside decides between full setup and reattaching the stored report.
        ConfigureCrystalReports()

        ' Outside export mode the tree style and size values that Apercu saved in Shared fields
        ' are reapplied. They may still hold their initial values or those of an earlier report;
        ' any conversion error skips the rest of that block.
        If Left(Mode, 2) <> "EX" Then

            Try

                myCrystalReportViewer.ToolPanelWidth = toolPanelWidth
                currentColor = System.Drawing.ColorTranslator.FromHtml(treeBackColor)
                myCrystalReportViewer.GroupTreeStyle.BackColor = currentColor
                myCrystalReportViewer.GroupTreeStyle.BorderStyle = treeBorderStyle
                myCrystalReportViewer.GroupTreeStyle.BorderWidth = Unit.Parse(treeBorderWidth)
                currentColor = System.Drawing.ColorTranslator.FromHtml(treeBorderColor)
                myCrystalReportViewer.GroupTreeStyle.BorderColor = currentColor
                currentColor = System.Drawing.ColorTranslator.FromHtml(treeForeColor)
                myCrystalReportViewer.GroupTreeStyle.ForeColor = currentColor

            Catch
            End Try

            Try
                ' "0px" for LEFT and TOP is taken as "not set" and left alone. Position is made
                ' relative so LEFT and TOP offset the viewer from where it would normally sit.
                If viewerLeft <> "0px" Then
                    myCrystalReportViewer.Style.Add("LEFT", viewerLeft)
                End If
                myCrystalReportViewer.Style("position") = "relative"
                If viewerTop <> "0px" Then
                    myCrystalReportViewer.Style("TOP") = viewerTop
                End If
                ' The size is applied only when the width is not "350px" and the height is not
                ' "50px". The pixel number is cut before "px": "800px" has "px" at position 4, so
                ' Mid keeps "800". A value without "px" gives Mid a negative length, which throws
                ' and is swallowed by the Catch.
                If viewerWidth <> "350px" And viewerHeight <> "50px" Then
                    myCrystalReportViewer.Width = Mid(viewerWidth, 1, InStr(viewerWidth, "px") - 1)
                    myCrystalReportViewer.Height = Mid(viewerHeight, 1, InStr(viewerHeight, "px") - 1)
                End If
            Catch
            End Try

        End If

    End Sub

    ''' <summary>
    ''' On a first request it stores an app setting in Session and, in viewing mode, moves to the
    ''' page asked for by "r". On postbacks it only fetches the stored report back into oReport.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            If Not IsPostBack Then

                ' Copied from the KeyPrintButtonCode app setting so that other code in the same
                ' session can read it.
                Session("keyprint") = System.Configuration.ConfigurationManager.AppSettings("KeyPrintButtonCode")

                ' Navigation only applies to mode "E". Val turns "3" into 3 and non-numeric text
                ' into 0.
                If Trim(rfetat) <> "" And Trim(rfetat) <> "0" And Mode = "E" Then

                    Select Case rfetat

                        Case "l"
                            myCrystalReportViewer.ShowLastPage()
                        Case Else
                            myCrystalReportViewer.ShowNthPage(Val(Trim(rfetat)))

                    End Select

                End If
            Else
                Try
                    oReport = Session("Report" & Trim(Label1.Text))
                Catch
                End Try
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' TripleDES-decrypts a Base64 string with the key and IV fixed in this method, then removes
    ''' each hyphen from the result and also keeps it in CalcSerial. Any failure, such as text that
    ''' is not Base64 or bad padding, returns the input unchanged, so plain registry values pass
    ''' through as they are. Example: a decryption giving "AB-CD-EF" returns "ABCDEF".
    ''' </summary>
    Private Function Decrypte(ByVal valeur As String) As String

        Try

            Dim cryptProvider As New TripleDESCryptoServiceProvider
            Dim mykey1() As Byte = System.Text.Encoding.UTF8.GetBytes("8BYTE_IV")
            Dim mykey2() As Byte = System.Text.Encoding.UTF8.GetBytes("KEY_PLACEHOLDER_24_BYTES")
            Dim myTransform As ICryptoTransform = cryptProvider.CreateDecryptor(mykey2, mykey1)
            Dim stringmem() As Byte = Convert.FromBase64String(valeur)
            Dim ms As New MemoryStream
            ' The decryptor runs in write mode: cipher bytes are written in and plain bytes land
            ' in ms. FlushFinalBlock must run before ms is read, because it processes the last
            ' block and strips the padding; ToArray still works after Close has also closed ms.
            Dim SortieCryptoFlux As New CryptoStream(ms, myTransform, CryptoStreamMode.Write)
            SortieCryptoFlux.Write(stringmem, 0, stringmem.Length)
            SortieCryptoFlux.FlushFinalBlock()
            SortieCryptoFlux.Close()
            ' CalcSerial is overwritten only when decryption succeeds; after a failure it keeps
            ' its earlier value.
            CalcSerial = ""
            CalcSerial = (Replace(System.Text.Encoding.UTF8.GetString(ms.ToArray), "-", ""))
            valeur = (Replace(System.Text.Encoding.UTF8.GetString(ms.ToArray), "-", ""))
        Catch
            Return (valeur)
        End Try

        Return (valeur)

    End Function

    ''' <summary>
    ''' Performs the same decryption as Decrypte, but keeps hyphens and returns "" on any failure.
    ''' ConfigureCrystalReports depends on that empty result to tell encrypted XML values from plain
    ''' ones: when Decrypte2 yields blank, the raw text is used instead.
    ''' </summary>
    Private Function Decrypte2(ByVal valeur As String) As String

        Try

            Dim cryptProvider As New TripleDESCryptoServiceProvider
            Dim mykey1() As Byte = System.Text.Encoding.UTF8.GetBytes("8BYTE_IV")
            Dim mykey2() As Byte = System.Text.Encoding.UTF8.GetBytes("KEY_PLACEHOLDER_24_BYTES")
            Dim myTransform As ICryptoTransform = cryptProvider.CreateDecryptor(mykey2, mykey1)
            Dim stringmem() As Byte = Convert.FromBase64String(valeur)
            Dim ms As New MemoryStream
            Dim SortieCryptoFlux As New CryptoStream(ms, myTransform, CryptoStreamMode.Write)
            SortieCryptoFlux.Write(stringmem, 0, stringmem.Length)
            SortieCryptoFlux.FlushFinalBlock()
            SortieCryptoFlux.Close()
            ' The plain bytes are read as UTF-8 with no further processing.
            valeur = System.Text.Encoding.UTF8.GetString(ms.ToArray)

        Catch
            Return ""
        End Try

        Return valeur

    End Function

    ''' <summary>
    ''' On the first request this method parses the pN parameters, loads and checks the XML and
    ''' applies the referer or cookie gate. It then reads the connections and options, loads the
    ''' .rptr or .rpt file, applies the selection formula, connections and parameters, and calls
    ''' Apercu for "E" or Exporter for "EX…". On postbacks it only reattaches the stored report or
    ''' repeats the export. Any error reaching the outer Catch is written to the page.
    ''' </summary>
    Private Sub ConfigureCrystalReports()

        Try

            If Not IsPostBack Then

                Dim i, j, u, Z As Integer
                Dim XmlReport As XmlDocument
                Dim Valnomparam(50) As String
                Dim Valvalparam(50) As String
                Dim chemin As String
                Dim extension As String
                Dim bloc As String

                Try

                    i = -1
                    bloc = ""

                    ' Reads p1, p2 and so on up to p50 and stops at the first one missing or
                    ' blank, so p1, p2 and p4 yield only two pairs.
                    For j = 1 To 50
                        If Trim(Request.QueryString("p" & j)) <> "" Then
                            bloc = ""
                            bloc = Request.QueryString("p" & j)
                            i = i + 1
                            ' Each pN is "name:value", split at the first colon: "Region:North"
                            ' gives name "Region" and value "North", while "Start:10:30" keeps
                            ' "10:30" as the value. A block without a colon gives Mid a negative
                            ' length, which throws and ends the parsing through the Catch.
                            Valnomparam(i) = UrlDecode(Replace(Mid(bloc, 1, InStr(bloc, ":") - 1), "%20", " "))
                            Valvalparam(i) = UrlDecode(Mid(bloc, InStr(bloc, ":") + 1, Len(bloc)))

                        Else
                            Exit For
                        End If

                    Next j

                Catch
                End Try

                XmlReport = New XmlDocument
                ' With no resolver, external DTDs and entities referenced in the XML are not
                ' fetched.
                XmlReport.XmlResolver = Nothing

                Try
                    ' Builds "<application folder>/<xml>.xml". IsUnderFolder rejects names that
                    ' climb out of the application folder, such as "../other"; after that or any
                    ' load error the message is written, the response is closed and setup stops.
                    Dim xmlfile As String = AppDomain.CurrentDomain.BaseDirectory & "/" & UrlDecode(Request.QueryString("xml")) & ".xml"
                    If Not IsUnderFolder(AppDomain.CurrentDomain.BaseDirectory, New Uri(xmlfile).LocalPath) Then
                        Throw New UnauthorizedAccessException("Invalid xml path.")
                    End If
                    XmlReport.Load(xmlfile)

                Catch ex As Exception

                    Response.Write(ex.Message)
                    If oReport IsNot Nothing Then
                        oReport.Close()
                        oReport.Dispose()
                    End If
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    Response.Flush()
                    Response.Close()
                    Exit Sub
                End Try

                selectenr = ""

                Try
                    ' The selection formula is optional: a missing element leaves Item(0) as
                    ' Nothing, and the resulting exception keeps selectenr empty.
                    selectenr = Trim(XmlReport.GetElementsByTagName("RECORDSELECTIONFORMULA").Item(0).InnerText)
                Catch
                End Try

                ' ********
                ' Recupere referer

                HTTPREF = Decrypte2(XmlReport.GetElementsByTagName("HTTPREFERER").Item(0).InnerText)

                ' The HTTPREFERER read above has no Try of its own, so a missing element sends
                ' control to the outer Catch and nothing is loaded. The cookie name and value are
                ' optional and stay unset when absent.
                Try
                    COOKIENAME = Decrypte2(XmlReport.GetElementsByTagName("COOKIENAME").Item(0).InnerText)
                Catch
                End Try

                Try
                    COOKIEVALUE = Decrypte2(XmlReport.GetElementsByTagName("COOKIEVALUE").Item(0).InnerText)
                Catch
                End Try

                Try
                    ' A request without that cookie throws here, leaving COOKIEGET Nothing, which
                    ' Trim turns into "" in the comparison below.
                    COOKIEGET = Trim(Request.Cookies(COOKIENAME).Value)
                Catch
                End Try

                Try
                    EXPORTPATH = Decrypte2(XmlReport.GetElementsByTagName("SAVEEXPORTFILE").Item(0).InnerText)
                Catch
                End Try

                ' "+" in the XML means no export root; Exporter then falls back to the application
                ' folder.
                If EXPORTPATH = "+" Then
                    EXPORTPATH = ""
                End If

                Try

                    ' Referer gate: when HTTPREFERER holds something other than "+", the browser's
                    ' Referer header must equal it after trimming. On a mismatch a denial page is
                    ' written, the report is released and the response is ended, so nothing
                    ' further runs.
                    If HTTPREF <> "+" And Trim(HTTPREF) <> "" Then

                        If Trim(Request.ServerVariables("HTTP_REFERER")) <> Trim(HTTPREF) Then

                            If localpays = "fr" Then
                                Response.Write("<http><body><font color=red>Acces au rapport non autorise</font></body></html>")
                            End If
                            If localpays <> "fr" Then
                                Response.Write("<http><body><font color=red>Report: acces denied</font></body></html>")
                            End If
                            If oReport IsNot Nothing Then
                                oReport.Close()
                                oReport.Dispose()
                            End If

                            XmlReport = Nothing

                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                            Response.Flush()
                            Response.Expires = -1
                            Response.Close()
                            Response.End()
                            Exit Sub

                        End If

                    End If

                Catch
                End Try

                Try

                    ' Cookie gate, used only when there is no referer gate. It needs a cookie name
                    ' other than "+" and a non-empty expected value, and it denies the request
                    ' when the request cookie's trimmed value differs; a missing cookie compares
                    ' as "".
                    If HTTPREF = "+" Or Trim(HTTPREF) = "" Then

                        If COOKIENAME <> "+" And Trim(COOKIENAME) <> "" And Trim(COOKIEVALUE) <> "" Then

                            If Trim(COOKIEVALUE) <> Trim(COOKIEGET) Then

                                If localpays = "fr" Then
                                    Response.Write("<http><body><font color=red>Acces au rapport non autorise</font></body></html>")
                                End If
                                If localpays <> "fr" Then
                                    Response.Write("<http><body><font color=red>Report: acces denied</font></body></html>")
                                End If

                                If oReport IsNot Nothing Then
                                    oReport.Close()
                                    oReport.Dispose()
                                End If

                                XmlReport = Nothing

                                GC.Collect()
                                GC.WaitForPendingFinalizers()

                                Response.Flush()
                                Response.Expires = -1
                                Response.Close()
                                Response.End()
                                Exit Sub

                            End If
                        End If
                    End If

                Catch
                End Try

                ' The report object is created only after the gates, so a denied request never
                ' loads a report file.
                oReport = New ReportDocument

                ' Mode and Etat come from the query string here and are not carried into
                ' postbacks.
                Mode = UrlDecode(Request.QueryString("mode"))
                ' Third character of the mode: "EX2" gives 2 (Excel), while "EX" or "E" give
                ' Val("") = 0, which is PDF when exporting.
                formatEX = Val(Mid(Mode, 3, 1))

                ' Etat is both the report file name under CHEMIN and the first part of export file
                ' names.
                Etat = UrlDecode(Request.QueryString("etat"))

                ' With a full license the page title comes from the XML TITLE; otherwise it is the
                ' trial or error message from the license check.
                If Application("Lic") = "-" Then
                    Session("Lics") = UrlDecode(Trim(XmlReport.GetElementsByTagName("TITLE").Item(0).InnerText))
                Else
                    Session("Lics") = Application("Lic")
                End If

                Try
                    nbconnect = 0
                    Dim tempi(2) As String

                    ' Reads CONNEX0 to CONNEX19 in order and stops at the first index whose
                    ' elements are missing, so nbconnect counts consecutive entries from 0. Each
                    ' SERVEUR and DATABASE text is "new|||old": the new part is the value to apply
                    ' and the old part is the name found in the report. A text without "|||"
                    ' leaves tempi with one element, so tempi(1) throws and the table ends at that
                    ' entry.
                    For i = 0 To 19

                        Try

                            tempi(0) = ""
                            tempi(1) = ""
                            tempi = Split(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-SERVEUR").Item(0).InnerText), "|||")

                            ' Each part is first tried as encrypted text. Decrypte2 gives "" for
                            ' plain text, so "SRV1|||SRV0" written in clear is kept as is, while
                            ' an encrypted part is replaced by its decryption.
                            If Trim(Decrypte2(tempi(0))) = "" Then
                                T10(i, 1) = tempi(0)
                            Else
                                T10(i, 1) = Decrypte2(tempi(0))
                            End If

                            If Trim(Decrypte2(tempi(1))) = "" Then
                                T10(i, 6) = tempi(1)
                            Else
                                T10(i, 6) = Decrypte2(tempi(1))
                            End If

                            tempi(0) = ""
                            tempi(1) = ""

                            tempi = Split(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-DATABASE").Item(0).InnerText), "|||")

                            If Trim(Decrypte2(tempi(0))) = "" Then
                                T10(i, 2) = tempi(0)
                            Else
                                T10(i, 2) = Decrypte2(tempi(0))
                            End If

                            If Trim(Decrypte2(tempi(1))) = "" Then
                                T10(i, 7) = tempi(1)
                            Else
                                T10(i, 7) = Decrypte2(tempi(1))
                            End If

                            ' "+" stands for an empty value in the XML: the database, user id and
                            ' password become "", and integrated security becomes "False".
                            If T10(i, 2) = "+" Then T10(i, 2) = ""

                            If Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-USERID").Item(0).InnerText)) = "" Then
                                T10(i, 3) = Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-USERID").Item(0).InnerText)
                            Else
                                T10(i, 3) = Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-USERID").Item(0).InnerText))
                            End If
                            If T10(i, 3) = "+" Then T10(i, 3) = ""

                            If Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-PASSWORD").Item(0).InnerText)) = "" Then
                                T10(i, 4) = Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-PASSWORD").Item(0).InnerText)
                            Else
                                T10(i, 4) = Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-PASSWORD").Item(0).InnerText))
                            End If
                            If T10(i, 4) = "+" Then T10(i, 4) = ""

                            If Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-SECURITYINTEGRATED").Item(0).InnerText)) = "" Then
                                T10(i, 5) = Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-SECURITYINTEGRATED").Item(0).InnerText)
                            Else
                                T10(i, 5) = Decrypte2(Trim(XmlReport.GetElementsByTagName("CONNEX" & i & "-SECURITYINTEGRATED").Item(0).InnerText))
                            End If
                            If T10(i, 5) = "+" Then T10(i, 5) = "False"

                            nbconnect = nbconnect + 1

                        Catch
                            Exit For
                        End Try


                    Next i

                    ' CHEMIN, EXPORT, PRINT and the other option elements up to TOOGLEPARAM are
                    ' required: a missing one throws into the Catch below, which reports a missing
                    ' connection item and ends the response. DRILLUP and PAGENAVIGATION default to
                    ' 1 when absent.
                    chemin = UrlDecode(XmlReport.GetElementsByTagName("CHEMIN").Item(0).InnerText)

                    OPT(0) = Val(XmlReport.GetElementsByTagName("EXPORT").Item(0).InnerText)
                    OPT(1) = Val(XmlReport.GetElementsByTagName("PRINT").Item(0).InnerText)
                    OPT(2) = Val(XmlReport.GetElementsByTagName("REFRESH").Item(0).InnerText)
                    OPT(3) = Val(XmlReport.GetElementsByTagName("GROUPTREE").Item(0).InnerText)
                    OPT(4) = Val(XmlReport.GetElementsByTagName("SEARCH").Item(0).InnerText)
                    OPT(5) = Val(XmlReport.GetElementsByTagName("ZOOM").Item(0).InnerText)
                    ' ZOOMPC values 0 to 8 select from the list 25 to 400; any other value is
                    ' itself the percent. Example: 2 gives 75, and 110 gives 110.
                    Select Case Val(XmlReport.GetElementsByTagName("ZOOMPC").Item(0).InnerText)
                        Case 0
                            OPT(6) = "25"
                        Case 1
                            OPT(6) = "50"
                        Case 2
                            OPT(6) = "75"
                        Case 3
                            OPT(6) = "100"
                        Case 4
                            OPT(6) = "125"
                        Case 5
                            OPT(6) = "150"
                        Case 6
                            OPT(6) = "200"
                        Case 7
                            OPT(6) = "300"
                        Case 8
                            OPT(6) = "400"
                        Case Else
                            OPT(6) = Val(XmlReport.GetElementsByTagName("ZOOMPC").Item(0).InnerText)
                    End Select

                    OPT(7) = Val(XmlReport.GetElementsByTagName("VIEWLIST").Item(0).InnerText)
                    OPT(8) = Val(XmlReport.GetElementsByTagName("PRINTING").Item(0).InnerText)
                    OPT(9) = Val(XmlReport.GetElementsByTagName("APPLYCINFO").Item(0).InnerText)
                    OPT(14) = Val(XmlReport.GetElementsByTagName("TOOGLEPARAM").Item(0).InnerText)
                    Try
                        OPT(15) = Val(XmlReport.GetElementsByTagName("DRILLUP").Item(0).InnerText)
                    Catch
                        OPT(15) = "1"
                    End Try
                    Try
                        OPT(16) = Val(XmlReport.GetElementsByTagName("PAGENAVIGATION").Item(0).InnerText)
                    Catch
                        OPT(16) = "1"
                    End Try

                Catch ex As Exception
                    If localpays = "fr" Then
                        Response.Write("<BR>Item de connexion du fichier xml non trouvé" & "<BR>")

                        oReport.Close()
                        oReport.Dispose()
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Response.Flush()
                        Response.Expires = -1
                        Response.End()
                        Exit Sub
                    Else
                        Response.Write("<BR>Connection item of file xml not found" & "<BR>")

                        oReport.Close()
                        oReport.Dispose()
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Response.Flush()
                        Response.Expires = -1
                        Response.End()
                        Exit Sub
                    End If
                End Try

                extension = ""
                ' A three-character CHEMIN is a drive root such as "C:\", which already ends in a
                ' separator, so the name is appended directly; other folders get "\" inserted. A
                ' .rptr file is preferred when it exists, otherwise .rpt is used. Example: CHEMIN
                ' "D:\Reports" with etat "Sales" loads "D:\Reports\Sales.rptr" if that file is
                ' present.
                If Len(chemin) = 3 Then
                    Try
                        If System.IO.File.Exists(chemin & Replace(Etat, "%20", " ") & ".rptr") Then
                            extension = ".rptr"
                        Else
                            extension = ".rpt"
                        End If
                    Catch
                    End Try
                Else
                    Try
                        If System.IO.File.Exists(chemin & "\" & Replace(Etat, "%20", " ") & ".rptr") Then
                            extension = ".rptr"
                        Else
                            extension = ".rpt"
                        End If
                    Catch
                    End Try
                End If
                Try
                    If Len(chemin) = 3 Then
                        Try
                            ' IsUnderFolder keeps an etat such as "..\x" from loading a file
                            ' outside CHEMIN. A load error is only written to the page, and setup
                            ' continues with a document that has no report loaded.
                            ' OpenReportByTempCopy makes the engine open a temporary copy of the
                            ' file.
                            If Not IsUnderFolder(chemin, chemin & Replace(Etat, "%20", " ") & extension) Then
                                Throw New UnauthorizedAccessException("Invalid report path.")
                            End If
                            oReport.Load(chemin & Replace(Etat, "%20", " ") & extension, OpenReportMethod.OpenReportByTempCopy)
                        Catch exrep1 As Exception
                            Response.Write(exrep1.Message)
                        End Try
                    Else
                        Try
                            If Not IsUnderFolder(chemin, chemin & "\" & Replace(Etat, "%20", " ") & extension) Then
                                Throw New UnauthorizedAccessException("Invalid report path.")
                            End If
                            oReport.Load(chemin & "\" & Replace(Etat, "%20", " ") & extension, OpenReportMethod.OpenReportByTempCopy)
                        Catch exrep2 As Exception
                            Response.Write(exrep2.Message)
                        End Try
                    End If


                    ' An export finishes within this request, so only the viewer modes keep the
                    ' report in Session; Apercu stores it again under the number it assigns.
                    If Left(Mode, 2) <> "EX" Then
                        Session("Report" & Trim(Label1.Text)) = oReport
                    End If
                Catch ex As Exception

                    oReport.Close()
                    oReport.Dispose()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    Response.Flush()
                    Response.Expires = -1
                    Response.End()
                    Exit Sub

                End Try

                Try
                    If selectenr <> "" Then
                        ' The XML formula replaces the report's saved record selection before
                        ' connections and parameters are applied.
                        oReport.RecordSelectionFormula = selectenr
                    End If
                Catch
                End Try

                Try
                    ' Connexion runs before parameters are set so that parameter handling works on
                    ' a report already pointed at the configured databases.
                    Connexion()
                Catch
                End Try

                Try
                    ' For each parameter the report defines, the names parsed from the query
                    ' string are searched. On a match the value goes to Parametres with the
                    ' parameter's value type, discrete or range kind and multi-value flag, which
                    ' arrive as strings: enum values as their numbers, the flag as "True" or
                    ' "False". Slots past the parsed ones are Nothing and do not match a non-empty
                    ' name.
                    For u = 0 To oReport.DataDefinition.ParameterFields.Count - 1

                        Try
                            For Z = 0 To UBound(Valnomparam) - 1

                                If Trim(oReport.DataDefinition.ParameterFields(u).Name) = Valnomparam(Z) Then
                                    Parametres(Trim(oReport.DataDefinition.ParameterFields(u).Name), _
                                                 Valvalparam(Z), _
                                                 oReport.DataDefinition.ParameterFields(u).ValueType, _
                                                 oReport.DataDefinition.ParameterFields(u).DiscreteOrRangeKind, oReport.DataDefinition.ParameterFields(u).EnableAllowMultipleValue)
                                End If
                            Next Z
                        Catch
                        End Try
                    Next u
                Catch ex As Exception
                End Try

                ' "E" builds the viewer with fois = 0, and "EX…" exports; any other mode loads the
                ' report but neither shows nor exports it.
                If Mode = "E" Then

                    fois = 0
                    Apercu()

                End If

                If Left(Mode, 2) = "EX" Then

                    Exporter()

                End If

            Else
                ' On postback Mode is Nothing here, so this reattaches the stored report and
                ' redraws the viewer with fois = 1.
                If Left(Mode, 2) = "EX" Then

                    Exporter()
                Else
                    Try
                        oReport = Session("Report" & Trim(Label1.Text))
                    Catch
                    End Try

                    fois = 1
                    Apercu()
                End If
            End If

        Catch ex As Exception
            Response.Write(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' With fois = 0 (first render) it assigns a new report number, copies appearance settings from
    ''' the XML onto the viewer and saves the layout values Page_Init reuses. With fois = 1
    ''' (postback) it reapplies only the OPT toolbar flags and the saved zoom. In both cases the
    ''' report becomes the viewer's source and is stored in Session under the Label1 number.
    ''' </summary>
    Private Sub Apercu()

        Try
            Dim XmlReport As New XmlDocument
            XmlReport.XmlResolver = Nothing
            If fois = 0 Then
                ' reportNumber is Shared, so each first render in the application gets a new
                ' number; Label1 carries it into later postbacks, which use it to find the Session
                ' entry.
                reportNumber = reportNumber + 1
                Label1.Text = Trim(reportNumber)
                Try
                    XmlReport.Load(AppDomain.CurrentDomain.BaseDirectory & "/" & UrlDecode(Request.QueryString("xml").ToString()) & ".xml")
                Catch ex As Exception

                    oReport.Dispose()
                    Response.Write(ex.Message)
                    Exit Sub

                End Try

                ' All appearance elements below are read inside one Try, so the first missing
                ' element stops the remaining settings, while the report is still bound further
                ' down.
                Try

                    currentColor = System.Drawing.ColorTranslator.FromHtml(XmlReport.GetElementsByTagName("BORDERCOLOR").Item(0).InnerText)
                    myCrystalReportViewer.BorderColor = currentColor
                    myCrystalReportViewer.BorderWidth = Unit.Parse(XmlReport.GetElementsByTagName("BORDERWIDTH").Item(0).InnerText)
                    viewerWidth = XmlReport.GetElementsByTagName("WIDTH").Item(0).InnerText
                    viewerHeight = XmlReport.GetElementsByTagName("HEIGHT").Item(0).InnerText
                    myCrystalReportViewer.BestFitPage = XmlReport.GetElementsByTagName("BESTFITPAGE").Item(0).InnerText
                    myCrystalReportViewer.BorderStyle = CInt(XmlReport.GetElementsByTagName("BORDERSTYLE").Item(0).InnerText)
                    viewerTop = XmlReport.GetElementsByTagName("TOP").Item(0).InnerText
                    viewerLeft = XmlReport.GetElementsByTagName("LEFT").Item(0).InnerText
                    myCrystalReportViewer.HasExportButton = CBool(OPT(0))
                    myCrystalReportViewer.HasPrintButton = CBool(OPT(1))
                    myCrystalReportViewer.HasRefreshButton = CBool(OPT(2))
                    myCrystalReportViewer.HasToggleGroupTreeButton = CBool(OPT(3))

                    ' The tool panel shows the group tree when only GROUPTREE is on, the parameter
                    ' panel when only TOOGLEPARAM is on, and nothing when both are off; with both
                    ' on, the viewer keeps its default panel.
                    If CBool(OPT(3)) = True And CBool(OPT(14)) = False Then

                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.GroupTree

                    End If

                    If CBool(OPT(3)) = False And CBool(OPT(14)) = True Then

                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.ParameterPanel

                    End If

                    If CBool(OPT(3)) = False And CBool(OPT(14)) = False Then

                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.None

                    End If

                    myCrystalReportViewer.HasSearchButton = CBool(OPT(4))
                    myCrystalReportViewer.HasZoomFactorList = CBool(OPT(5))

                    ' The same percent is kept in the Shared zoom field so the postback branch can
                    ' restore it.
                    myCrystalReportViewer.Zoom(OPT(6))

                    zoom = OPT(6)

                    ' HasPageNavigationButtons is also assigned further down from PAGENAVIGATION,
                    ' and that later value is the one that stays.
                    myCrystalReportViewer.HasPageNavigationButtons = CBool(OPT(7))
                    myCrystalReportViewer.HasCrystalLogo = False
                    myCrystalReportViewer.HasToggleParameterPanelButton = CBool(OPT(14))
                    myCrystalReportViewer.HasDrillUpButton = CBool(OPT(15))
                    myCrystalReportViewer.HasPageNavigationButtons = CBool(OPT(16))

                    ' An OPT(8) of 0 prints through ActiveX; any other value prints through PDF.
                    If OPT(8) = "0" Then
                        myCrystalReportViewer.PrintMode = CrystalDecisions.Web.PrintMode.ActiveX
                    Else
                        myCrystalReportViewer.PrintMode = CrystalDecisions.Web.PrintMode.Pdf
                    End If

                    ' Each tree setting is applied only when the XML gives a value, and it is also
                    ' saved in a Shared field for Page_Init to reapply on later requests. A
                    ' PAGETOTREERATIO of "0" leaves the panel width unchanged.
                    If XmlReport.GetElementsByTagName("PAGETOTREERATIO").Item(0).InnerText <> "0" Then
                        toolPanelWidth = Val(XmlReport.GetElementsByTagName("PAGETOTREERATIO").Item(0).InnerText)
                        myCrystalReportViewer.ToolPanelWidth = toolPanelWidth
                    End If

                    If XmlReport.GetElementsByTagName("TREEBACKCOLOR").Item(0).InnerText <> "" Then
                        treeBackColor = XmlReport.GetElementsByTagName("TREEBACKCOLOR").Item(0).InnerText
                        currentColor = System.Drawing.ColorTranslator.FromHtml(treeBackColor)
                        myCrystalReportViewer.GroupTreeStyle.BackColor = currentColor
                    End If

                    If XmlReport.GetElementsByTagName("TREEBORDERSTYLE").Item(0).InnerText <> "" Then
                        treeBorderStyle = CInt(XmlReport.GetElementsByTagName("TREEBORDERSTYLE").Item(0).InnerText)
                        myCrystalReportViewer.GroupTreeStyle.BorderStyle = treeBorderStyle
                    End If

                    ' The element name TREEBORDERWIDH is used as the XML spells it; both "0" and
                    ' "" leave the border width alone.
                    If XmlReport.GetElementsByTagName("TREEBORDERWIDH").Item(0).InnerText <> "0" And XmlReport.GetElementsByTagName("TREEBORDERWIDH").Item(0).InnerText <> "" Then
                        treeBorderWidth = XmlReport.GetElementsByTagName("TREEBORDERWIDH").Item(0).InnerText
                        myCrystalReportViewer.GroupTreeStyle.BorderWidth = Unit.Parse(treeBorderWidth)
                    End If

                    If XmlReport.GetElementsByTagName("TREEBORDERCOLOR").Item(0).InnerText <> "" Then
                        treeBorderColor = XmlReport.GetElementsByTagName("TREEBORDERCOLOR").Item(0).InnerText
                        currentColor = System.Drawing.ColorTranslator.FromHtml(treeBorderColor)
                        myCrystalReportViewer.GroupTreeStyle.BorderColor = currentColor
                    End If

                    If XmlReport.GetElementsByTagName("TREEFORCOLOR").Item(0).InnerText <> "" Then
                        treeForeColor = XmlReport.GetElementsByTagName("TREEFORCOLOR").Item(0).InnerText
                        currentColor = System.Drawing.ColorTranslator.FromHtml(treeForeColor)
                        myCrystalReportViewer.GroupTreeStyle.ForeColor = currentColor
                    End If

                    myCrystalReportViewer.PDFOneClickPrinting = False

                Catch

                End Try

            Else
                Try
                    myCrystalReportViewer.HasExportButton = CBool(OPT(0))
                    myCrystalReportViewer.HasPrintButton = CBool(OPT(1))
                    myCrystalReportViewer.HasRefreshButton = CBool(OPT(2))
                    myCrystalReportViewer.HasSearchButton = CBool(OPT(4))
                    myCrystalReportViewer.HasZoomFactorList = CBool(OPT(5))
                    ' zoom holds the last factor chosen in the viewer (see
                    ' myCrystalReportViewer_ViewZoom), so the user's zoom carries over across
                    ' postbacks.
                    myCrystalReportViewer.Zoom(zoom)
                    myCrystalReportViewer.HasPageNavigationButtons = CBool(OPT(7))
                    myCrystalReportViewer.HasCrystalLogo = False
                    If CBool(OPT(3)) = True And CBool(OPT(14)) = False Then
                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.GroupTree
                    End If
                    If CBool(OPT(3)) = False And CBool(OPT(14)) = True Then
                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.ParameterPanel
                    End If
                    If CBool(OPT(3)) = False And CBool(OPT(14)) = False Then
                        myCrystalReportViewer.ToolPanelView = ToolPanelViewType.None
                    End If
                    myCrystalReportViewer.HasToggleGroupTreeButton = CBool(OPT(3))
                    myCrystalReportViewer.HasToggleParameterPanelButton = CBool(OPT(14))
                    myCrystalReportViewer.HasDrillUpButton = CBool(OPT(15))
                    myCrystalReportViewer.HasPageNavigationButtons = CBool(OPT(16))
                Catch
                End Try
            End If

            Try

                ' The report is stored after binding so the entry under the current number is the
                ' one that Page_Disposed and Button1 close and that postbacks reuse.
                myCrystalReportViewer.ReportSource = oReport
                Session("Report" & Trim(Label1.Text)) = oReport

            Catch
            End Try
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Goes through the tables of the report and then through the tables of each subreport found in
    ''' its sections. A table whose current server and database equal columns 6 and 7 of a T10 row
    ''' gets that row's server, database, user id, password and integrated-security flag from
    ''' columns 1 to 5. Tables with no matching row keep their saved connection.
    ''' </summary>
    Private Sub Connexion()

        Dim crTables As CrystalDecisions.CrystalReports.Engine.Tables
        Dim crDatabase As CrystalDecisions.CrystalReports.Engine.Database
        Dim crtableLogoninfo As TableLogOnInfo
        Dim sections As CrystalDecisions.CrystalReports.Engine.Sections
        Dim section As CrystalDecisions.CrystalReports.Engine.Section
        Dim reportObjects As CrystalDecisions.CrystalReports.Engine.ReportObjects
        Dim reportObject As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim subreportObject As CrystalDecisions.CrystalReports.Engine.SubreportObject
        Dim subreport As ReportDocument
        Dim crTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim crLogoninfo As TableLogOnInfo
        Dim i As Integer

        Try

            crDatabase = oReport.Database
            crTables = crDatabase.Tables
            i = 0

            For Each crTable In crTables

                For i = 0 To nbconnect - 1

                    ' Rows are tried in order against the table's current connection, which an
                    ' earlier match in this loop may already have changed.
                    If T10(i, 6) = crTable.LogOnInfo.ConnectionInfo.ServerName And T10(i, 7) = crTable.LogOnInfo.ConnectionInfo.DatabaseName Then

                        Dim conxinfo As CrystalDecisions.Shared.ConnectionInfo = New CrystalDecisions.Shared.ConnectionInfo

                        crLogoninfo = crTable.LogOnInfo

                        If T10(i, 5) = "True" Then
                            conxinfo.IntegratedSecurity = True
                        Else
                            conxinfo.IntegratedSecurity = False
                        End If

                        conxinfo.ServerName = T10(i, 1)
                        conxinfo.DatabaseName = T10(i, 2)
                        conxinfo.UserID = T10(i, 3)
                        conxinfo.Password = T10(i, 4)
                        conxinfo.AllowCustomConnection = True
                        crLogoninfo.ConnectionInfo = conxinfo
                        Try
                            ' If the engine rejects the logon, the report is disposed, the error
                            ' is written and Connexion returns without touching subreports.
                            crTable.ApplyLogOnInfo(crLogoninfo)
                        Catch ex As Exception
                            oReport.Dispose()
                            Response.Write(Err.Description)
                            Exit Sub
                        End Try
                        Try
                            ' After the logon is applied, Location is reassigned to itself, except
                            ' for tables whose location starts with "Command"; errors from this
                            ' step are ignored.
                            If Not crTable.Location.StartsWith("Command") Then
                                crTable.Location = crTable.Location
                            End If
                        Catch
                        End Try

                    End If

                Next i

            Next

            ' Subreports are reached through SubreportObject items in each section and opened by
            ' name, then matched and repointed in the same way as the main tables.
            subreport = New ReportDocument
            sections = oReport.ReportDefinition.Sections

            For Each section In sections

                reportObjects = section.ReportObjects

                For Each reportObject In reportObjects

                    If reportObject.Kind = ReportObjectKind.SubreportObject Then

                        subreportObject = CType(reportObject, SubreportObject)
                        subreport = subreportObject.OpenSubreport(subreportObject.SubreportName)

                        crDatabase = subreport.Database
                        crTables = crDatabase.Tables

                        For Each crTable In crTables

                            For i = 0 To nbconnect - 1

                                If T10(i, 6) = crTable.LogOnInfo.ConnectionInfo.ServerName And T10(i, 7) = crTable.LogOnInfo.ConnectionInfo.DatabaseName Then

                                    Dim xConx As CrystalDecisions.Shared.ConnectionInfo = New CrystalDecisions.Shared.ConnectionInfo

                                    crtableLogoninfo = crTable.LogOnInfo

                                    If T10(i, 5) = "True" Then
                                        xConx.IntegratedSecurity = True
                                    Else
                                        xConx.IntegratedSecurity = False
                                    End If

                                    xConx.ServerName = T10(i, 1)
                                    xConx.DatabaseName = T10(i, 2)
                                    xConx.UserID = T10(i, 3)
                                    xConx.Password = T10(i, 4)
                                    crtableLogoninfo.ConnectionInfo = xConx
                                    xConx.AllowCustomConnection = True
                                    Try
                                        crTable.ApplyLogOnInfo(crtableLogoninfo)

                                    Catch ex As Exception
                                        subreport.Dispose()
                                        Response.Write(Err.Description)
                                        Exit Sub
                                    End Try
                                    Try

                                        If Not crTable.Location.StartsWith("Command") Then
                                            crTable.Location = crTable.Location
                                        End If
                                    Catch
                                    End Try


                                End If

                            Next i

                        Next


                    End If

                Next reportObject

                ' Runs once per section and closes the most recently opened subreport, or the
                ' empty document created above if none was opened yet.
                subreport.Close()

            Next section

            crtableLogoninfo = Nothing
            crLogoninfo = Nothing

        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Applies one query-string value to a report parameter. The type string picks the conversion:
    ''' "6" and "7" are numbers, "11" text, "8" Boolean, and "9", "10" and "15" dates; other types
    ''' get nothing. Range kind "0" sets discrete values and "1" inclusive ranges, with several
    ''' values separated by "|". Each value is added to paramValues and reapplied, so the last
    ''' ApplyCurrentValues call carries the full list.
    ''' </summary>
    Private Sub Parametres(ByVal ParName As String, ByVal ParValue As String, ByVal ParType As String, ByVal ParRangeType As String, ByVal ParMultiValue As String)

        Dim u As Integer
        Dim paramFields As CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinitions
        Dim paraField As CrystalDecisions.CrystalReports.Engine.ParameterFieldDefinition
        Dim paramValues As CrystalDecisions.Shared.ParameterValues = New CrystalDecisions.Shared.ParameterValues
        Dim discreteValue As CrystalDecisions.Shared.ParameterDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue
        Dim rangeValue As CrystalDecisions.Shared.ParameterRangeValue = New CrystalDecisions.Shared.ParameterRangeValue

        Try

            paramFields = oReport.DataDefinition.ParameterFields
            paraField = paramFields.Item(ParName)

            ' paramValues starts empty on each call, so the values given here replace the
            ' parameter's current values instead of adding to them.
            paramValues.Clear()

            Select Case ParType

                Case "6", "7"

                    If ParRangeType = "0" Then

                        ' Val only reads "." as a decimal point, so "12,5" is changed to "12.5"
                        ' and gives 12.5; with the comma Val would stop and give 12.
                        ParValue = Replace(ParValue, ",", ".")

                        ' ParMultiValue arrives as "True" or "False" and is converted to Boolean
                        ' for this comparison.
                        If ParMultiValue = False Then

                            discreteValue.Value = Val(ParValue)

                            Try
                                paramValues.Add(discreteValue)
                                paraField.ApplyCurrentValues(paramValues)
                                discreteValue = Nothing
                            Catch
                                Response.Write(Err.Description)
                            End Try

                        Else

                            ParValue = Replace(ParValue, ",", ".")
                            ' Multiple numbers: "1|2||3" gives three discrete values, and empty
                            ' parts are skipped.
                            Dim tbsplitnum() As String = ParValue.Split("|")

                            For u = 0 To tbsplitnum.Length - 1
                                If Trim(tbsplitnum(u)) <> "" Then
                                    discreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue

                                    discreteValue.Value = Val(tbsplitnum(u))
                                    Try
                                        paramValues.Add(discreteValue)
                                        paraField.ApplyCurrentValues(paramValues)
                                        discreteValue = Nothing


                                    Catch
                                        Response.Write(Err.Description)
                                    End Try
                                End If
                            Next u
                        End If
                    End If

                    ' The range branch is a separate test, not an Else, so the kind string alone
                    ' decides which branch runs.
                    If ParRangeType = "1" Then

                        ' A range needs "low|high": "10|20" gives the inclusive range 10 to 20.
                        ' With fewer than two parts tbsplitnum(1) throws, and the outer Catch
                        ' leaves the parameter unset.
                        Dim tbsplitnum() As String = ParValue.Split("|")
                        Dim Pinf, Psup As String
                        Pinf = Replace(tbsplitnum(0), ",", ".")
                        Psup = Replace(tbsplitnum(1), ",", ".")

                        If ParMultiValue = True Then

                            Dim tbsplitnumM() As String = ParValue.Split("|")

                            ' Multiple ranges come in pairs: "1|5|10|20" gives the ranges 1 to 5
                            ' and 10 to 20. An odd count makes tbsplitnum(u + 1) throw on the last
                            ' pair, and the ranges added before it stay applied.
                            For u = 0 To tbsplitnumM.Length - 1 Step 2
                                Pinf = Replace(tbsplitnumM(u), ",", ".")
                                Psup = Replace(tbsplitnumM(u + 1), ",", ".")
                                rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                                With rangeValue
                                    .StartValue = Val(Pinf)
                                    .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                    .EndValue = Val(Psup)
                                    .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                End With

                                Try
                                    paramValues.Add(rangeValue)
                                    paraField.ApplyCurrentValues(paramValues)
                                    rangeValue = Nothing
                                Catch
                                    Response.Write(Err.Description)
                                End Try
                            Next u

                        Else

                            rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                            With rangeValue
                                .StartValue = Val(Pinf)
                                .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                .EndValue = Val(Psup)
                                .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                            End With

                            Try
                                paramValues.Add(rangeValue)
                                paraField.ApplyCurrentValues(paramValues)
                                rangeValue = Nothing
                            Catch
                                Response.Write(Err.Description)
                            End Try
                        End If
                    End If

                Case "11"

                    If ParRangeType = "0" Then

                        If ParMultiValue = False Then

                            ' Text values are passed on unchanged, with no trimming or conversion.
                            discreteValue.Value = ParValue
                            Try
                                paramValues.Add(discreteValue)
                                paraField.ApplyCurrentValues(paramValues)
                                discreteValue = Nothing

                            Catch
                                Response.Write(Err.Description)
                            End Try

                        Else
                            Dim tbsplitnum() As String = ParValue.Split("|")


                            For u = 0 To tbsplitnum.Length - 1

                                If Trim(tbsplitnum(u)) <> "" Then
                                    discreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue

                                    discreteValue.Value = tbsplitnum(u)

                                    Try

                                        paramValues.Add(discreteValue)
                                        paraField.ApplyCurrentValues(paramValues)
                                        discreteValue = Nothing

                                    Catch
                                        Response.Write(Err.Description)

                                    End Try
                                End If

                            Next u
                        End If
                    End If

                    If ParRangeType = "1" Then
                        ' Text ranges follow the numeric rules, "low|high" and pairs for multiple
                        ' ranges, but keep each bound as text.
                        Dim tbsplitnum() As String = ParValue.Split("|")
                        Dim Pinf As String = tbsplitnum(0)
                        Dim Psup As String = tbsplitnum(1)

                        If ParMultiValue = True Then

                            For u = 0 To tbsplitnum.Length - 1 Step 2

                                Pinf = tbsplitnum(u)
                                Psup = tbsplitnum(u + 1)
                                rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                                With rangeValue
                                    .StartValue = Pinf
                                    .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                    .EndValue = Psup
                                    .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                End With

                                Try
                                    paramValues.Add(rangeValue)
                                    paraField.ApplyCurrentValues(paramValues)
                                    rangeValue = Nothing
                                Catch
                                    Response.Write(Err.Description)
                                End Try
                            Next u

                        Else
                            rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                            With rangeValue
                                .StartValue = Pinf
                                .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                .EndValue = Psup
                                .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                            End With

                            Try
                                paramValues.Add(rangeValue)
                                paraField.ApplyCurrentValues(paramValues)
                                rangeValue = Nothing
                            Catch
                                Response.Write(Err.Description)
                            End Try
                        End If
                    End If

                Case "8"

                    If ParRangeType = "0" Then
                        ' Booleans are handled only as discrete values, converted with CBool; a
                        ' range kind sets nothing.
                        discreteValue.Value = CBool(ParValue)

                        Try

                            paramValues.Add(discreteValue)
                            paraField.ApplyCurrentValues(paramValues)
                            discreteValue = Nothing

                        Catch
                            Response.Write(Err.Description)
                        End Try
                    End If

                Case "9", "10", "15"

                    If ParRangeType = "0" Then
                        If ParMultiValue = False Then

                            ' Values containing "DATE(" are keywords resolved by MotcleParam
                            ' relative to the current time; other values are parsed by CDate with
                            ' the current culture, so the order of day and month follows the
                            ' server's settings.
                            If InStr(ParValue, "DATE(") <> 0 Then
                                discreteValue.Value = CDate(MotcleParam(ParValue))
                            Else
                                discreteValue.Value = CDate(ParValue)
                            End If

                            Try
                                paramValues.Add(discreteValue)
                                paraField.ApplyCurrentValues(paramValues)
                                discreteValue = Nothing

                            Catch
                                Response.Write(Err.Description)
                            End Try
                        Else
                            ' For multiple dates, a value that CDate cannot parse throws out of
                            ' the loop to the Catch around it, so values after it are dropped and
                            ' those added before it remain.
                            Try

                                Dim tbsplitnum() As String = ParValue.Split("|")

                                For u = 0 To tbsplitnum.Length - 1
                                    If Trim(tbsplitnum(u)) <> "" Then
                                        discreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue
                                        If InStr(tbsplitnum(u), "DATE(") <> 0 Then
                                            discreteValue.Value = CDate(MotcleParam(tbsplitnum(u)))
                                        Else
                                            discreteValue.Value = CDate(tbsplitnum(u))
                                        End If

                                        Try

                                            paramValues.Add(discreteValue)
                                            paraField.ApplyCurrentValues(paramValues)
                                            discreteValue = Nothing


                                        Catch
                                            Response.Write(Err.Description)
                                        End Try
                                    End If
                                Next u
                            Catch ex As Exception
                                Response.Write(Err.Description)
                            End Try
                        End If
                    End If

                    If ParRangeType = "1" Then
                        Dim tbsplitnum() As String = ParValue.Split("|")
                        Dim Pinf As String = tbsplitnum(0)
                        Dim Psup As String = tbsplitnum(1)

                        If ParMultiValue = True Then

                            ' Each pair of bounds may mix keywords and literal dates; for example
                            ' "DATE(3)|DATE(12)" spans the first to the last day of the current
                            ' month.
                            For u = 0 To tbsplitnum.Length - 1 Step 2

                                If InStr(tbsplitnum(u), "DATE(") <> 0 Then
                                    Pinf = MotcleParam(tbsplitnum(u))
                                Else
                                    Pinf = tbsplitnum(u)
                                End If


                                If InStr(tbsplitnum(u + 1), "DATE(") <> 0 Then
                                    Psup = MotcleParam(tbsplitnum(u + 1))
                                Else
                                    Psup = tbsplitnum(u + 1)
                                End If

                                rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                                With rangeValue
                                    .StartValue = CDate(Pinf)
                                    .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                    .EndValue = CDate(Psup)
                                    .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                End With

                                Try
                                    paramValues.Add(rangeValue)
                                    paraField.ApplyCurrentValues(paramValues)
                                    rangeValue = Nothing
                                Catch
                                    Response.Write(Err.Description)
                                End Try
                            Next u

                        Else
                            rangeValue = New CrystalDecisions.Shared.ParameterRangeValue

                            With rangeValue

                                If InStr(Pinf, "DATE(") <> 0 Then
                                    .StartValue = CDate(MotcleParam(Pinf))
                                Else
                                    .StartValue = CDate(Pinf)
                                End If
                                .UpperBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                                If InStr(Psup, "DATE(") <> 0 Then
                                    .EndValue = CDate(MotcleParam(Psup))
                                Else
                                    .EndValue = CDate(Psup)
                                End If
                                .LowerBoundType = CrystalDecisions.Shared.RangeBoundType.BoundInclusive
                            End With

                            Try
                                paramValues.Add(rangeValue)
                                paraField.ApplyCurrentValues(paramValues)
                                rangeValue = Nothing
                            Catch
                                Response.Write(Err.Description)
                            End Try
                        End If
                    End If

            End Select

            Try
                paramValues = Nothing
                discreteValue = Nothing
                rangeValue = Nothing
            Catch
            End Try

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Saves and/or streams an export. "d" and "u" name a folder and sub-folder under the export
    ''' root, and when "d" is given the file is saved there. "s" empty or "0" streams the file to
    ''' the browser; any other value releases the report and sends a page that closes its window.
    ''' </summary>
    Private Sub Exporter()
        Try
            If selectenr <> "" Then
                oReport.RecordSelectionFormula = selectenr
            End If
        Catch
        End Try

        Dim s As String = ""
        Dim user As String = ""
        Dim direxp As String = ""
        Dim rootexp As String = ""

        modesrv = ""
        Try
            direxp = Trim(UrlDecode(Request.QueryString("d")))
            user = Trim(UrlDecode(Request.QueryString("u")))
            modesrv = Trim(UrlDecode(Request.QueryString("s")))
        Catch
        End Try

        ' The root is EXPORTPATH when set, else the application folder; the folder is created only
        ' after IsUnderFolder confirms that "d" and "u" stay inside that root. Any failure here is
        ' ignored.
        If direxp <> "" Then
            Try

                If Trim(EXPORTPATH) = "" Then

                    rootexp = AppDomain.CurrentDomain.BaseDirectory
                    If IsUnderFolder(rootexp, AppDomain.CurrentDomain.BaseDirectory & "\" & direxp & "\" & user) Then
                        MkDir(AppDomain.CurrentDomain.BaseDirectory & "\" & direxp & "\" & user)
                    End If
                Else
                    rootexp = EXPORTPATH & "\"
                    If IsUnderFolder(rootexp, EXPORTPATH & "\" & direxp & "\" & user) Then
                        MkDir(EXPORTPATH & "\" & direxp & "\" & user)
                    End If
                End If

            Catch
            End Try
        End If

        Try

            UserIPP = ""

            ' Dots, colons and "%" are stripped so an IPv4 or IPv6 client address can be part of a
            ' file name.
            UserIPP = Replace(Request.UserHostAddress.ToString(), ".", "")
            UserIPP = Replace(UserIPP, ":", "")
            UserIPP = Replace(UserIPP, "%", "")

        Catch
        End Try
        Try

            ' File names join etat, the user (when saving to a folder), a timestamp and the client
            ' address, giving for example "Sales-u1-MMddyyyy-HHmmss-<address>". Anything but a
            ' full license adds "Evaluation-" in front, and French browsers get the day first in
            ' the timestamp.
            If direxp <> "" Then

                If Application("Lic") <> "-" And localpays = "fr" Then

                    s = "Evaluation-" & Etat & "-" & user & "-" & Format(Now(), "ddMMyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") = "-" And localpays = "fr" Then
                    s = Etat & "-" & user & "-" & Format(Now(), "ddMMyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") <> "-" And localpays <> "fr" Then

                    s = "Evaluation-" & Etat & "-" & user & "-" & Format(Now(), "MMddyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") = "-" And localpays <> "fr" Then
                    s = Etat & "-" & user & "-" & Format(Now(), "MMddyyyy-HHmmss") & "-" & UserIPP
                End If

                Dim exp1 As String = ""
                ' The check covers the complete target path, so "..\" in "d" or "u" cannot place
                ' the file outside the root.
                If Not IsUnderFolder(rootexp, rootexp & direxp & "\" & user & "\" & s) Then
                    Throw New UnauthorizedAccessException("Invalid export path.")
                End If
                ' formatEX picks format and extension: 0 PDF, 1 editable RTF, 2 Excel (.xls), 3
                ' Excel record (.xls), 4 rich text (.rtf), 5 Word (.doc), 6 Crystal report (.rpt),
                ' 7 Excel workbook (.xlsx), 8 RPTR (.rptr), anything else PDF. "EX7" therefore
                ' writes an .xlsx file.
                Select Case formatEX
                    Case 0

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".pdf"

                        oReport.ExportToDisk(ExportFormatType.PortableDocFormat, exp1)

                    Case 1

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".rtf"

                        oReport.ExportToDisk(ExportFormatType.EditableRTF, exp1)

                    Case 2

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".xls"

                        oReport.ExportToDisk(ExportFormatType.Excel, exp1)

                    Case 3

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".xls"

                        oReport.ExportToDisk(ExportFormatType.ExcelRecord, exp1)

                    Case 4

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".rtf"

                        oReport.ExportToDisk(ExportFormatType.RichText, exp1)

                    Case 5

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".doc"

                        oReport.ExportToDisk(ExportFormatType.WordForWindows, exp1)

                    Case 6

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".rpt"

                        oReport.ExportToDisk(ExportFormatType.CrystalReport, exp1)

                    Case 7

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".xlsx"

                        oReport.ExportToDisk(ExportFormatType.ExcelWorkbook, exp1)

                    Case 8

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".rptr"

                        oReport.ExportToDisk(ExportFormatType.RPTR, exp1)

                    Case Else

                        exp1 = rootexp & direxp & "\" & user & "\" & s & ".pdf"

                        oReport.ExportToDisk(ExportFormatType.PortableDocFormat, exp1)

                End Select
            Else

                If Application("Lic") <> "-" And localpays = "fr" Then

                    s = "Evaluation-" & Etat & "-" & Format(Now(), "ddMMyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") = "-" And localpays = "fr" Then
                    s = Etat & "-" & Format(Now(), "ddMMyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") <> "-" And localpays <> "fr" Then

                    s = "Evaluation-" & Etat & "-" & Format(Now(), "MMddyyyy-HHmmss") & "-" & UserIPP
                End If

                If Application("Lic") = "-" And localpays <> "fr" Then
                    s = Etat & "-" & Format(Now(), "MMddyyyy-HHmmss") & "-" & UserIPP
                End If

            End If


            ' With "s" empty or "0" the export is sent to the browser as an attachment named s,
            ' after turning off buffering and clearing headers and content already set, so only
            ' the file bytes go out. This also happens after a save to disk.
            If Trim(modesrv) = "0" Or Trim(modesrv) = "" Then

                Response.Buffer = False
                Response.ClearHeaders()

                Response.ClearContent()

                Select Case formatEX

                    Case 0
                        Response.ContentType = "application/pdf"
                        oReport.ExportToHttpResponse(ExportFormatType.PortableDocFormat, Response, True, s)

                    Case 1
                        Response.ContentType = "application/msword"
                        oReport.ExportToHttpResponse(ExportFormatType.EditableRTF, Response, True, s)

                    Case 2
                        Response.ContentType = "application/msexcel"
                        oReport.ExportToHttpResponse(ExportFormatType.Excel, Response, True, s)

                    Case 3
                        Response.ContentType = "application/msexcel"
                        oReport.ExportToHttpResponse(ExportFormatType.ExcelRecord, Response, True, s)

                    Case 4
                        Response.ContentType = "application/msword"
                        oReport.ExportToHttpResponse(ExportFormatType.RichText, Response, True, s)

                    Case 5
                        Response.ContentType = "application/msword"
                        oReport.ExportToHttpResponse(ExportFormatType.WordForWindows, Response, True, s)

                    Case 6
                        Response.ContentType = "application/x-rpt"
                        oReport.ExportToHttpResponse(ExportFormatType.CrystalReport, Response, True, s)

                    Case 7
                        Response.ContentType = "application/msexcel"
                        oReport.ExportToHttpResponse(ExportFormatType.ExcelWorkbook, Response, True, s)

                    Case 8
                        Response.ContentType = "application/x-rptr"
                        oReport.ExportToHttpResponse(ExportFormatType.RPTR, Response, True, s)

                    Case Else
                        Response.ContentType = "application/pdf"
                        oReport.ExportToHttpResponse(ExportFormatType.PortableDocFormat, Response, True, s)

                End Select

            Else

                ' In server-side mode the file exists only on disk, so the report is released and
                ' the response carries a page whose onload closes the browser window.
                oReport.Close()

                oReport.Dispose()

                GC.Collect()
                GC.WaitForPendingFinalizers()
                Response.Flush()

                Page.ClientScript.RegisterStartupScript(Me.GetType(), "view", "<!DOCTYPE html><html><head></head><body onload='window.close();'></body></html>", True)

                Current.Response.Write("<!DOCTYPE html><html><head></head><body onload='window.close();'></body></html>")

            End If
        Catch ex As Exception

            Response.Write(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when target, resolved to a full path, lies inside baseFolder. Backslashes
    ''' become the platform separator first, and the root gets exactly one trailing separator, so
    ''' "C:\data" does not admit "C:\data2\x"; the comparison ignores case. Example: base "C:\app"
    ''' with target "C:\app\r\..\x.xml" resolves to "C:\app\x.xml" and passes, while "C:\app\..\y"
    ''' resolves to "C:\y" and fails.
    ''' </summary>
    Private Function IsUnderFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim root As String = Path.GetFullPath(baseFolder.Replace("\"c, Path.DirectorySeparatorChar)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(target.Replace("\"c, Path.DirectorySeparatorChar)).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Turns a "DATE(n)" keyword into a date relative to the current time, returned as text for
    ''' CDate, and returns unknown text unchanged. "DATE()" is the current moment including the
    ''' time. DateSerial carries months outside 1 to 12 into the adjacent year and treats day 0 as
    ''' the last day of the previous month, which produces the first-of-month cases 1 to 9 and the
    ''' end-of-month cases 10 to 18.
    ''' </summary>
    Private Function MotcleParam(ByVal v As String) As String

        Dim resu As String = ""
        Dim result As String

        Try

            Select Case Trim(v)

                Case "DATE()"
                    resu = Now()
                ' First day of last month; in January, month 0 becomes December of the previous
                ' year.
                Case "DATE(1)"
                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month - 1, 1)
                    Catch
                    End Try
                ' First day of next month; in December, month 13 becomes January of the next year.
                Case "DATE(2)"
                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month + 1, 1)
                    Catch
                    End Try
                ' First day of the current month.
                Case "DATE(3)"
                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month, 1)
                    Catch
                    End Try
                ' Cases 4 to 9 give first days shifted by a year: 4 this month last year, 5 next
                ' month last year, 6 this month next year, 7 next month next year, 8 last month
                ' last year, 9 last month next year.
                Case "DATE(4)"
                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month, 1)
                    Catch
                    End Try
                Case "DATE(5)"
                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month + 1, 1)
                    Catch
                    End Try
                Case "DATE(6)"
                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month, 1)
                    Catch
                    End Try
                Case "DATE(7)"
                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month + 1, 1)
                    Catch
                    End Try
                Case "DATE(8)"
                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month - 1, 1)
                    Catch
                    End Try
                Case "DATE(9)"
                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month - 1, 1)
                    Catch
                    End Try
                ' Day 0 of the current month is the last day of last month; in March that is the
                ' 28th or 29th of February.
                Case "DATE(10)"
                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month, 0)
                    Catch
                    End Try

                ' Day 0 two months ahead gives the last day of next month.
                Case "DATE(11)"

                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month + 2, 0)
                    Catch
                    End Try

                ' Day 0 of next month gives the last day of the current month.
                Case "DATE(12)"

                    Try
                        resu = DateSerial(DateTime.Now.Year, DateTime.Now.Month + 1, 0)
                    Catch
                    End Try

                ' Cases 13 to 18 give month ends shifted by a year: 13 this month last year, 14
                ' next month last year, 15 this month next year, 16 last month last year, 17 last
                ' month next year, 18 next month next year.
                Case "DATE(13)"

                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month + 1, 0)
                    Catch
                    End Try

                Case "DATE(14)"

                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month + 2, 0)
                    Catch
                    End Try

                Case "DATE(15)"

                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month + 1, 0)
                    Catch
                    End Try

                Case "DATE(16)"

                    Try
                        resu = DateSerial(DateTime.Now.Year - 1, DateTime.Now.Month, 0)
                    Catch
                    End Try

                Case "DATE(17)"
                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month, 0)
                    Catch
                    End Try

                Case "DATE(18)"

                    Try
                        resu = DateSerial(DateTime.Now.Year + 1, DateTime.Now.Month + 2, 0)
                    Catch
                    End Try

                Case Else

                    resu = v

            End Select

            ' resu is a String, so each Date above has already been turned into text in the
            ' current culture; Parametres parses it back with CDate.
            result = resu

        Catch
            Return (resu)
        End Try

        Return (result)

    End Function

    ''' <summary>
    ''' Releases the report stored under the current Label1 number; any error, including an empty
    ''' Session entry, is ignored.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click

        Try
            oReport = Session("Report" & Trim(Label1.Text))
        Catch
        End Try

        Try
            oReport.Close()
            oReport.Dispose()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Response.Expires = -1
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' In export mode the report is closed and disposed and the response is flushed and ended once
    ''' the page has run; the viewer modes are left to Page_Disposed.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        Try

            If (Left(Mode, 2)) = "EX" Then
                oReport.Close()
                oReport.Dispose()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Response.Flush()
                Response.End()
                Response.Close()

                Me.Dispose()
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Records the factor the user picks in the viewer so that the postback branch of Apercu can
    ''' restore it.
    ''' </summary>
    Protected Sub myCrystalReportViewer_ViewZoom(ByVal source As Object, ByVal e As ZoomEventArgs) Handles myCrystalReportViewer.ViewZoom
        Try
            zoom = e.NewZoomFactor
        Catch
        End Try

    End Sub

End Class
