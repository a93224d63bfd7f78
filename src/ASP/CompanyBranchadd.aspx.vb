Namespace ASP
Class CompanyBranchadd
    Inherits Global.CompanyBranchadd

    ''' <summary>
    ''' The page reports this app-relative path as its own location, which is the location the
    ''' master page file set in BuildControlTree is relative to.
    ''' </summary>
    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Admin/CompanyBranchadd.aspx"
    End Sub

    ''' <summary>
    ''' The content template registered in BuildControlTree calls this. It adds no child controls;
    ''' it hands the container RenderContent, so the whole form is written straight to the output
    ''' when the container renders.
    ''' </summary>
    Private Sub BuildControlContent(ByVal ctrl As Control)
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderContent))
    End Sub

    ' One form row: caption, then the field's input
    Private Sub WriteFieldRow(ByVal writer As HtmlTextWriter, ByVal fld As cField, ByVal input As String)
        ' The caption and the cell attributes are written as they are. The input cell's markup is
        ' built beforehand by TextInput, SelectInput or RadioInput.
        writer.Write(vbCrLf & vbTab & "<tr>" & vbCrLf & vbTab & vbTab & "<td class=""ewTableHeader"">")
        writer.Write(fld.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td" & fld.CellAttributes & ">" & input & "</td>" & vbCrLf & vbTab & "</tr>")
    End Sub

    Private Function TextInput(ByVal fld As cField) As String
        ' Example: a field whose FldVar is "Fax" gets the name and id "x_Fax", the same x_ prefix
        ' that cFormObj reads. A Nothing EditValue becomes an empty value attribute through
        ' Convert.ToString.
        Return "<input type=""text"" name=""x_" & fld.FldVar & """ id=""x_" & fld.FldVar & """ value=""" & Convert.ToString(fld.EditValue) & """" & fld.EditAttributes & " />"
    End Function

    ' A selection list from the EditValue rows: value = column 0, text = column 1
    Private Function SelectInput(ByVal fld As cField) As String
        ' The id is "x_" plus FldVar, which is how the page script finds x_CountryID and x_CityID.
        Dim s As String = "<select name=""x_" & fld.FldVar & """ id=""x_" & fld.FldVar & """" & fld.EditAttributes & ">"
        ' EditValue must already hold an ArrayList of OrderedDictionary rows in the shape GetRows
        ' builds; any other type fails the DirectCast. An empty list gives a select with no
        ' options.
        For Each row As Specialized.OrderedDictionary In DirectCast(fld.EditValue, ArrayList)
            s &= "<option value=""" & ew_HtmlEncode(row(0)) & """"
            ' Both sides are compared as strings, so an integer CurrentValue of 5 marks the row
            ' whose column 0 is "5". Every matching row is marked.
            If Convert.ToString(row(0)) = Convert.ToString(fld.CurrentValue) Then s &= " selected=""selected"""
            s &= ">" & ew_HtmlEncode(row(1)) & "</option>"
        Next
        Return s & "</select>"
    End Function

    Private Function RadioInput(ByVal fld As cField) As String
        Dim s As String = ""
        ' The rows have the same shape as in SelectInput. All radios share the name x_FldVar, so
        ' only the checked one is posted.
        For Each row As Specialized.OrderedDictionary In DirectCast(fld.EditValue, ArrayList)
            s &= "<label><input type=""radio"" name=""x_" & fld.FldVar & """ value=""" & ew_HtmlEncode(row(0)) & """"
            If Convert.ToString(row(0)) = Convert.ToString(fld.CurrentValue) Then s &= " checked=""checked"""
            ' EditAttributes are repeated on every radio input rather than placed on a wrapper.
            s &= fld.EditAttributes & " />" & ew_HtmlEncode(row(1)) & "</label> "
        Next
        Return s
    End Function

    ' Blank rows of the chosen detail table, named x1_Field, x2_Field, ...; posted values kept
    Private Sub WriteDetailGrid(ByVal writer As HtmlTextWriter, ByVal table As cTable, ByVal fields() As cField)
        ' A new cFormObj reads the posted values, or the copy saved in the session, so rows drawn
        ' again after a post keep what was typed.
        Dim form As New cFormObj
        ' key_count posts the number of grid rows, which always equals cDetailGrid.BlankRows
        ' because every row drawn here is blank.
        writer.Write(vbCrLf & "<p class=""aspnetmaker"">" & table.TableCaption & "</p>" & vbCrLf & "<input type=""hidden"" name=""key_count"" id=""key_count"" value=""" & cDetailGrid.BlankRows & """ />" & vbCrLf & "<table class=""ewTable"">" & vbCrLf & vbTab & "<tr class=""ewTableHeader"">")
        For Each fld As cField In fields
            writer.Write("<td>" & fld.FldCaption & "</td>")
        Next
        writer.Write("</tr>")
        For i As Integer = 1 To cDetailGrid.BlankRows
            ' Setting Index makes GetValue("x_Name") read "x2_Name" for row 2, which matches the
            ' names written below.
            form.Index = i
            writer.Write(vbCrLf & vbTab & "<tr>")
            For Each fld As cField In fields
                ' Each cell is named x{row}_{FldVar}, for example x3_LanguageID in the third row.
                ' The value read back is HTML-encoded into the value attribute.
                writer.Write("<td><input type=""text"" name=""x" & i & "_" & fld.FldVar & """ id=""x" & i & "_" & fld.FldVar & """ value=""" & ew_HtmlEncode(form.GetValue("x_" & fld.FldVar)) & """ /></td>")
            Next
            writer.Write("</tr>")
        Next
        writer.Write(vbCrLf & "</table>" & vbCrLf)
    End Sub

    Private Sub RenderContent(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
        writer.Write(vbCrLf & "<p class=""aspnetmaker ewTitle"">")
        writer.Write(Language.Phrase("Add"))
        writer.Write("&nbsp;")
        writer.Write(Language.Phrase("TblTypeTABLE"))
        writer.Write(CompanyBranch.TableCaption)
        writer.Write("</p>" & vbCrLf & "<p class=""aspnetmaker""><a href=""")
        writer.Write(CompanyBranch.ReturnUrl)
        writer.Write(""">")
        writer.Write(Language.Phrase("GoBack"))
        writer.Write("</a></p>" & vbCrLf)
        ' ShowPageHeader and ShowMessage write through their own output calls, not through writer.
        CompanyBranch_add.ShowPageHeader()
        CompanyBranch_add.ShowMessage()
        ' The hidden fields post the table name in t and the action "A" in a_add along with the
        ' form.
        writer.Write(vbCrLf & "<form name=""fCompanyBranchadd"" id=""fCompanyBranchadd"" method=""post"">" & vbCrLf & "<p />" & vbCrLf & "<input type=""hidden"" name=""t"" id=""t"" value=""CompanyBranch"" />" & vbCrLf & "<input type=""hidden"" name=""a_add"" id=""a_add"" value=""A"" />" & vbCrLf & "<table class=""ewTable"">")
        ' The rows appear on screen in the order of these calls. The three list fields and Show
        ' must carry lookup rows in EditValue rather than a plain value.
        WriteFieldRow(writer, CompanyBranch.CompanyID, SelectInput(CompanyBranch.CompanyID))
        WriteFieldRow(writer, CompanyBranch.CountryID, SelectInput(CompanyBranch.CountryID))
        WriteFieldRow(writer, CompanyBranch.CityID, SelectInput(CompanyBranch.CityID))
        WriteFieldRow(writer, CompanyBranch.Name_Unused, TextInput(CompanyBranch.Name_Unused))
        WriteFieldRow(writer, CompanyBranch.zEmail, TextInput(CompanyBranch.zEmail))
        WriteFieldRow(writer, CompanyBranch.Tele, TextInput(CompanyBranch.Tele))
        WriteFieldRow(writer, CompanyBranch.Fax, TextInput(CompanyBranch.Fax))
        WriteFieldRow(writer, CompanyBranch.WorkingHours, TextInput(CompanyBranch.WorkingHours))
        WriteFieldRow(writer, CompanyBranch.GoogleMap, TextInput(CompanyBranch.GoogleMap))
        WriteFieldRow(writer, CompanyBranch.Show, RadioInput(CompanyBranch.Show))
        WriteFieldRow(writer, CompanyBranch.Sort, TextInput(CompanyBranch.Sort))
        writer.Write(vbCrLf & "</table>" & vbCrLf)
        ' At most one detail grid is drawn: the table named by CurrentDetailTable, and only when
        ' that table's DetailAdd is set. Any other name draws none.
        If CompanyBranch.CurrentDetailTable = "CompanyBranchDictionary" AndAlso CompanyBranchDictionary.DetailAdd Then
            WriteDetailGrid(writer, CompanyBranchDictionary, New cField() {CompanyBranchDictionary.LanguageID, CompanyBranchDictionary.Name})
        ElseIf CompanyBranch.CurrentDetailTable = "CompanyBranchContactDictionary" AndAlso CompanyBranchContactDictionary.DetailAdd Then
            WriteDetailGrid(writer, CompanyBranchContactDictionary, New cField() {CompanyBranchContactDictionary.LanguageID, CompanyBranchContactDictionary.ContactName})
        End If
        writer.Write("<p />" & vbCrLf & "<input type=""submit"" name=""btnAction"" id=""btnAction"" value=""")
        writer.Write(ew_BtnCaption(Language.Phrase("AddBtn")))
        writer.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
        ' The script comes after the form, so x_CountryID and x_CityID already exist when it runs.
        ' Inside it, list.length = 1 keeps only the first option before the fetched rows are
        ' added, and a country change refills the cities with nothing preselected.
        CompanyBranch_add.ShowPageFooter()
        ' The country and city lists are filled from lookup.aspx: the active countries on load,
        ' then the chosen country's cities, keeping the selected value.
        writer.Write(vbCrLf & "<script type=""text/javascript"">" & vbCrLf & _
            "function ewFillList(list, url, value) {" & vbCrLf & _
            "  var xhr = new XMLHttpRequest();" & vbCrLf & _
            "  xhr.open(""GET"", url, true);" & vbCrLf & _
            "  xhr.onload = function () {" & vbCrLf & _
            "    var rows = JSON.parse(xhr.responseText);" & vbCrLf & _
            "    list.length = 1;" & vbCrLf & _
            "    for (var i = 0; i < rows.length; i++) list.add(new Option(rows[i][1], rows[i][0], false, rows[i][0] == value));" & vbCrLf & _
            "  };" & vbCrLf & _
            "  xhr.send();" & vbCrLf & _
            "}" & vbCrLf & _
            "var ewCountry = document.getElementById(""x_CountryID""), ewCity = document.getElementById(""x_CityID"");" & vbCrLf & _
            "ewFillList(ewCountry, ""lookup.aspx?lookup=country"", ewCountry.value);" & vbCrLf & _
            "if (ewCountry.value != """") ewFillList(ewCity, ""lookup.aspx?lookup=city&country="" + encodeURIComponent(ewCountry.value), ewCity.value);" & vbCrLf & _
            "ewCountry.onchange = function () { ewFillList(ewCity, ""lookup.aspx?lookup=city&country="" + encodeURIComponent(ewCountry.value), """"); };" & vbCrLf & _
            "</script>" & vbCrLf)
    End Sub

    Private Sub BuildControlTree(ByVal ctrl As CompanyBranchadd)
        ' Code page 65001 is UTF-8.
        ctrl.CodePage = 65001
        ' The master page wraps the "Content" template registered below; see masterpage_master.
        ctrl.MasterPageFile = "masterpage.master"
        Me.InitializeCulture()
        ' The build step of this template only installs RenderContent as the render method.
        Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildControlContent)))
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    ''' <summary>
    ''' FrameworkInitialize runs before the page's init events, so the code page, the master page
    ''' and the template are in place before them.
    ''' </summary>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        BuildControlTree(Me)
    End Sub
End Class
End Namespace
