' Each test signs in a user of its own, on a password list of its own, through the sign-in stand-in.
Public Class PageTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' This is the postback target of the first data row's menu (grid RadGrid1, item "i0"). Its
    ''' argument is the item's place in the menu's flattened order, and the tests post "0" to "3"
    ''' for download, upload, edit and delete.
    ''' </summary>
    Private Const Menu = "RadGrid1$i0$RadMenu1"
    Private ReadOnly Site As Site
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test takes one more than the highest list
    ''' ID and gets a list and a user, "u" &amp; List, of its own.
    ''' </summary>
    Private ReadOnly List As Integer = Sql("SELECT IFNULL(MAX(PasswordListID), 0) + 1 FROM PasswordLists")

    Public Sub New(site As Site)
        Me.Site = site
        ' Both statements run as one command, and the user ID 'u' || @p0 matches the UserID that
        ' SignIn puts in the session.
        Sql("INSERT INTO PasswordLists VALUES (@p0, 'List ' || @p0); INSERT INTO PasswordListPermissions VALUES (@p0, 'u' || @p0)", List)
    End Sub

    Private Function AddDocument(name As String, Optional description As String = "", Optional content As String = "") As Long
        ' The NULL ID lets SQLite assign one, which the trailing SELECT returns. The Modified
        ' value has different day and month numbers, so the culture tests can tell which comes
        ' first.
        Return Sql("INSERT INTO Documents VALUES (NULL, @p0, @p1, @p2, @p3, '2026-03-04'); SELECT last_insert_rowid()", List, name, description, content)
    End Function

    ''' <summary>
    ''' By default UserCultureInfo is present but empty. Passing "" leaves it out of the session
    ''' altogether, which AFailingStepWritesADebugRow relies on.
    ''' </summary>
    Private Function SignIn(Optional session As String = "&UserCultureInfo=") As Browser
        Dim browser As New Browser(Site.Port)
        browser.Open($"/logon.aspx?UserID=u{List}&FirstName=Jane&Surname=Doe&ScreenResolution=800x600&PasswordListID={List}&CultureInfo=en-GB{session}")
        Return browser
    End Function

    Private Function Count(where As String) As Long
        ' The where text may use @p0, which is bound to this test's list ID.
        Return Sql("SELECT COUNT(*) FROM " & where, List)
    End Function

    <Fact>
    Public Sub OpeningThePageListsTheDocuments()
        AddDocument("keys.txt", "Quarterly keys")
        AddDocument("plain.txt")
        Dim page = SignIn().Html
        Assert.Contains(".stLink_Disabled{", page)
        Assert.Contains("plain.txt</a>", page)
        Assert.Contains(">Quarterly keys</span>", page)
        Assert.Single(Regex.Matches(page, ">\+</a>"))
        Assert.DoesNotContain("aspNetDisabled", page)
    End Sub

    <Theory>
    <InlineData("", "<td>04/03/2026</td>")>
    <InlineData("en-US", "<td>3/4/2026</td>")>
    Public Sub TheModifiedDateTakesTheUsersCultureElseTheCulture(userCulture As String, cell As String)
        AddDocument("dated.txt")
        Assert.Contains(cell, SignIn("&UserCultureInfo=" & userCulture).Html)
    End Sub

    <Theory>
    <InlineData("&UserCultureInfo=&PasswordListPermissions=V", False)>
    <InlineData("&UserCultureInfo=&PassiveNode=True", True)>
    Public Sub ViewOnlyAndPassiveNodeDisableTheActions(session As String, layoutLocked As Boolean)
        AddDocument("locked.txt")
        Dim browser = SignIn(session)
        Assert.Contains("stLink_Disabled"">Add Document", browser.Html)
        ' Only a passive node is expected to render the layout combo box, which submits on change,
        ' as disabled.
        Assert.Equal(layoutLocked, browser.Html.Contains("submit()"" disabled>"))
        ' This posts the Delete item. The test expects the reply to show Delete as a disabled
        ' link.
        browser.Post(Menu, "3")
        Assert.Contains("<a class=""stLink_Disabled"">Delete</a>", browser.Html)
    End Sub

    <Fact>
    Public Sub WithoutASessionTheUserIsSentToSignIn()
        Dim browser As New Browser(Site.Port)
        browser.Open("/passwordlistdocuments.aspx")
        Assert.Equal("/logon.aspx?ReturnUrl=%2fpasswordlistdocuments.aspx", browser.Path)
    End Sub

    <Fact>
    Public Sub TheRowActionsDownloadUploadEditAndDelete()
        AddDocument("notes.txt", content:="line one")
        Dim browser = SignIn()
        browser.Post(Menu, "0")
        Assert.Contains("initiateDownloadDocument();", browser.Html)
        browser.Post(Menu, "1")
        Assert.Contains("UploadUpdatedDocument();", browser.Html)
        browser.Post(Menu, "2")
        Assert.Contains("top.openMyRadWindow('/passwords/documents/editdocument.aspx?", browser.Html)
        browser.Post("DownloadDocumentButton", "")
        Assert.Equal("""notes.txt""", browser.Response.Content.Headers.ContentDisposition.FileName)
        Assert.Equal("line one", browser.Html)
        browser.Post(Menu, "3")
        Assert.DoesNotContain("notes.txt", browser.Html)
        Assert.Equal(0L, Count("Documents WHERE PasswordListID = @p0"))
        Assert.Equal(2L, Count("Auditing WHERE PasswordListID = @p0"))
    End Sub

    <Fact>
    Public Sub DownloadingSanitizesHtmlAndSendsAnUnknownDocumentToRecordNotFound()
        Dim id = AddDocument("page.HTML", content:="<p>hi</p><script>alert(1)</script>")
        Dim browser = SignIn()
        browser.Post(Menu, "0")
        Dim page = browser.Html
        browser.Post("DownloadDocumentButton", "")
        Assert.Equal("<p>hi</p>", browser.Html)
        Sql("DELETE FROM Documents WHERE DocumentID = @p0", id)
        ' Restoring the earlier page brings back its view state, so the button posts again for the
        ' document that was just deleted.
        browser.Html = page
        browser.Post("DownloadDocumentButton", "")
        Assert.Equal("/error/recordnotfound.aspx", browser.Path)
    End Sub

    <Fact>
    Public Sub OpeningADocumentOpensItsTab()
        AddDocument("first.txt", content:="first")
        Dim browser = SignIn()
        ' The hidden field carries the document ID and name joined by "¿". The document is added
        ' after sign-in, so it is not in the grid.
        browser.Post("OpenDocumentButton", "", "hiddenDocumentProperties", AddDocument("second.txt", content:="second") & "¿second.txt")
        Assert.Contains("openInNewTab();", browser.Html)
        browser.Post("DownloadDocumentButton", "")
        Assert.Equal("second", browser.Html)
    End Sub

    <Fact>
    Public Sub ALayoutActionChangesTheGridAndIsKeptForTheNextVisit()
        ' Eleven documents are one more than the grid's default page size of 10, so the first page
        ' shows 10 rows.
        For i = 1 To 11
            AddDocument("doc" & i)
        Next
        Dim browser = SignIn()
        Assert.Equal(10, Regex.Matches(browser.Html, "<tr id=""RadGrid1_i").Count)
        ' Choosing option "0" of the layout combo box is expected to turn paging off, show all 11
        ' rows and save the setting that the next sign-in loads.
        browser.Post("", "", "GridActionsComboBox", "0")
        Assert.Equal(11, Regex.Matches(browser.Html, "<tr id=""RadGrid1_i").Count)
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", browser.Html)
        Assert.Equal(11, Regex.Matches(SignIn().Html, "<tr id=""RadGrid1_i").Count)
    End Sub

    <Fact>
    Public Sub ToggleIDsShowsAndHidesTheIDColumn()
        AddDocument("id.txt")
        Dim browser = SignIn()
        browser.Post("ToggleIDsButton", "")
        Assert.Contains("<th>ID</th>", browser.Html)
        browser.Post("ToggleIDsButton", "")
        Assert.DoesNotContain("<th>ID</th>", browser.Html)
    End Sub

    <Fact>
    Public Sub ReturnGoesToTheListsPasswords()
        Dim browser = SignIn()
        browser.Post("ReturnPasswordsButton", "")
        ' This builds the same value as Crypto.XOREncryption("9119", list ID): list 12 gives
        ' "0803".
        Dim seed = String.Concat(List.ToString().Select(Function(c, i) (AscW(c) Xor AscW("9119"(i Mod 4))).ToString("X2")))
        Assert.Equal("/passwords/shared/viewpasswords.aspx?SortSeed=" & seed, browser.Path)
    End Sub

    <Fact>
    Public Sub RefreshRebindsTheGrid()
        Dim browser = SignIn()
        AddDocument("late.txt")
        ' A postback to RadAjaxManager1 raises AjaxRequest, and the page is expected to rebind and
        ' show the document added after sign-in.
        browser.Post("RadAjaxManager1", "")
        Assert.Contains("late.txt</a>", browser.Html)
    End Sub

    <Fact>
    Public Sub TheFilterMenuKeepsOnlyTheNamedFunctions()
        Dim page = SignIn().Html
        Assert.Contains(">LessThanOrEqualTo</a>", page)
        ' The filter menu control lists every function, including NotBetween, so its absence shows
        ' that the page removed it.
        Assert.DoesNotContain(">NotBetween</a>", page)
    End Sub

    <Fact>
    Public Sub AFailingStepWritesADebugRow()
        Dim before = Count("DebugInfo WHERE Title = 'General Error'")
        ' Leaving UserCultureInfo out of the session is expected to make the page log one 'General
        ' Error' row.
        SignIn("")
        Assert.Equal(before + 1, Count("DebugInfo WHERE Title = 'General Error'"))
    End Sub
End Class
