''' <summary>
''' Tests the running tlserror page over HTTP, sharing one started site and its client through the
''' fixture. GetPage asserts a 200 before returning the markup, Post sends one url-encoded field,
''' and ViewState pulls the hidden __VIEWSTATE value out of the markup. The facts cover head order
''' and page content, view-state postbacks, request validation, and the linked files. Every call
''' blocks on .Result, so each test runs synchronously.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly client As HttpClient

    Public Sub New(site As SiteFixture)
        client = site.Client
    End Sub

    Private Function GetPage() As String
        Dim response = client.GetAsync(SiteFixture.PagePath).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Function Post(name As String, value As String) As HttpResponseMessage
        Dim fields = {New KeyValuePair(Of String, String)(name, value)}
        Return client.PostAsync(SiteFixture.PagePath, New FormUrlEncodedContent(fields)).Result
    End Function

    Private Shared Function ViewState(page As String) As String
        ' If the field is absent, Groups(1).Value is an empty string, which the NotEmpty assertion
        ' then catches.
        Return Regex.Match(page, "id=""__VIEWSTATE"" value=""([^""]+)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub Page_RendersHeadInOrderWithFormImagesAndInstructions()
        Dim page = GetPage()
        Dim head = {"<link href=""../App_Themes/stylesheet-8000.css"" rel=""stylesheet"" type=""text/css"" />",
                    "<script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>",
                    "<title>",
                    "<meta http-equiv=""X-UA-Compatible"" content=""IE=edge"" />",
                    "<style type=""text/css"">",
                    "</head>"}
        Dim last = -1
        For Each part In head
            Dim at = page.IndexOf(part, StringComparison.Ordinal)
            ' A missing part gives -1, which can never pass because last starts at -1 and only
            ' grows, so this checks both presence and order.
            Assert.True(at > last, part)
            last = at
        Next
        Assert.Contains("<form method=""post"" action=""tlserror.aspx"" id=""form1"">", page)
        Assert.NotEmpty(ViewState(page))
        Assert.Matches("<img src=""\.\./images/logos/\w+_logo\.png"" id=", page)
        Assert.Contains("<img id=""Image2"" src=""../images/black-self-destruct-16.png""", page)
        Assert.Contains("TLS 1.2 Error Has Occurred", page)
        Assert.Contains("SCHANNEL\Protocols\TLS 1.2\Server", page)
    End Sub

    <Fact>
    Public Sub PostBack_AcceptsOwnViewStateAndRefusesTamperedOne()
        Dim state = ViewState(GetPage())
        Dim response = Post("__VIEWSTATE", state)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("id=""form1""", response.Content.ReadAsStringAsync().Result)
        ' Index 10 is replaced with a character that always differs from the original. This needs
        ' a state at least 11 characters long.
        Dim changed = If(state(10) = "A"c, "B"c, "A"c)
        Dim tampered = state.Substring(0, 10) & changed & state.Substring(11)
        ' The same state with one character changed must now be refused with a server error.
        Assert.Equal(HttpStatusCode.InternalServerError, Post("__VIEWSTATE", tampered).StatusCode)
    End Sub

    <Fact>
    Public Sub RequestValidation_RefusesMarkupInFormAndQueryString()
        ' The "<script>" markup arrives once as a form field and once URL-encoded in the query
        ' string, and both must be rejected.
        For Each response In {Post("x", "<script>"), client.GetAsync(SiteFixture.PagePath & "?x=%3Cscript%3E").Result}
            Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
            Assert.Contains("potentially dangerous", response.Content.ReadAsStringAsync().Result)
        Next
    End Sub

    <Fact>
    Public Sub LinkedFiles_AreServedWithFittingTypes()
        Dim page = GetPage()
        Dim pageUri As New Uri(client.BaseAddress, SiteFixture.PagePath)
        Dim types As New Dictionary(Of String, String) From {{"css", "text/css"}, {"png", "image/png"}, {"js", "javascript"}}
        ' Group 1 is the URL and group 2 the extension that picks the expected type. The count of
        ' 4 covers the stylesheet, the script and both images.
        Dim links = Regex.Matches(page, "(?:href|src)=""([^""]+\.(css|png|js))""")
        Assert.Equal(4, links.Count)
        For Each link As Match In links
            ' Relative links resolve against the page URI, so "../" climbs out of selfdestruct/.
            Dim response = client.GetAsync(New Uri(pageUri, link.Groups(1).Value)).Result
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            ' Contains rather than Equal lets "javascript" match any JavaScript media type.
            Assert.Contains(types(link.Groups(2).Value), response.Content.Headers.ContentType.MediaType)
        Next
    End Sub

End Class
