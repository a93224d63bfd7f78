' The gate in front of both pages: sign-in, remember-me and the user level's rights.
<Collection("site")>
Public Class SignInTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
    End Sub

    <Theory>
    <InlineData("CompanyBranchadd.aspx")>
    <InlineData("Clientdelete.aspx?ClientID=1")>
    Public Sub AnonymousVisitEndsOnLoginAndReturnsAfterSignIn(ByVal page As String)
        Dim b As Browser = Site.NewBrowser()
        ' A new browser has no cookies, so it is sent to the login page.
        Assert.Equal("login.aspx", b.Get(page).RedirectPage)
        Dim r As Reply = b.SignIn("admin", "admin123")
        ' After sign-in the redirect leads back to the page first asked for. EndsWith is used
        ' because Location may hold a full address.
        Assert.EndsWith("/Admin/" & page, r.Location)
        ' The browser's cookie container carries the session into the next request.
        Assert.Equal(200, b.Get(page).Status)
    End Sub

    <Fact>
    Public Sub WrongOrEmptyPairIsRefused()
        Dim b As Browser = Site.NewBrowser()
        Dim r As Reply = b.SignIn("admin", "wrong")
        Assert.Equal(200, r.Status)
        Assert.Contains("<p class=""ewErrorMessage"">Incorrect user ID or password</p>", r.Body)
        Assert.Contains("<p class=""ewErrorMessage"">Please enter user ID</p>", b.SignIn("", "").Body)
        Assert.Equal("login.aspx", b.Get("CompanyBranchadd.aspx").RedirectPage)
    End Sub

    <Fact>
    Public Sub RememberMeSignsInAFreshSession()
        Dim first As Browser = Site.NewBrowser()
        first.SignIn("admin", "admin123", remember:=True)
        ' Only the remember cookie is copied into a new browser for the site's host and root path.
        ' The page must then open without a sign-in.
        Dim remembered As Cookie = first.Cookies.GetAllCookies().First(Function(c) c.Name = "Travel_System_Centralized")
        Dim later As Browser = Site.NewBrowser()
        later.Cookies.Add(New Cookie(remembered.Name, remembered.Value, "/", "127.0.0.1"))
        Assert.Equal(200, later.Get("CompanyBranchadd.aspx").Status)
        ' A cookie that does not match the user's password signs nobody in
        Dim forged As Browser = Site.NewBrowser()
        forged.Cookies.Add(New Cookie(remembered.Name, "username=admin&password=0000", "/", "127.0.0.1"))
        Assert.Equal("login.aspx", forged.Get("CompanyBranchadd.aspx").RedirectPage)
    End Sub

    <Fact>
    Public Sub RightsComeFromTheUserLevel()
        Dim agent As Browser = Site.NewBrowser()
        agent.SignIn("agent", "agent123")
        ' A level without the rights is sent to each table's list page instead.
        Assert.Equal("CompanyBranchlist.aspx", agent.Get("CompanyBranchadd.aspx").RedirectPage)
        Assert.Equal("Clientlist.aspx", agent.Get("Clientdelete.aspx?ClientID=1").RedirectPage)
        ' A level with the add right on CompanyBranch and the delete right on Client gets both pages
        Dim name As String = "clerk" & Guid.NewGuid().ToString("N")
        Site.Scalar("INSERT INTO Users (UserName, Password, FullName, UserLevel) VALUES (@p0, 'pw', 'Clerk', 7)", name)
        ' INSERT OR IGNORE skips permission rows that already exist.
        Site.Scalar("INSERT OR IGNORE INTO UserLevelPermissions VALUES (7, 'CompanyBranch', 1), (7, 'Client', 2)")
        Dim clerk As Browser = Site.NewBrowser()
        clerk.SignIn(name, "pw")
        Assert.Equal(200, clerk.Get("CompanyBranchadd.aspx").Status)
        Assert.Equal(200, clerk.Get("Clientdelete.aspx?ClientID=1").Status)
    End Sub
End Class
