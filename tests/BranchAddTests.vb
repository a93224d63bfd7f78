' Admin/CompanyBranchadd.aspx: the form, its lookups, adding, copying and refusing bad input.
<Collection("site")>
Public Class BranchAddTests
    Private ReadOnly Site As SiteFixture
    Private ReadOnly Admin As Browser

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own browser
    ''' and admin session while all of them share the one running site and database.
    ''' </summary>
    Public Sub New(ByVal site As SiteFixture)
        Me.Site = site
        Admin = site.NewBrowser()
        Admin.SignIn("admin", "admin123")
    End Sub

    ''' <summary>
    ''' Sends the add form with company 3, country 2, city 4, Show 0 and the given sort, which the
    ''' checks below compare against. Pairs in more are appended after these fields, so repeating a
    ''' field name sends it twice rather than replacing it.
    ''' </summary>
    Private Function PostBranch(ByVal url As String, ByVal name As String, ByVal sort As String, ParamArray more() As String) As Reply
        Dim fields As New List(Of String) From {"t", "CompanyBranch", "a_add", "A", "x_CompanyID", "3", "x_CountryID", "2", "x_CityID", "4", "x_Name_Unused", name, "x_zEmail", "aqaba@blue.example", "x_Tele", "+962 3 555 0100", "x_Fax", "", "x_WorkingHours", "8-16", "x_GoogleMap", "", "x_Show", "0", "x_Sort", sort}
        fields.AddRange(more)
        Return Admin.Post(url, fields.ToArray())
    End Function

    <Fact>
    Public Sub BlankFormListsTheCompaniesAndTheDefaults()
        Dim body As String = Admin.Get("CompanyBranchadd.aspx").Body
        ' The expected order is 2, 3, 1, so the company options must be sorted by name and not by
        ' ID.
        Assert.Matches("<option value=""2"">Atlas Tours</option><option value=""3"">Blue Horizon Travel</option><option value=""1"">Nile Voyages</option>", body)
        Assert.Contains("value=""1"" checked=""checked"" />Yes", body)
        Assert.Contains("name=""x_Sort"" id=""x_Sort"" value=""1""", body)
    End Sub

    <Fact>
    Public Sub LookupGivesTheActiveCountriesAndOneCountrysCities()
        ' The lookups answer with arrays of ID and name pairs. The city list is filtered by the
        ' country query value, here country 2, which gives two cities.
        Assert.Equal("[[""1"", ""Egypt""], [""2"", ""Jordan""]]", Admin.Get("lookup.aspx?lookup=country").Body)
        Assert.Equal("[[""3"", ""Amman""], [""4"", ""Aqaba""]]", Admin.Get("lookup.aspx?lookup=city&country=2").Body)
    End Sub

    <Fact>
    Public Sub ValidPostAddsOneRowWithTheUserTheDateAndAMail()
        ' The random suffix keeps the name unique, so counting rows by name is not upset by rows
        ' that other tests leave in the shared database.
        Dim name As String = "Aqaba " & Guid.NewGuid().ToString("N")
        Assert.Equal("CompanyBranchlist.aspx", PostBranch("CompanyBranchadd.aspx", name, "5").RedirectPage)
        Assert.Equal(1L, Site.Scalar("SELECT COUNT(*) FROM CompanyBranch WHERE Name_Unused = @p0", name))
        ' SQLite's || joins the stored columns into one string. The last part is the adding user's
        ' ID, which must be 1 for the signed-in admin.
        Dim values As String = Site.Scalar("SELECT CompanyID || '|' || CountryID || '|' || CityID || '|' || Email || '|' || Tele || '|' || Show || '|' || Sort || '|' || UserID_Add FROM CompanyBranch WHERE Name_Unused = @p0", name)
        Assert.Equal("3|2|4|aqaba@blue.example|+962 3 555 0100|0|5|1", values)
        Dim added As DateTime = DateTime.Parse(Site.Scalar("SELECT Date_Add FROM CompanyBranch WHERE Name_Unused = @p0", name))
        ' The window runs from five minutes before now to one minute after, which allows for the
        ' time the request takes and small clock differences.
        Assert.InRange(added, DateTime.Now.AddMinutes(-5), DateTime.Now.AddMinutes(1))
        Dim mailFolder As String = Path.Combine(Site.Root, "src", "App_Data", "mail")
        ' The site writes mail as files, and the check passes if any file in that folder contains
        ' the new branch's name.
        Assert.Contains(Directory.GetFiles(mailFolder), Function(f) File.ReadAllText(f).Contains(name))
    End Sub

    <Fact>
    Public Sub EmptyNameAndNonIntegerSortAreRefused()
        ' The total is read before the post, and the same total afterwards proves the refused post
        ' inserted nothing.
        Dim count As Object = Site.Scalar("SELECT COUNT(*) FROM CompanyBranch")
        Dim r As Reply = PostBranch("CompanyBranchadd.aspx", "", "1x")
        Assert.Equal(200, r.Status)
        ' Both errors are joined by a line break in form order, name first and then sort.
        Assert.Contains("Please enter required field - Name<br />Incorrect integer - Sort", r.Body)
        ' A refused form must show the entered values again, including the invalid sort and the
        ' chosen company.
        Assert.Contains("name=""x_Sort"" id=""x_Sort"" value=""1x""", r.Body)
        Assert.Contains("<option value=""3"" selected=""selected"">Blue Horizon Travel</option>", r.Body)
        Assert.Equal(count, Site.Scalar("SELECT COUNT(*) FROM CompanyBranch"))
    End Sub

    <Fact>
    Public Sub CopyOpensTheRowsValuesAndAddsANewRow()
        ' A BranchID in the query opens the add form filled with that row's values, so it can be
        ' copied.
        Dim body As String = Admin.Get("CompanyBranchadd.aspx?BranchID=1").Body
        Assert.Contains("value=""Cairo Downtown""", body)
        Assert.Contains("<option value=""1"" selected=""selected"">Egypt</option>", body)
        Assert.Contains("value=""cairo@nile.example""", body)
        Dim name As String = "Copy " & Guid.NewGuid().ToString("N")
        Assert.Equal("CompanyBranchlist.aspx", PostBranch("CompanyBranchadd.aspx", name, "2").RedirectPage)
        Assert.Equal(1L, Site.Scalar("SELECT COUNT(*) FROM CompanyBranch WHERE Name_Unused = @p0", name))
        ' The row that was copied must keep its own name, which shows the post added a new row
        ' rather than changing the source row.
        Assert.Equal("Cairo Downtown", CStr(Site.Scalar("SELECT Name_Unused FROM CompanyBranch WHERE BranchID = 1")))
        ' A copy key that matches no row sends the visitor to the list.
        Assert.Equal("CompanyBranchlist.aspx", Admin.Get("CompanyBranchadd.aspx?BranchID=424242").RedirectPage)
    End Sub

    <Fact>
    Public Sub ValidPostAfterAnUnknownCopyKeyAddsThePostedBranch()
        ' The same browser first asks for an unknown copy key and then posts. The stored row must
        ' hold the posted values.
        Assert.Equal("CompanyBranchlist.aspx", Admin.Get("CompanyBranchadd.aspx?BranchID=999").RedirectPage)
        Dim count As Long = CLng(Site.Scalar("SELECT COUNT(*) FROM CompanyBranch"))
        Dim name As String = "Held " & Guid.NewGuid().ToString("N")
        Assert.Equal("CompanyBranchlist.aspx", PostBranch("CompanyBranchadd.aspx", name, "7").RedirectPage)
        Assert.Equal(count + 1, CLng(Site.Scalar("SELECT COUNT(*) FROM CompanyBranch")))
        Assert.Equal("3|2|4|7", CStr(Site.Scalar("SELECT CompanyID || '|' || CountryID || '|' || CityID || '|' || Sort FROM CompanyBranch WHERE Name_Unused = @p0", name)))
    End Sub
End Class
