Imports System.IO.Compression
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the started site over HTTP and reads back what its pages, PDFs and workbooks hold.
''' </summary>
Public Class Site
    ''' <summary>
    ''' SITE_URL overrides the address of the started site. The value must end in "/", because
    ''' PageUrl and Download append paths to it directly.
    ''' </summary>
    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8105/")
    ''' <summary>
    ''' Found once per test run, this is the site's src folder. Report files, Web.config and the
    ''' ../run log are all reached from it.
    ''' </summary>
    Public Shared ReadOnly Folder As String = FindFolder()
    ''' <summary>
    ''' One jar per Site keeps the ASP.NET session cookie, so a PostBack reaches the session that an
    ''' earlier GetPage set up.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly Client As HttpClient

    Public Sub New()
        ' The two-minute timeout replaces HttpClient's default of 100 seconds.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.Timeout = TimeSpan.FromSeconds(120)}
    End Sub

    Private Shared Function FindFolder() As String
        Dim dir = AppContext.BaseDirectory
        ' This climbs from the test output folder until a parent holds src/Web.config. If none
        ' does, GetDirectoryName at the root returns Nothing, and Path.Combine then throws.
        Do Until File.Exists(Path.Combine(dir, "src", "Web.config"))
            ' TrimEnd is needed because BaseDirectory ends in a separator. Without it,
            ' GetDirectoryName would return the same folder and the loop would never end.
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(dir, "src")
    End Function

    ''' <summary>The page's address for ReportResult, ReportFor and "key=value&amp;…" parameters.</summary>
    Public Shared Function PageUrl(result As Integer, reportFor As String, query As String) As String
        ' Empty pieces, such as one left by a trailing "&", are dropped. Keys stay raw and values
        ' are escaped. The value is everything after the first "=", so
        ' "SelectionFormula={PO.Proj_No} EQ 1" keeps its braces and spaces as %7B and %20. A piece
        ' with no "=" is repeated as its own value, so "X" becomes "X=X".
        Dim parts = query.Split("&"c).Where(Function(p) p <> "").Select(Function(p) p.Split("="c)(0) & "=" & Uri.EscapeDataString(p.Substring(p.IndexOf("="c) + 1)))
        ' ReportFor is escaped as well, so a trailing space in "Issue Requst Slip Browse " reaches
        ' the page as %20.
        Return Url & "SiteViewBrowseReport.aspx?ReportResult=" & result & "&ReportFor=" & Uri.EscapeDataString(reportFor) & "&" & String.Join("&", parts)
    End Function

    Public Function GetPage(result As Integer, reportFor As String, query As String) As String
        ' The request is blocked on synchronously. GetStringAsync throws on a non-success status,
        ' so a server error fails the test at once.
        Return Client.GetStringAsync(PageUrl(result, reportFor, query)).Result
    End Function

    ''' <summary>Posts a page's form back to address.</summary>
    Public Function PostBack(page As String, address As String) As String
        ' Only hidden inputs whose names begin with "__", such as __VIEWSTATE, are posted back.
        ' The pattern relies on the attribute order type, name, id, value, and ToDictionary throws
        ' if a name appears twice.
        Dim fields = Regex.Matches(page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' The address may be a different report's URL, which lets a test see whether the page
        ' answers from its session or from that address's query.
        Return Client.PostAsync(address, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Function Download(fileName As String) As Byte()
        ' Segments are split on backslashes, empty ones dropped and each one escaped. So "\x\y
        ' z.pdf" becomes Url & "x/y%20z.pdf".
        Dim address = Url & String.Join("/", fileName.Split("\"c).Where(Function(p) p <> "").Select(AddressOf Uri.EscapeDataString))
        Return Client.GetByteArrayAsync(address).Result
    End Function

    Public Shared Function Message(page As String) As String
        ' When there is no lblMessage span, the result is an empty string, which the tests treat
        ' as "no error". The text ends at the first "<".
        Return WebUtility.HtmlDecode(Regex.Match(page, "<span id=""lblMessage"">([^<]*)</span>").Groups(1).Value)
    End Function

    ''' <summary>What the viewer shows of a part of the report (report-file, selection-formula, formula-fields, parameters, tables).</summary>
    Public Shared Function Viewer(page As String, part As String) As String
        ' The match is lazy up to the first closing h3, p or table tag. Table parts therefore come
        ' back as their inner row markup and are compared as HTML text.
        Return WebUtility.HtmlDecode(Regex.Match(page, "class=""" & part & """>(.*?)</(h3|p|table)>").Groups(1).Value)
    End Function

    ''' <summary>The JSON that a startup script hands to the client function.</summary>
    Public Shared Function Response(page As String, clientFunction As String) As Text.Json.JsonElement
        ' The JSON object is matched lazily, up to the first "});" that is followed by the
        ' Sys.Application.initialize call. clientFunction is placed in the pattern unescaped.
        Dim m = Regex.Match(page, clientFunction & "\((\{.*?\})\);Sys\.Application\.initialize\(\);")
        Assert.True(m.Success, clientFunction & " was not called: " & Message(page))
        Return Text.Json.JsonDocument.Parse(m.Groups(1).Value).RootElement
    End Function

    Public Shared Function PdfText(pdf As Byte()) As String
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' pdftotext must be on the PATH. "-" sends the text to standard output, and -layout keeps
        ' the table columns on their own lines.
        Dim info As New ProcessStartInfo("pdftotext", "-layout """ & file & """ -") With {.RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' Standard output is read to the end before WaitForExit, so a full pipe cannot hold
            ' the process up.
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            IO.File.Delete(file)
            Return text
        End Using
    End Function

    ''' <summary>The cell texts of a workbook's first sheet, a list a row.</summary>
    Public Shared Function SheetRows(xlsx As Byte()) As List(Of List(Of String))
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Using zip As New ZipArchive(New MemoryStream(xlsx))
            Dim strings = New List(Of String)
            Dim sharedEntry = zip.GetEntry("xl/sharedStrings.xml")
            If sharedEntry IsNot Nothing Then
                ' A shared string can be split into several t runs, and they are joined back into
                ' one text.
                strings = XDocument.Load(sharedEntry.Open()).Descendants(ns + "si").Select(Function(si) String.Concat(si.Descendants(ns + "t").Select(Function(t) t.Value))).ToList()
            End If
            Dim sheet = XDocument.Load(zip.GetEntry("xl/worksheets/sheet1.xml").Open())
            ' A t="s" cell holds an index into the shared strings. Any other cell gives its v
            ' text, or Nothing when it has no v. Cells are placed by their order in the row, not
            ' by their cell reference.
            Return sheet.Descendants(ns + "row").Select(Function(row) row.Elements(ns + "c").Select(Function(c) If(CStr(c.Attribute("t")) = "s", strings(CInt(c.Element(ns + "v").Value)), CStr(c.Element(ns + "v")))).ToList()).ToList()
        End Using
    End Function

    ''' <summary>The SQL Server stand-in's log line of the last procedure call, with its parameters.</summary>
    Public Shared Function LastCall() As String
        ' The log is read in full at each call and split on LF. Last throws when no line starts
        ' with "RPC".
        Return File.ReadAllText(Path.Combine(Folder, "..", "run", "sqlserver.log")).Split(vbLf).Last(Function(l) l.StartsWith("RPC"))
    End Function

    ''' <summary>Moves a report file away while action runs.</summary>
    Public Shared Sub WithoutFile(relativePath As String, action As Action)
        Dim file = Path.Combine(Folder, relativePath)
        ' Move throws when the file is not there, and then the action never runs. The collection
        ' behaviour attribute stops tests from running in parallel while a file is away.
        IO.File.Move(file, file & ".away")
        Try
            action()
        Finally
            ' The file is put back in Finally, so a failed assertion in the action cannot leave it
            ' missing for later tests.
            IO.File.Move(file & ".away", file)
        End Try
    End Sub
End Class
