Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Starts the example site with example/run on a free loopback port and stops it (its whole
''' process group) at the end.
''' </summary>
Public NotInheritable Class ExampleSite
    Implements IDisposable

    ''' <summary>
    ''' Path of the repository root; Browser.ImageOf looks under it for src/Resources to name the
    ''' images the page shows.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' Set once, by the constructor, to the first loopback address the script printed; every
    ''' Browser request goes to it.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' The setsid process. Its Id is also the id of the process group that Dispose signals.
    ''' </summary>
    Private ReadOnly _Run As Process
    ''' <summary>
    ''' Collects every stdout and stderr line. Event-handler threads write to it while the
    ''' constructor's loop reads it, so both lock on it.
    ''' </summary>
    Private ReadOnly _Output As New StringBuilder
    ''' <summary>
    ''' The cube file, parsed apart from the site. Sum reads expected figures from it without going
    ''' through the control.
    ''' </summary>
    Private ReadOnly _Cube As New XmlDocument

    Public Sub New()
        Root = TestFiles.Root
        _Cube.Load(TestFiles.CubeFile)

        ' Binding port 0 lets the system choose an unused loopback port. The listener stops at
        ' once so the script can bind that port itself.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()

        ' setsid makes the script lead a process group of its own, so Dispose stops it all.
        Dim psi As New ProcessStartInfo("setsid", "bash example/run " & port)
        psi.WorkingDirectory = Root
        psi.UseShellExecute = False
        ' Standard input is redirected and then closed, so the script reads end of input instead
        ' of waiting on the test's console.
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        _Run = Process.Start(psi)
        _Run.StandardInput.Close()
        ' The handlers are attached before reading begins, so every line the script writes reaches
        ' _Output.
        AddHandler _Run.OutputDataReceived, AddressOf OnOutput
        AddHandler _Run.ErrorDataReceived, AddressOf OnOutput
        _Run.BeginOutputReadLine()
        _Run.BeginErrorReadLine()

        ' Polls every 200 ms for up to five minutes. It gives up earlier if the script exits
        ' without printing an address.
        Dim deadline As Date = Date.UtcNow.AddMinutes(5)
        Do
            SyncLock _Output
                Dim m As Match = Regex.Match(_Output.ToString(), "http://127\.0\.0\.1:\d+/\S+")
                If m.Success Then
                    Url = m.Value
                    Exit Do
                End If
            End SyncLock
            ' A constructor that throws leaves the test framework nothing to dispose, so the
            ' process group is stopped here first. The message carries the script's whole output.
            If _Run.HasExited OrElse Date.UtcNow > deadline Then
                Dispose()
                Throw New InvalidOperationException("example/run did not serve the page: " & _Output.ToString())
            End If
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' Runs on a pool thread for each line. At end of stream e.Data is Nothing, and AppendLine then
    ''' adds an empty line.
    ''' </summary>
    Private Sub OnOutput(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        SyncLock _Output
            _Output.AppendLine(e.Data)
        End SyncLock
    End Sub

    ''' <summary>
    ''' If the script is still running, "kill -TERM -- -id" signals the whole process group whose id
    ''' is the setsid process's id. The wait that follows returns after 30 seconds even if something
    ''' is still running.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _Run.HasExited Then Return
        Process.Start("kill", "-TERM -- -" & _Run.Id).WaitForExit()
        _Run.WaitForExit(30000)
    End Sub

    ''' <summary>
    ''' Sums one measure (0 Sales Amount, 1 Quantity) of the cube file's facts whose leaf members
    ''' lie under the given members; Nothing stands for all of a dimension.
    ''' </summary>
    Public Function Sum(ByVal measure As Integer, ByVal product() As String, ByVal time() As String, ByVal channel() As String) As Decimal
        ' The measure index picks one field of the fact's semicolon-separated Values. For example,
        ' "120.5;3" adds 3 when measure is 1.
        Dim total As Decimal = 0
        For Each f As XmlElement In _Cube.SelectNodes("/Cube/Fact")
            If Under(_Cube, "Product", f.GetAttribute("Product"), product) AndAlso Under(_Cube, "Time", f.GetAttribute("Time"), time) _
                AndAlso Under(_Cube, "Channel", f.GetAttribute("Channel"), channel) Then
                total += Decimal.Parse(f.GetAttribute("Values").Split(";"c)(measure), CultureInfo.InvariantCulture)
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Nothing means the dimension is unrestricted. Otherwise the leaf's Member element is found
    ''' under the named Dimension, and the walk climbs through Member ancestors until it reaches the
    ''' Dimension element. For example, with members {"Bikes"}, a leaf under Mountain Bikes under
    ''' Bikes matches on the third step. A leaf that is not found gives False. The names sit inside
    ''' XPath quotes, so they must not contain an apostrophe.
    ''' </summary>
    Private Shared Function Under(ByVal doc As XmlDocument, ByVal dimension As String, ByVal leaf As String, ByVal members() As String) As Boolean
        If members Is Nothing Then Return True
        Dim m As XmlElement = doc.SelectSingleNode("/Cube/Dimension[@Name='" & dimension & "']//Member[@Name='" & leaf & "']")
        Do While m IsNot Nothing AndAlso m.Name = "Member"
            If members.Contains(m.GetAttribute("Name")) Then Return True
            m = TryCast(m.ParentNode, XmlElement)
        Loop
        Return False
    End Function

End Class

''' <summary>
''' One user of the example page: keeps the session cookie and the last page, and posts the form
''' back as a browser does.
''' </summary>
Friend NotInheritable Class Browser

    ''' <summary>
    ''' Shared by every Browser, so each image address is downloaded and compared only once per test
    ''' run. Callers lock it because Browsers in different tests can use it at once.
    ''' </summary>
    Private Shared ReadOnly ImageNames As New Dictionary(Of String, String)
    Private ReadOnly _Site As ExampleSite
    ''' <summary>
    ''' Holds the session cookie, so each Browser is its own session on the site.
    ''' </summary>
    Private ReadOnly _Cookies As New CookieContainer
    ''' <summary>Form values changed on the page since it came (check boxes, script updates).</summary>
    Private ReadOnly _Changed As New Dictionary(Of String, String)
    ''' <summary>
    ''' The last page received. Each Post replaces it, and ExpandNode splices callback HTML into it.
    ''' </summary>
    Public Html As String

    Public Sub New(ByVal site As ExampleSite)
        _Site = site
        ' With no fields, Send makes a GET, as a first visit does.
        Html = Send(_Site.Url, Nothing)
    End Sub

    ''' <summary>The control's output as text: tags and scripts dropped, spaces collapsed.</summary>
    Public Function Text() As String
        ' Cuts the page at the opening "<" of the element with id Pivot_ScrollLeft, dropping
        ' everything before it. It then removes scripts, turns tags into spaces, decodes entities
        ' and turns char 160 into a space. For example, "<td>Bikes&nbsp;Subtotal</td>" gives
        ' "Bikes Subtotal".
        Dim s As String = Html.Substring(Html.LastIndexOf("<", Html.IndexOf("id=""Pivot_ScrollLeft""")))
        s = Regex.Replace(s, "<script\b.*?</script>", " ", RegexOptions.Singleline)
        s = WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", " ")).Replace(ChrW(160), " ")
        Return Regex.Replace(s, "\s+", " ").Trim()
    End Function

    ''' <summary>The Value attributes of the data cells, in page order; "" for an empty cell.</summary>
    Public Function Values(Optional ByVal rowLabel As String = Nothing) As List(Of String)
        ' A row label limits the search to the text from the first cell whose whole text is that
        ' label up to the end of its row. The &nbsp; spelling is tried first, then the plain one.
        ' In the pattern the Value attribute's "=..." part is optional. So `<td class="dataRow1"
        ' Value="12.5"` gives "12.5", and `<td class="dataRow1" Value` gives "".
        Dim s As String = Html
        If rowLabel IsNot Nothing Then
            Dim i As Integer = Html.IndexOf(">" & rowLabel.Replace(" ", "&nbsp;") & "<")
            If i < 0 Then i = Html.IndexOf(">" & rowLabel & "<")
            s = Html.Substring(i, Html.IndexOf("</tr>", i) - i)
        End If
        Return (From m As Match In Regex.Matches(s, "<td class=""dataRow[^""]*"" Value(?:=""([^""]*)"")?") Select m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The texts of the data cells, in page order.</summary>
    Public Function CellTexts() As List(Of String)
        ' A data cell whose content holds any tag does not match and is left out of the list.
        Return (From m As Match In Regex.Matches(Html, "<td class=""dataRow[^>]*>([^<]*)</td>") Select m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The names of the image buttons in the header cell of a member caption.</summary>
    Public Function Images(ByVal caption As String) As List(Of String)
        ' Takes the first cell whose whole text is the caption, from its "<td" up to the caption.
        ' Only image buttons placed before the caption are found.
        Dim i As Integer = Html.IndexOf(">" & caption & "<")
        Dim cell As String = Html.Substring(Html.LastIndexOf("<td", i), i - Html.LastIndexOf("<td", i))
        Return (From m As Match In Regex.Matches(cell, "<input type=""image"" name=""([^""]+)""") Select m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The MemberID attributes of the page's image buttons and links.</summary>
    Public Function MemberIDs() As List(Of Integer)
        Return (From m As Match In Regex.Matches(Html, "MemberID=""(\d+)""") Select CInt(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>Which of the library's images (src/Resources) an image button shows.</summary>
    Public Function ImageOf(ByVal name As String) As String
        ' The pattern needs name before src in the tag. The downloaded bytes are compared with
        ' each gif in src/Resources, and the result is the matching file's name without extension,
        ' or Nothing. The lock is held during the download, so two Browsers never fetch the same
        ' address twice.
        Dim src As String = WebUtility.HtmlDecode(Regex.Match(Html, "name=""" & Regex.Escape(name) & """[^>]* src=""([^""]+)""").Groups(1).Value)
        SyncLock ImageNames
            If Not ImageNames.ContainsKey(src) Then
                Dim bytes() As Byte = New WebClient().DownloadData(New Uri(New Uri(_Site.Url), src))
                ImageNames(src) = (From f In Directory.GetFiles(Path.Combine(_Site.Root, "src", "Resources"), "*.gif")
                                   Where File.ReadAllBytes(f).SequenceEqual(bytes) Select Path.GetFileNameWithoutExtension(f)).FirstOrDefault()
            End If
            Return ImageNames(src)
        End SyncLock
    End Function

    ''' <summary>A link: its javascript:__doPostBack(target, argument), as the page's script posts it.</summary>
    Public Sub Click(ByVal linkText As String)
        ' The first anchor whose text, with tags stripped, entities decoded and spaces trimmed,
        ' equals linkText is used. Its attributes are decoded first, so an encoded quote becomes '
        ' before the __doPostBack arguments are read.
        For Each m As Match In Regex.Matches(Html, "<a\b([^>]*)>(.*?)</a>", RegexOptions.Singleline)
            If WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "<[^>]*>", "")).Trim() = linkText Then
                Dim a As Match = Regex.Match(WebUtility.HtmlDecode(m.Groups(1).Value), "__doPostBack\('([^']*)','([^']*)'\)")
                Post("__EVENTTARGET", a.Groups(1).Value, "__EVENTARGUMENT", a.Groups(2).Value)
                Return
            End If
        Next
        Throw New InvalidOperationException("No link " & linkText & " in " & Text())
    End Sub

    Public Sub ClickImage(ByVal name As String)
        ' A clicked image input submits name.x and name.y coordinates. ASP.NET recognises the
        ' click by these fields, whatever their values.
        Post(name & ".x", "4", name & ".y", "5")
    End Sub

    Public Sub Submit(ByVal buttonText As String)
        ' The pressed submit button is sent with its value. The text must match exactly, including
        ' spaces, as in "  OK  ".
        Post(Regex.Match(Html, "<input type=""submit"" name=""([^""]+)"" value=""" & buttonText & """").Groups(1).Value, buttonText)
    End Sub

    ''' <summary>Ticks the tree node's check box.</summary>
    Public Sub Check(ByVal nodeText As String)
        ' The page's check box stays unticked in Html. Recording "on" in _Changed makes FormFields
        ' send it until the next Post.
        _Changed(Regex.Match(Html, "<input name=""([^""]+)"" type=""checkbox"" /><a [^>]*>" & nodeText & "</a>").Groups(1).Value) = "on"
    End Sub

    ''' <summary>
    ''' Expands a tree node as the TreeView's script does: a client callback that loads the
    ''' children, whose HTML goes into the node's span, then the new validation and expand states.
    ''' Returns the callback's HTML.
    ''' </summary>
    Public Function ExpandNode(ByVal nodeText As String) As String
        ' The first argument of TreeView_ToggleExpand names the tree: it prefixes the _data.uid
        ' variable, the ExpandStates field and the node's span id. The second argument completes
        ' the span id. All arguments after the first, joined with "|", become __CALLBACKPARAM.
        Dim a() As String = Regex.Match(WebUtility.HtmlDecode(Html), "TreeView_ToggleExpand \(([^)]*)\)""><img alt=""Expand " & nodeText & """").Groups(1).Value.Split(","c)
        a = a.Select(Function(x) x.Trim().Trim("'"c)).ToArray()
        Dim uid As String = Regex.Match(Html, a(0) & "_data\.uid = ""([^""]+)""").Groups(1).Value
        Dim fields As List(Of KeyValuePair(Of String, String)) = FormFields()
        fields.Add(New KeyValuePair(Of String, String)("__CALLBACKID", uid))
        fields.Add(New KeyValuePair(Of String, String)("__CALLBACKPARAM", String.Join("|", a, 1, a.Length - 1)))
        Dim r As String = Send(_Site.Url, fields)
        ' The reply is "n|", then n characters of new event validation, then the children's HTML.
        ' For example, "3|abc<div>..." gives validation "abc" and data "<div>...".
        Dim n As Integer = CInt(r.Substring(0, r.IndexOf("|")))
        _Changed("__EVENTVALIDATION") = r.Substring(r.IndexOf("|") + 1, n)
        ' Replaces any earlier expand state, so only the node expanded last is recorded.
        _Changed(a(0) & "_ExpandStates") = "|" & a(1) & "|"
        Dim data As String = r.Substring(r.IndexOf("|") + 1 + n)
        Dim span As String = "<span id=""" & a(0) & "_" & a(1) & """ style=""display:none;"">"
        ' Splicing the children into Html lets later Check, Click and FormFields calls see the
        ' loaded nodes. Text ignores the span's display:none.
        Html = Html.Replace(span, span & data)
        Return data
    End Function

    ''' <summary>
    ''' Takes key and value pairs. Each key first removes any field of that name, so, for example,
    ''' the page's empty hidden __EVENTTARGET is replaced.
    ''' </summary>
    Private Sub Post(ByVal ParamArray pairs() As String)
        Dim fields As List(Of KeyValuePair(Of String, String)) = FormFields()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Dim key As String = pairs(i)
            fields.RemoveAll(Function(f) f.Key = key)
            fields.Add(New KeyValuePair(Of String, String)(key, pairs(i + 1)))
        Next
        ' The page that comes back reflects these changes, so they are dropped rather than sent
        ' again.
        _Changed.Clear()
        Html = Send(_Site.Url, fields)
    End Sub

    ''' <summary>What the form submits: hidden and text fields, ticked check boxes, changed values.</summary>
    Private Function FormFields() As List(Of KeyValuePair(Of String, String))
        ' Names held in _Changed are skipped during the scan and appended afterwards, so a changed
        ' value replaces the page's value. Hidden and text inputs always go; a check box goes only
        ' when it carries checked, with "on" as its default value. Submit and image inputs are
        ' left to Post.
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim type As String = Attr(m.Value, "type")
            Dim name As String = Attr(m.Value, "name")
            If name Is Nothing OrElse _Changed.ContainsKey(name) Then Continue For
            If type = "hidden" OrElse type = "text" OrElse (type = "checkbox" AndAlso Regex.IsMatch(m.Value, "\schecked\b")) Then
                fields.Add(New KeyValuePair(Of String, String)(name, If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))))
            End If
        Next
        For Each c As KeyValuePair(Of String, String) In _Changed
            fields.Add(c)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' The attribute must follow whitespace and be double-quoted, so "data-name=" is not read as
    ''' name. Nothing means the attribute is absent.
    ''' </summary>
    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>
    ''' Fields of Nothing make a GET; otherwise the fields are posted URL-encoded as UTF-8. Every
    ''' request shares this Browser's cookies.
    ''' </summary>
    Private Function Send(ByVal url As String, ByVal fields As List(Of KeyValuePair(Of String, String))) As String
        Dim req As HttpWebRequest = WebRequest.Create(url)
        req.CookieContainer = _Cookies
        If fields IsNot Nothing Then
            Dim body() As Byte = Encoding.UTF8.GetBytes(String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value))))
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Using s As Stream = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Try
            Using resp As WebResponse = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
                Return r.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using r As New StreamReader(ex.Response.GetResponseStream())
                Dim page As String = Regex.Replace(r.ReadToEnd(), "<(style|script)\b.*?</\1>", "", RegexOptions.Singleline)
                Throw New InvalidOperationException(ex.Message & ": " & Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(page, "<[^>]*>", " ")), "\s+", " "))
            End Using
        End Try
    End Function

End Class

''' <summary>
''' The control's jobs, run on the example page the way its user runs them.
''' </summary>
Public Class ExampleTests
    Implements IClassFixture(Of ExampleSite)

    ''' <summary>
    ''' As an xUnit class fixture, one site serves all tests of this class and is disposed after
    ''' them. Each test makes its own Browser, and so its own session.
    ''' </summary>
    Private ReadOnly _Site As ExampleSite

    Public Sub New(ByVal site As ExampleSite)
        _Site = site
    End Sub

    ''' <summary>
    ''' Format "0.####" gives up to four decimals without trailing zeros or separators, for example
    ''' 1234.50 becomes "1234.5". This is the form the Value attributes must match.
    ''' </summary>
    Private Function Sums(ByVal product() As String, ByVal time As String(), ByVal channel() As String) As String()
        Return {_Site.Sum(0, product, time, channel).ToString("0.####", CultureInfo.InvariantCulture), _Site.Sum(1, product, time, channel).ToString("0.####", CultureInfo.InvariantCulture)}
    End Function

    ''' <summary>A row's values under 2025, 2026 and Time Total, from the cube file.</summary>
    Private Function YearRow(ByVal product() As String, Optional ByVal channel() As String = Nothing) As List(Of String)
        ' Six values in column order: the 2025 pair, the 2026 pair and the Time Total pair, each
        ' Sales Amount then Quantity.
        Return Sums(product, {"2025"}, channel).Concat(Sums(product, {"2026"}, channel)).Concat(Sums(product, Nothing, channel)).ToList()
    End Function

    <Fact>
    Public Sub ShowsTheGrid()
        Dim b As New Browser(_Site)
        Dim t As String = b.Text()
        Assert.Contains("Channel: All Channels", t)
        Assert.Contains("Year 2025 2026 Time Total Category Sales Amount Quantity Sales Amount Quantity Sales Amount Quantity Bikes", t)
        Assert.Contains("Accessories", t)
        Assert.Contains("Clothing", t)
        Assert.Equal(YearRow({"Bikes"}), b.Values("Bikes"))
        Assert.Equal(YearRow(Nothing), b.Values("Product Total"))
        Dim values As List(Of String) = b.Values(), texts As List(Of String) = b.CellTexts()
        ' Four rows (Bikes, Accessories, Clothing, Product Total) of six values each.
        Assert.Equal(24, values.Count)
        For i As Integer = 0 To values.Count - 1
            ' Even indexes are Sales Amount, shown with two decimals; odd indexes are Quantity, a
            ' whole number. The cells at indexes 0 and 13 are expected to read Demo instead.
            Dim shown As String = Decimal.Parse(values(i), CultureInfo.InvariantCulture).ToString(If(i Mod 2 = 0, "#,##0.00", "#,##0"), CultureInfo.InvariantCulture)
            Assert.Equal(If(i Mod 13 = 0, "Demo", shown), texts(i))
        Next
    End Sub

    <Fact>
    Public Sub ExpandsARowAndAColumnMember()
        Dim b As New Browser(_Site)
        Assert.Equal("expand", b.ImageOf(b.Images("Bikes")(0)))
        b.ClickImage(b.Images("Bikes")(0))
        Assert.Contains("Category Subcategory Sales Amount", b.Text())
        Assert.Contains("Bikes Mountain Bikes", b.Text())
        Assert.Contains("Road Bikes", b.Text())
        Assert.Contains("Touring Bikes", b.Text())
        ' After expanding, the row captioned Bikes carries its first child, Mountain Bikes, and
        ' the Subtotal row carries the Bikes total.
        Assert.Equal(YearRow({"Mountain Bikes"}), b.Values("Bikes"))
        Assert.Equal(YearRow({"Bikes"}), b.Values("Bikes Subtotal"))
        Assert.Equal("shrink", b.ImageOf(b.Images("Bikes")(0)))

        b.ClickImage(b.Images("2025")(0))
        Assert.Contains("Year Quarter 2025 2026 Time Total 2025 Q1 2025 Q2 2025 Q3 2025 Q4 2025 Subtotal Category", b.Text())
        Dim expected As New List(Of String)
        ' The expanded column set is four quarters, the 2025 subtotal, 2026 and Time Total: seven
        ' pairs, fourteen values.
        For Each q As String In {"2025 Q1", "2025 Q2", "2025 Q3", "2025 Q4", "2025", "2026"}
            expected.AddRange(Sums({"Bikes"}, {q}, Nothing))
        Next
        expected.AddRange(Sums({"Bikes"}, Nothing, Nothing))
        Assert.Equal(expected, b.Values("Bikes Subtotal"))
    End Sub

    <Fact>
    Public Sub ShrinksAMemberAgain()
        Dim b As New Browser(_Site)
        Dim grid As String = b.Text()
        b.ClickImage(b.Images("Clothing")(0))
        b.ClickImage(b.Images("2026")(0))
        Assert.Contains("Clothing Jerseys", b.Text())
        Assert.Contains("2026 Q4 2026 Subtotal", b.Text())
        b.ClickImage(b.Images("2026")(0))
        Assert.DoesNotContain("2026 Q4", b.Text())
        Assert.Contains("Clothing Jerseys", b.Text())
        b.ClickImage(b.Images("Clothing")(0))
        ' Shrinking the column and then the row must give back the first grid's text exactly.
        Assert.Equal(grid, b.Text())
    End Sub

    <Fact>
    Public Sub DrillsDownIntoAMember()
        Dim b As New Browser(_Site)
        b.Click("Bikes")
        Dim t As String = b.Text()
        Assert.Contains("Category Subcategory Sales Amount Quantity Sales Amount Quantity Sales Amount Quantity Bikes Mountain Bikes", t)
        Assert.Contains("Bikes Subtotal", t)
        Assert.DoesNotContain("Accessories", t)
        Assert.DoesNotContain("Product Total", t)
        Assert.Equal({"drillup"}, b.Images("Bikes").Select(Function(n) b.ImageOf(n)))
        ' Drilling into a row member resets only the vertical scroll. Drilling into a column
        ' member resets the horizontal scroll.
        Assert.Contains("PivotForm.Pivot_ScrollTop.value=""0"";SetScrollStatus(", b.Html)
        Assert.DoesNotContain("Pivot_ScrollLeft.value=""0""", b.Html)

        b.Click("2026")
        t = b.Text()
        Assert.Contains("Year Quarter 2026 2026 Q1 2026 Q2 2026 Q3 2026 Q4 2026 Subtotal Category", t)
        Assert.DoesNotContain("2025", t)
        Assert.Equal({"drillup"}, b.Images("2026").Select(Function(n) b.ImageOf(n)))
        ' The first eight values are the four 2026 quarters' pairs, so the 2026 subtotal pair
        ' follows them.
        Assert.Equal(Sums({"Bikes"}, {"2026"}, Nothing), b.Values("Bikes Subtotal").Skip(8))
        Assert.Contains("PivotForm.Pivot_ScrollLeft.value=""0"";SetScrollStatus(", b.Html)
    End Sub

    <Fact>
    Public Sub DrillsUpAgain()
        Dim b As New Browser(_Site)
        Dim grid As String = b.Text()
        b.Click("Accessories")
        Assert.DoesNotContain("Bikes", b.Text())
        Dim up As String = b.Images("Accessories")(0)
        Assert.Equal("drillup", b.ImageOf(up))
        b.ClickImage(up)
        Assert.Equal(grid, b.Text())
        Assert.Contains("PivotForm.Pivot_ScrollTop.value=""0"";SetScrollStatus(", b.Html)
    End Sub

    <Fact>
    Public Sub OpensTheFilterTree()
        Dim b As New Browser(_Site)
        b.Click("Channel: All Channels")
        ' While the filter tree is open, the grid is replaced and the page text is only the tree.
        Assert.Equal("Channel All Channels", b.Text())
        Assert.Equal("close", b.ImageOf(Regex.Match(b.Html, "<input type=""image"" name=""([^""]+)""").Groups(1).Value))
        Assert.Matches("type=""submit"" name=""[^""]+"" value=""  OK  "" /><input type=""submit"" name=""[^""]+"" value=""Cancel""", b.Html)
        Assert.Matches("<input name=""[^""]+"" type=""checkbox"" /><a [^>]*>All Channels</a>", b.Html)

        b = New Browser(_Site)
        b.Click("Year")
        Assert.Equal("Time All Periods", b.Text())
    End Sub

    <Fact>
    Public Sub LoadsTreeNodesOnDemand()
        Dim b As New Browser(_Site)
        b.Click("Channel: All Channels")
        Assert.DoesNotContain("Store", b.Html)
        Dim children As String = b.ExpandNode("All Channels")
        Dim names As IEnumerable(Of String) = From m As Match In Regex.Matches(children, "type=""checkbox"" /><a [^>]*>([^<]+)</a>") Select m.Groups(1).Value
        Assert.Equal({"Store", "Online", "Reseller"}, names)
        Assert.Equal("Channel All Channels Store Online Reseller", b.Text())

        ' The ID counter that the loaded nodes left in this session must not set back the one
        ' that every user's members draw on: after this user's next postback, another user's new
        ' members still get IDs above all that it had.
        Dim other As New Browser(_Site)
        ' Every ID on the other user's page after its postback must exceed its largest earlier ID.
        Dim before As Integer = other.MemberIDs().Max()
        b.Submit("Cancel")
        other.ClickImage(other.Images("Bikes")(0))
        Assert.True(other.MemberIDs().Min() > before)
    End Sub

    <Fact>
    Public Sub FiltersOnTwoCheckedMembers()
        Dim b As New Browser(_Site)
        b.Click("Channel: All Channels")
        b.ExpandNode("All Channels")
        b.Check("Store")
        b.Check("Online")
        b.Submit("  OK  ")
        Dim channels() As String = {"Store", "Online"}
        Assert.Contains("Channel: Store, Online Year 2025", b.Text())
        Assert.Equal(YearRow({"Bikes"}, channels), b.Values("Bikes"))
        Assert.Equal(YearRow({"Clothing"}, channels), b.Values("Clothing"))
        Assert.Equal(YearRow(Nothing, channels), b.Values("Product Total"))
        ' Shows that the two-channel filter really changed the totals.
        Assert.NotEqual(YearRow(Nothing), b.Values("Product Total"))
    End Sub

    <Fact>
    Public Sub FiltersOnOneSelectedNode()
        Dim b As New Browser(_Site)
        b.Click("Category")
        Assert.Equal("Product All Products", b.Text())
        b.ExpandNode("All Products")
        ' Clicking a node's link, rather than its check box, filters on that single member, so
        ' Product Total equals Accessories.
        b.Click("Accessories")
        Dim t As String = b.Text()
        Assert.Contains("Channel: All Channels", t)
        Assert.DoesNotContain("Bikes", t)
        Assert.DoesNotContain("Clothing", t)
        Assert.Equal(YearRow({"Accessories"}), b.Values("Accessories"))
        Assert.Equal(YearRow({"Accessories"}), b.Values("Product Total"))
    End Sub

    <Fact>
    Public Sub CancelLeavesTheFilterUnchanged()
        Dim b As New Browser(_Site)
        Dim grid As String = b.Text()
        b.Click("Channel: All Channels")
        b.ExpandNode("All Channels")
        b.Check("Reseller")
        b.Submit("Cancel")
        Assert.Equal(grid, b.Text())

        b.Click("Category")
        ' The first image button on the open tree is its close button. Closing without OK must
        ' leave the grid as before.
        b.ClickImage(Regex.Match(b.Html, "<input type=""image"" name=""([^""]+)""").Groups(1).Value)
        Assert.Equal(grid, b.Text())
    End Sub

End Class
