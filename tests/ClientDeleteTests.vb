' Admin/Clientdelete.aspx: shows the chosen clients and deletes them on confirmation.
<Collection("site")>
Public Class ClientDeleteTests
    Private ReadOnly Site As SiteFixture
    Private ReadOnly Admin As Browser

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
        Admin = site.NewBrowser()
        Admin.SignIn("admin", "admin123")
    End Sub

    ' A client of Nile Voyages in Alexandria, registered by the agent; returns its ClientID
    Private Function NewClient(ByVal name As String) As String
        ' The INSERT gives no result set, so ExecuteScalar returns the SELECT's value, which is
        ' the new row's ID from the same connection. It is returned as a string for use as a form
        ' value.
        Return Convert.ToString(Site.Scalar("INSERT INTO Client (CompanyID, RegisteredFromApplicationID, ClientName, ClientCityID, ClientMail, RegisterDate, UserID) VALUES (1, 2, @p0, 2, 'c@example.com', '2024-05-02 09:30:00.000', 2); SELECT last_insert_rowid()", name))
    End Function

    Private Function Exists(ByVal id As String) As Boolean
        ' The check is true only when exactly one row has the ID.
        Return CLng(Site.Scalar("SELECT COUNT(*) FROM Client WHERE ClientID = @p0", id)) = 1
    End Function

    <Fact>
    Public Sub ShowsTheChosenClientsWithTheirValues()
        ' The second name holds HTML special characters so the page's encoding can be checked.
        Dim a As String = NewClient("Hana Listed"), b As String = NewClient("Rami <Listed> & Co")
        ' A post with only key_m values and no action fields must show the confirmation page and
        ' delete nothing.
        Dim r As Reply = Admin.Post("Clientdelete.aspx", "key_m", a, "key_m", b)
        Assert.Equal(200, r.Status)
        ' Each chosen client's lookups must show as text, the mail as a link, and the register
        ' time day first. Every chosen key must be carried in a key_m field for the confirming
        ' post.
        For Each text As String In New String() {"Hana Listed", "<div>Rami &lt;Listed&gt; &amp; Co</div>", "<div>Nile Voyages</div>", "<div>Alexandria</div>", "<div>2</div>", "<a href=""mailto:c@example.com"">c@example.com</a>", "<div>02/05/2024 09:30:00</div>", "<div>Travel Agent</div>", "name=""key_m"" id=""key_m"" value=""" & a & """", "name=""key_m"" id=""key_m"" value=""" & b & """"}
            Assert.Contains(text, r.Body)
        Next
    End Sub

    <Fact>
    Public Sub ConfirmingDeletesExactlyTheChosenClients()
        Dim a As String = NewClient("Gone One"), b As String = NewClient("Gone Two"), c As String = NewClient("Stays")
        ' With the table and delete action fields the post deletes. key_m is repeated once per
        ' client.
        Dim r As Reply = Admin.Post("Clientdelete.aspx", "t", "Client", "a_delete", "D", "key_m", a, "key_m", b)
        Assert.Equal("Clientlist.aspx", r.RedirectPage)
        Assert.False(Exists(a))
        Assert.False(Exists(b))
        Assert.True(Exists(c))
    End Sub

    <Fact>
    Public Sub UnknownClientGoesToTheListAndDeletesNothing()
        Dim count As Object = Site.Scalar("SELECT COUNT(*) FROM Client")
        Assert.Equal("Clientlist.aspx", Admin.Get("Clientdelete.aspx?ClientID=987654").RedirectPage)
        ' An unknown ClientID and no key at all both end on the list.
        Assert.Equal("Clientlist.aspx", Admin.Get("Clientdelete.aspx").RedirectPage)
        Assert.Equal(count, Site.Scalar("SELECT COUNT(*) FROM Client"))
    End Sub

    <Fact>
    Public Sub FailedDeleteRollsBackAndShowsTheFailure()
        ' The trigger aborts deleting any client whose name starts with Locked.
        Site.Scalar("CREATE TRIGGER IF NOT EXISTS LockedClient BEFORE DELETE ON Client WHEN old.ClientName LIKE 'Locked%' BEGIN SELECT RAISE(ABORT, 'client is locked'); END")
        Dim a As String = NewClient("Free Client"), b As String = NewClient("Locked Client")
        Dim r As Reply = Admin.Post("Clientdelete.aspx", "t", "Client", "a_delete", "D", "key_m", a, "key_m", b)
        Assert.Equal(200, r.Status)
        Assert.Contains("client is locked", r.Body)
        Assert.True(Exists(a))
        ' Both clients still exist, so deleting the free client is undone when the locked one
        ' fails. The failure is shown on a page with status 200.
        Assert.True(Exists(b))
    End Sub
End Class
