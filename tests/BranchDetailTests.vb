' Adding a branch with its detail rows (?showdetail=...), in one transaction.
<Collection("site")>
Public Class BranchDetailTests
    Private ReadOnly Site As SiteFixture
    Private ReadOnly Admin As Browser

    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
        Admin = site.NewBrowser()
        Admin.SignIn("admin", "admin123")
    End Sub

    ''' <summary>
    ''' The rows array holds one detail row per first index, with the language ID at column 0 and
    ''' the text at column 1. Row index 0 becomes x1_LanguageID plus x1_ followed by the text field,
    ''' and key_count tells the page there are three numbered rows.
    ''' </summary>
    Private Function PostWithRows(ByVal table As String, ByVal textField As String, ByVal name As String, ByVal rows(,) As String) As Reply
        Dim fields As New List(Of String) From {"t", "CompanyBranch", "a_add", "A", "x_CompanyID", "1", "x_CountryID", "1", "x_CityID", "2", "x_Name_Unused", name, "x_Show", "1", "x_Sort", "1", "key_count", "3"}
        For i As Integer = 0 To rows.GetLength(0) - 1
            fields.AddRange({"x" & (i + 1) & "_LanguageID", rows(i, 0), "x" & (i + 1) & "_" & textField, rows(i, 1)})
        Next
        ' showdetail picks the detail table that is added with the branch.
        Return Admin.Post("CompanyBranchadd.aspx?showdetail=" & table, fields.ToArray())
    End Function

    Private Function Branches(ByVal name As String) As Long
        ' The count comes back from Scalar as Object and is converted to Long on return.
        Return Site.Scalar("SELECT COUNT(*) FROM CompanyBranch WHERE Name_Unused = @p0", name)
    End Function

    <Theory>
    <InlineData("CompanyBranchDictionary", "Name")>
    <InlineData("CompanyBranchContactDictionary", "ContactName")>
    Public Sub BranchAndItsRowsAreAddedUnderTheNewBranchID(ByVal table As String, ByVal textField As String)
        ' The form must show numbered fields for the chosen detail table.
        Assert.Contains("name=""x1_" & textField & """", Admin.Get("CompanyBranchadd.aspx?showdetail=" & table).Body)
        Dim name As String = "Detail " & Guid.NewGuid().ToString("N")
        ' The third row is all blank. The expected result has only two rows, so a blank row must
        ' be skipped.
        Dim r As Reply = PostWithRows(table, textField, name, {{"1", "Row EN"}, {"2", "Row AR"}, {"", ""}})
        Assert.Equal(table & "list.aspx", r.RedirectPage)
        Dim branchID As Object = Site.Scalar("SELECT BranchID FROM CompanyBranch WHERE Name_Unused = @p0", name)
        ' The inner query orders the rows by ID before group_concat joins them, so the rows appear
        ' in insert order. Both rows must carry the new branch's ID.
        Assert.Equal("1:Row EN|2:Row AR", CStr(Site.Scalar("SELECT group_concat(LanguageID || ':' || " & textField & ", '|') FROM (SELECT * FROM " & table & " WHERE BranchID = @p0 ORDER BY ID)", branchID)))
    End Sub

    <Fact>
    Public Sub NonIntegerLanguageIDIsRefusedAndAddsNothing()
        Dim name As String = "Refused " & Guid.NewGuid().ToString("N")
        Dim rows As Object = Site.Scalar("SELECT COUNT(*) FROM CompanyBranchDictionary")
        ' "en" is not an integer language ID, so the whole post must be refused.
        Dim r As Reply = PostWithRows("CompanyBranchDictionary", "Name", name, {{"en", "Row EN"}})
        Assert.Contains("Incorrect integer - Language ID", r.Body)
        Assert.Contains("name=""x1_Name"" id=""x1_Name"" value=""Row EN""", r.Body)
        Assert.Equal(0L, Branches(name))
        ' Neither the branch nor any detail row may be stored when validation fails.
        Assert.Equal(rows, Site.Scalar("SELECT COUNT(*) FROM CompanyBranchDictionary"))
    End Sub

    <Fact>
    Public Sub FailedDetailInsertRollsBackTheBranch()
        ' The trigger aborts any contact insert whose name starts with Reject. IF NOT EXISTS lets
        ' the statement run again on the same database, and other names are unaffected.
        Site.Scalar("CREATE TRIGGER IF NOT EXISTS RejectContact BEFORE INSERT ON CompanyBranchContactDictionary WHEN new.ContactName LIKE 'Reject%' BEGIN SELECT RAISE(ABORT, 'contact rejected'); END")
        Dim name As String = "Rollback " & Guid.NewGuid().ToString("N")
        ' The first row is valid and the second fails, so the branch and the first row are written
        ' before the error.
        Dim r As Reply = PostWithRows("CompanyBranchContactDictionary", "ContactName", name, {{"1", "Fine"}, {"2", "Reject me"}})
        Assert.Contains("contact rejected", r.Body)
        Assert.Equal(0L, Branches(name))
        ' Both earlier inserts must be undone with the failed row.
        Assert.Equal(0L, Site.Scalar("SELECT COUNT(*) FROM CompanyBranchContactDictionary WHERE ContactName = 'Fine'"))
    End Sub
End Class
