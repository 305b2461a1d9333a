' What the page does, through the real host, against the built site with a trial key.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared fixture: its key is today plus 20 in the page's day count, shown as 20 days left, and it
''' adds Params.rpt with a parameter of each type and kind tried below.
''' </summary>
Public Class TrialSite
    Inherits Site

    Public Sub New()
        MyBase.New(Days(20))
        ' By the stub's codes: Amount currency, Ids multi-value number, Span number range, Code
        ' string, Letters string range, Flag boolean, Day date, Period date-time range.
        File.WriteAllText(Root & "/reports/Params.rpt",
            "<REPORT><PARAMETER NAME=""Amount"" TYPE=""7"" KIND=""0"" MULTI=""False""/>" &
            "<PARAMETER NAME=""Ids"" TYPE=""6"" KIND=""0"" MULTI=""True""/><PARAMETER NAME=""Span"" TYPE=""6"" KIND=""1"" MULTI=""False""/>" &
            "<PARAMETER NAME=""Code"" TYPE=""11"" KIND=""0"" MULTI=""False""/><PARAMETER NAME=""Letters"" TYPE=""11"" KIND=""1"" MULTI=""False""/>" &
            "<PARAMETER NAME=""Flag"" TYPE=""8"" KIND=""0"" MULTI=""False""/><PARAMETER NAME=""Day"" TYPE=""9"" KIND=""0"" MULTI=""False""/>" &
            "<PARAMETER NAME=""Period"" TYPE=""15"" KIND=""1"" MULTI=""False""/></REPORT>")
    End Sub
End Class

