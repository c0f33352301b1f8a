Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The running site as a user meets it: requests with a session cookie, rows put in its database, PDFs read back.</summary>
Public Class Site
    ''' <summary>
    ''' The base URL can be overridden through EMR_URL.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("EMR_URL"), "http://127.0.0.1:8080")
    ''' <summary>
    ''' This goes four levels up from the test assembly's folder, then into 'site'. Those are the
    ''' site's files on disk, where tests edit templates, read the error log and check temporary
    ''' documents.
    ''' </summary>
    Public Shared ReadOnly SiteRoot As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Site).Assembly.Location), "..", "..", "..", "..", "site"))
    ''' <summary>
    ''' Each Site keeps its own cookies, so an instance is one browser session and a new one starts
    ''' signed out.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer

    ''' <summary>
    ''' Every GetBytes call sets these three fields from the latest response.
    ''' </summary>
    Public LastStatus As HttpStatusCode
    Public LastLocation As String
    Public LastContentType As String

    Public Shared Sub Sql(ByVal text As String, ParamArray values() As Object)
        ' The statement runs through Scalar, and its result is dropped.
        Scalar(text, values)
    End Sub

    Public Shared Function Scalar(ByVal text As String, ParamArray values() As Object) As Object
        ' Each call opens a new unpooled connection, so no connection outlives its statement.
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Port=5433;Database=emr;Username=postgres;Pooling=false")
            cn.Open()
            Using cmd As New NpgsqlCommand(text, cn)
                For i As Integer = 0 To values.Length - 1
                    ' Values bind by position, the first to @p0 and the next to @p1. AddWithValue
                    ' picks the database type from the .NET value, so text meant for a timestamp
                    ' column needs a cast in the SQL.
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A unique key for one test's rows.</summary>
    Public Shared Function NewKey(ByVal prefix As String) As String
        ' The key is the prefix plus the first 10 hex digits of a new GUID, so 'P' gives an
        ' 11-character key.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Public Function GetBytes(ByVal path As String, Optional ByVal form As String = Nothing) As Byte()
        Dim req As HttpWebRequest = CType(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        req.CookieContainer = cookies
        ' Redirects are not followed, so they show in LastStatus and LastLocation instead.
        req.AllowAutoRedirect = False
        If form IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(form)
            Using s As Stream = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            LastStatus = resp.StatusCode
            LastLocation = resp.Headers("Location")
            LastContentType = resp.ContentType
            Using ms As New MemoryStream()
                resp.GetResponseStream().CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    Public Function GetPage(ByVal path As String, Optional ByVal form As String = Nothing) As String
        Return System.Text.Encoding.UTF8.GetString(GetBytes(path, form))
    End Function

    ''' <summary>Requests the path while the site's template (relative to the site) ends with the PDFFORMAT marker.</summary>
    Public Function GetBytesWithPdfTemplate(ByVal path As String, ByVal template As String) As Byte()
        Dim file As String = IO.Path.Combine(SiteRoot, template)
        Dim original As String = IO.File.ReadAllText(file)
        Try
            ' The marker stays only for this request, and Finally writes the original back even
            ' when the request throws. Tests run one at a time under the assembly attribute, so no
            ' other request sees the marked template.
            IO.File.WriteAllText(file, original & "<!-- PDFFORMAT -->")
            Return GetBytes(path)
        Finally
            IO.File.WriteAllText(file, original)
        End Try
    End Function

    ''' <summary>Posts the page's form back with the given fields (the hidden ASP.NET fields come from the page).</summary>
    Public Function PostBack(ByVal path As String, ByVal html As String, ByVal fields As String) As String
        Dim form As String = fields
        ' The pattern matches hidden inputs written with type, name, id and value in that order,
        ' with the id equal to the name, for names of two underscores and capitals.
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""(__[A-Z]+)"" id=""\1"" value=""([^""]*)""")
            ' Fields the caller already set take precedence, e.g. the __EVENTTARGET that the
            ' case-sheet print passes.
            If fields.Contains(m.Groups(1).Value & "=") Then Continue For
            ' Each value is HTML-decoded from the page, then URL-escaped for the form body.
            form &= "&" & m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value))
        Next
        Return GetPage(path, form)
    End Function

    ''' <summary>Signs in through the sign-in stand-in as a new user of the users table.</summary>
    Public Function SignIn(Optional ByVal userName As String = "nurse joy") As String
        Dim userCode As String = NewKey("U")
        ' Each sign-in gets a fresh user in hospital H1.
        Sql("INSERT INTO USERS (US_CODE, USC_NAME, USC_SHORTNAME, HO_CODE) VALUES (@p0, @p1, 'NJ', 'H1')", userCode, userName)
        ' The page is loaded first for its hidden fields. The session cookie that the post sets
        ' stays in this Site's container.
        Dim html As String = GetPage("/SignIn.aspx")
        PostBack("/SignIn.aspx", html, "txtUserCode=" & userCode & "&btnSignIn=Sign+in")
        Return userCode
    End Function

    ''' <summary>The text of a PDF, read with pdftotext (an open password when the PDF has one).</summary>
    Public Shared Function PdfText(ByVal pdf As Byte(), Optional ByVal password As String = Nothing) As String
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' Output goes to '-', which is standard output, and -upw passes the open password.
        Dim psi As New ProcessStartInfo("pdftotext", If(password Is Nothing, "", "-upw " & password & " ") & file & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            ' Standard output is read to the end before waiting, so a long text cannot fill the
            ' pipe and stall pdftotext.
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            IO.File.Delete(file)
            Return text
        End Using
    End Function

    Public Shared Function LogText() As String
        Dim file As String = Path.Combine(SiteRoot, "Logs", "Error.log")
        ' With no log file yet, the result is an empty string, so Contains checks simply fail.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Class