''' <summary>
''' Every fact uses the one TrialSite and its cookie container, so what one fact leaves behind, a
''' cookie or a written config, the next one sees; the assembly attribute keeps them sequential.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of TrialSite)

    ''' <summary>
    ''' xml names the config and etat the report; mode E views and EXn exports in format n; each pN
    ''' passes name:value to one report parameter.
    ''' </summary>
    Private Const Example As String = "?xml=Sample&etat=Sample&mode=E&p1=Year:2024&p2=Region:North"
    Private ReadOnly site As TrialSite

    Public Sub New(ByVal site As TrialSite)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Applies old/new pairs in order to a copy of Sample.xml, an odd count throwing at changes(i +
    ''' 1), and returns ?xml=name for the caller to extend with etat and mode.
    ''' </summary>
    Private Function Config(ByVal name As String, ByVal ParamArray changes() As String) As String
        Dim text As String = File.ReadAllText(site.Root & "/Sample.xml")
        For i As Integer = 0 To changes.Length - 1 Step 2
            text = text.Replace(changes(i), changes(i + 1))
        Next
        File.WriteAllText(site.Root & "/" & name & ".xml", text)
        Return "?xml=" & name
    End Function

    ''' <summary>
    ''' TripleDES under the fixed key and IV in the provider's default CBC mode with PKCS7 padding,
    ''' then Base64: the form the tests put in place of the + in HTTPREFERER, COOKIENAME,
    ''' COOKIEVALUE and SAVEEXPORTFILE.
    ''' </summary>
    Private Shared Function Encrypt(ByVal value As String) As String
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(value)
        Return Convert.ToBase64String(New Security.Cryptography.TripleDESCryptoServiceProvider().CreateEncryptor(
            Text.Encoding.UTF8.GetBytes("KEY_PLACEHOLDER_24_BYTES"), Text.Encoding.UTF8.GetBytes("8BYTE_IV")).TransformFinalBlock(b, 0, b.Length))
    End Function

    <Fact>
    Public Sub Start_ServesTheExampleInTheViewer()
        Dim body As String = site.Send(Example).Body
        Assert.Contains("<div id=""myCrystalReportViewer""", body)
        Assert.Contains("Report Sample, 3 page(s)", body)
    End Sub

    <Fact>
    Public Sub View_ConfiguresTheViewerFromTheXmlAndShowsPageR()
        ' EXPORT 0 removes Export from the button list; ZOOMPC 2 is expected to give 75%, the
        ' third of the viewer's zoom factors; r=l shows the last of the 3 pages.
        Dim query As String = Config("View", "<EXPORT>1", "<EXPORT>0", "<ZOOMPC>3", "<ZOOMPC>2") & "&etat=Sample&mode=E"
        Dim body As String = site.Send(query & "&r=2").Body
        Assert.Matches("<title>\s*Crystal Web Viewer URL : This trial version will expire in 20 day\(s\)\.\s*</title>", body)
        Assert.Contains("Buttons: Print, Refresh, GroupTree, Search, PageNavigation, DrillUp; print mode Pdf; zoom 75%", body)
        Assert.Contains("width:800px", body)
        Assert.Contains("Page 2 of 3", body)
        Assert.Contains("Page 3 of 3", site.Send(query & "&r=l").Body)
    End Sub

    <Fact>
    Public Sub Parameters_ReachTheReportAsTypedValues()
        ' The currency 0012,50 reads the comma as decimal point and prints as 12.5, while the
        ' string Code keeps its zeros; the trailing vbLf, the newline AppendLine writes on this
        ' host, stops a longer value from matching.
        Dim body As String = site.Send("?xml=Sample&etat=Params&mode=E&p1=Amount:0012,50&p2=Code:0012").Body
        Assert.Contains("Parameter Amount: 12.5" & vbLf, body)
        Assert.Contains("Parameter Code: 0012" & vbLf, body)
    End Sub

    <Fact>
    Public Sub Parameters_NumbersTakeSeveralValuesAndRanges()
        ' The empty piece after the last bar adds no value; in the range Span the bar splits start
        ' from end, so 1,5|10 gives 1.5..10.
        Dim body As String = site.Send("?xml=Sample&etat=Params&mode=E&p1=Ids:3|4|&p2=Span:1,5|10").Body
        Assert.Contains("Parameter Ids: 3 | 4" & vbLf, body)
        Assert.Contains("Parameter Span: 1.5..10" & vbLf, body)
    End Sub

    <Fact>
    Public Sub Parameters_StringRangesBooleansAndDates()
        Dim body As String = site.Send("?xml=Sample&etat=Params&mode=E&p1=Letters:A|M&p2=Flag:false&p3=Day:DATE(3)" &
                                       "&p4=Period:2024-01-01|2024-03-31%2023:59").Body
        Assert.Contains("Parameter Letters: A..M" & vbLf, body)
        Assert.Contains("Parameter Flag: False" & vbLf, body)
        ' DATE(3) is expected to be the first of the current month, and DATE(7) below the first of
        ' the month thirteen months on, one month and one year later.
        Assert.Contains("Parameter Day: " & Today.ToString("yyyy-MM") & "-01 00:00:00" & vbLf, body)
        Assert.Contains("Parameter Period: 2024-01-01 00:00:00..2024-03-31 23:59:00" & vbLf, body)
        Dim nextMonthNextYear As String = New Date(Today.Year, Today.Month, 1).AddMonths(13).ToString("yyyy-MM-dd")
        Assert.Contains("Parameter Day: " & nextMonthNextYear & " 00:00:00" & vbLf, site.Send("?xml=Sample&etat=Params&mode=E&p1=Day:DATE(7)").Body)
    End Sub

    <Fact>
    Public Sub Connections_ChangeTheMatchingTablesOfTheReportAndItsSubreports()
        ' Orders and the subreport's OrderLines, indented two spaces by AppendTables, get
        ' ProdServer and user report; Rates gets RateServer and no user. The stub prints no
        ' password at all.
        Dim body As String = site.Send(Example).Body
        Assert.Contains("Table Orders: server ProdServer, database Sales, user report, integrated security False", body)
        Assert.Contains("  Table OrderLines: server ProdServer, database Sales, user report, integrated security False", body)
        Assert.Contains("Table Rates: server RateServer, database Rates, user , integrated security False", body)
        Assert.DoesNotContain("secret", body)
    End Sub

    <Fact>
    Public Sub AccessControl_RefusesAnotherRefererOrAWrongCookie()
        Dim byReferer As String = Config("Referer", "<HTTPREFERER>+", "<HTTPREFERER>" & Encrypt("http://portal/reports")) & "&etat=Sample&mode=E"
        Assert.Equal("<http><body><font color=red>Report: acces denied</font></body></html>", site.Send(byReferer, referer:="http://other/").Body)
        Assert.Contains("Report Sample", site.Send(byReferer, referer:="http://portal/reports").Body)
        Dim byCookie As String = Config("Cookie", "<COOKIENAME>+", "<COOKIENAME>" & Encrypt("auth"), "<COOKIEVALUE>+", "<COOKIEVALUE>" & Encrypt("42")) & "&etat=Sample&mode=E"
        ' The stored auth=41, sent in French, gets the other message; after auth=42 passes, the
        ' expired Set-Cookie drops auth from the shared container, so the last request carries
        ' none and is refused.
        Assert.Equal("<http><body><font color=red>Acces au rapport non autorise</font></body></html>", site.Send(byCookie, "fr", cookie:="auth=41").Body)
        Assert.Contains("Report Sample", site.Send(byCookie, cookie:="auth=42").Body)
        Assert.Contains("acces denied", site.Send(byCookie, cookie:="auth=; expires=Thu, 01 Jan 1970 00:00:00 GMT").Body)
    End Sub

    <Fact>
    Public Sub ExportToBrowser_SendsEachFormatAsAnAttachment()
        ' Index n follows the stub's ExportFormatType order, PortableDocFormat 0 to RPTR 8; both
        ' Excel kinds go out as msexcel, told apart by xls and xlsx.
        Dim types() As String = {"pdf", "msword", "msexcel", "msexcel", "msword", "msword", "x-rpt", "msexcel", "x-rptr"}
        Dim extensions() As String = {"pdf", "rtf", "xls", "xls", "rtf", "doc", "rpt", "xlsx", "rptr"}
        For n As Integer = 0 To 8
            Dim reply = site.Send(Example.Replace("mode=E", "mode=EX" & n))
            Assert.Equal("application/" & types(n), reply.Headers("Content-Type"))
            ' The English stamp is month first and must fall in the five minutes before now;
            ' 127001 is what the test expects for the loopback client.
            Dim name As Match = Regex.Match(reply.Headers("Content-Disposition"), "^attachment; filename=""Evaluation-Sample-(\d{8}-\d{6})-127001\." & extensions(n) & """$")
            Assert.True(name.Success, reply.Headers("Content-Disposition"))
            Assert.InRange(Date.ParseExact(name.Groups(1).Value, "MMddyyyy-HHmmss", Nothing), Now.AddMinutes(-5), Now)
            ' No < may appear, so no page HTML follows the exported text, which ends with
            ' Example's Region parameter.
            Assert.Matches("^Report Sample, 3 page\(s\)\n[^<]*Parameter Region: North\n$", reply.Body)
        Next
    End Sub

    <Fact>
    Public Sub ExportToBrowser_InFrenchDatesTheNameDayFirst()
        ' A month-first stamp would either make ParseExact throw, when its day exceeds 12, or give
        ' another date outside the window, unless day and month are equal.
        Dim disposition As String = site.Send(Example.Replace("mode=E", "mode=EX0"), "fr").Headers("Content-Disposition")
        Dim stamp As String = Regex.Match(disposition, "Evaluation-Sample-(\d{8}-\d{6})-").Groups(1).Value
        Assert.InRange(Date.ParseExact(stamp, "ddMMyyyy-HHmmss", Nothing), Now.AddMinutes(-5), Now)
    End Sub

    <Fact>
    Public Sub ExportToDisk_WritesTheFileUnderTheUserFolderAndClosesThePage()
        ' d and u place the file in out/bob with bob in its name, and the reply only closes the
        ' window; Assert.Single holds while no other fact exports for bob.
        Dim body As String = site.Send(Example.Replace("mode=E", "mode=EX1") & "&d=out&u=bob&s=1").Body
        Assert.StartsWith("<!DOCTYPE html><html><head></head><body onload='window.close();'></body></html>", body)
        Dim written As String = Assert.Single(Directory.GetFiles(site.Root & "/out/bob"))
        Assert.Matches("/Evaluation-Sample-bob-\d{8}-\d{6}-127001\.rtf$", written)
        Assert.StartsWith("Report Sample, 3 page(s)", File.ReadAllText(written))
        ' SAVEEXPORTFILE moves the same d and u folders from the site root into the saved folder.
        Dim saved As String = Config("Saved", "<SAVEEXPORTFILE>+", "<SAVEEXPORTFILE>" & Encrypt(site.Root & "/saved")) & "&etat=Sample&mode=EX1&d=out&u=ann&s=1"
        site.Send(saved)
        Assert.Single(Directory.GetFiles(site.Root & "/saved/out/ann"))
    End Sub

    <Fact>
    Public Sub Postback_KeepsTheZoomChosenInTheViewer()
        ' Copies a page's hidden __VIEWSTATE and __EVENTVALIDATION values, URL-escaped, into a
        ' form body for the next post.
        Dim form As Func(Of String, String) =
            Function(page) String.Join("&", From f In {"__VIEWSTATE", "__EVENTVALIDATION"}
                                            Select f & "=" & Uri.EscapeDataString(Regex.Match(page, "id=""" & f & """ value=""([^""]*)""").Groups(1).Value))
        Dim first As String = site.Send(Example).Body
        Assert.Contains("zoom 100%", first)
        site.Send(Example.Replace("mode=E", "mode=EX0"))
        ' The viewer's id as __EVENTTARGET routes 150 to RaisePostBackEvent, which sets the zoom
        ' and raises ViewZoom, even with an export between the first view and this post.
        Dim chosen As String = site.Send(Example, form:=form(first) & "&__EVENTTARGET=myCrystalReportViewer&__EVENTARGUMENT=150").Body
        Assert.Contains("zoom 150%", chosen)
        ' _zoom starts at 100 on each request, so 150 after a plain post comes from the state the
        ' previous page posted back.
        Dim again As String = site.Send(Example, form:=form(chosen)).Body
        Assert.Contains("zoom 150%", again)
        Assert.Contains("Report Sample", again)
    End Sub

    <Fact>
    Public Sub Errors_AreWrittenForAMissingConfigConnectionItemOrReport()
        ' Only message starts are checked: a missing config, a config without CHEMIN, a missing
        ' report wrapped by the stub's Load, and paths leaving the site folder or its reports
        ' folder, refused though the files exist.
        Assert.StartsWith("Could not find file", site.Send("?xml=Missing&etat=Sample&mode=E").Body)
        Dim noPath As String = Config("NoPath", "<CHEMIN>reports</CHEMIN>", "")
        Assert.StartsWith("<BR>Connection item of file xml not found<BR>", site.Send(noPath & "&etat=Sample&mode=E").Body)
        Assert.StartsWith("Load report failed: Could not find file", site.Send("?xml=Sample&etat=Missing&mode=E").Body)
        File.Copy(site.Root & "/Sample.xml", site.Root & "-outside.xml")
        Dim outside As String = site.Send("?xml=../../" & Path.GetFileName(site.Root) & "-outside&etat=Sample&mode=E").Body
        File.Delete(site.Root & "-outside.xml")
        Assert.StartsWith("Invalid xml path.", outside)
        File.Copy(site.Root & "/reports/Sample.rpt", site.Root & "/Outside.rpt")
        Assert.StartsWith("Invalid report path.", site.Send("?xml=Sample&etat=../Outside&mode=E").Body)
    End Sub
End Class

Public Class Licence
    <Fact>
    Public Sub FreshInstall_StartsA30DayTrial()
        ' This Haka value is expected to count as a fresh install: 30 days shown, and the key
        ' rewritten to Days(30), polled forty times at 250 ms.
        Using site As New Site("25147584")
            Dim body As String = site.Send("?xml=Sample&etat=Sample&mode=E").Body
            Assert.Matches("<title>\s*Crystal Web Viewer URL : This trial version will expire in 30 day\(s\)\.\s*</title>", body)
            Assert.Contains("Report Sample", body)
            For i As Integer = 1 To 40
                If File.ReadAllText(site.Key).Contains(">" & Site.Days(30) & "<") Then Return
                Threading.Thread.Sleep(250)
            Next
            Assert.Contains(">" & Site.Days(30) & "<", File.ReadAllText(site.Key))
        End Using
    End Sub

    <Fact>
    Public Sub NoKey_RefusesEveryRequest()
        Using site As New Site(Nothing)
            For i As Integer = 1 To 2
                Dim body As String = site.Send("?xml=Sample&etat=Sample&mode=E").Body
                Assert.StartsWith("The product is not correctly installed. (err 9011)", body)
                Assert.DoesNotContain("Report Sample", body)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExpiredOrTooFarAheadTrial_IsRefused()
        ' Days(0) has expired; Days(31), one beyond the 30 a fresh install gets, is refused with
        ' err 9012.
        Using site As New Site(Site.Days(0))
            Dim body As String = site.Send("?xml=Sample&etat=Sample&mode=E").Body
            Assert.StartsWith("Your version of evaluation expired.", body)
            Assert.DoesNotContain("Report Sample", body)
            Assert.StartsWith("Votre version d'évaluation a expirée.", site.Send("?xml=Sample&etat=Sample&mode=E", "fr").Body)
        End Using
        Using site As New Site(Site.Days(31))
            Assert.StartsWith("The product is not correctly installed. (err 9012)", site.Send("?xml=Sample&etat=Sample&mode=E").Body)
        End Using
    End Sub
End Class
