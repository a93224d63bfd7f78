' Shows a confirmation page listing the Client records about to be deleted, inside the master
' page's "Content" placeholder. FrameworkInitialize builds the control tree, which registers a
' template whose content control draws itself through RenderContent. RenderContent loads the
' recordset from Client_delete and sends the user back to the list page when there are no rows.
' Otherwise it writes a posting form that carries one hidden key_m input per selected key,
' followed by a read-only table of the rows. For each row it resets Client's attributes, loads the
' row values and calls RenderRow, and only then reads the per-field attributes and view values, so
' that order must be kept.
Imports System.Web.UI

Namespace ASP
Public Class Clientdelete
    Inherits Global.Clientdelete

    Public Sub New()
        ' Sets the page's own app-relative path so that relative paths resolve against the Admin
        ' folder.
        Me.AppRelativeVirtualPath = "~/Admin/Clientdelete.aspx"
        ' ScriptTimeout is measured in seconds, so this value lets a long-running delete request
        ' continue far past the default limit.
        Me.Server.ScriptTimeout = 30000000
    End Sub

    Private Sub BuildControlContent(ByVal ctrl As Control)
        ' Replaces the control's normal child rendering with RenderContent, so everything in the
        ' content area comes from the writer calls below.
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderContent))
    End Sub

    Private Sub RenderContent(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
        writer.Write("<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf & "<!--")
        writer.Write(vbCrLf & "Client_delete.ValidateRequired = true; // uses JavaScript validation" & vbCrLf)
        writer.Write("//-->" & vbCrLf & "</script>" & vbCrLf)
        ' TotalRecs is checked right after loading, so a count of zero or less means there is
        ' nothing to confirm.
        Client_delete.Recordset = Client_delete.LoadRecordset()
        If (Client_delete.TotalRecs <= 0) Then
            ' No record found, exit
            If (Client_delete.Recordset IsNot Nothing) Then
                ' The recordset is closed and disposed before leaving, so it is not left open when
                ' there are no rows.
                Client_delete.Recordset.Close()
                Client_delete.Recordset.Dispose()
            End If
            ' Returns to the list page instead of showing an empty confirmation table.
            Client_delete.Page_Terminate("Clientlist.aspx") ' Return to list
        End If
        writer.Write(vbCrLf & "<p class=""aspnetmaker ewTitle"">")
        writer.Write(Language.Phrase("Delete"))
        writer.Write("&nbsp;")
        writer.Write(Language.Phrase("TblTypeTABLE"))
        writer.Write(Client.TableCaption)
        writer.Write("</p>" & vbCrLf & "<p class=""aspnetmaker""><a href=""")
        writer.Write(Client.ReturnUrl)
        writer.Write(""">")
        writer.Write(Language.Phrase("GoBack"))
        writer.Write("</a></p>" & vbCrLf)
        Client_delete.ShowPageHeader()
        Client_delete.ShowMessage()
        ' Posting the form sends a_delete with the value D and the table name t, together with the
        ' key inputs written below.
        writer.Write(vbCrLf & "<form method=""post"">" & vbCrLf & "<p />" & vbCrLf & "<input type=""hidden"" name=""t"" id=""t"" value=""Client"" />" & vbCrLf & "<input type=""hidden"" name=""a_delete"" id=""a_delete"" value=""D"" />" & vbCrLf)
        Dim RecordKey1 As Object
        ' RecKeys holds the selected records, and each one gets its own hidden input.
        For Each RecordKey1 In Client_delete.RecKeys
            Dim sKeyValue1 As String = ""
            ' A composite key arrives as a string array and is joined with commas, so {"5","12"}
            ' becomes "5,12". A single key is converted to a string as it is.
            If IsArray(RecordKey1) Then
                sKeyValue1 = String.Join(",", CType(RecordKey1, String()))
            Else
                sKeyValue1 = Convert.ToString(RecordKey1)
            End If
            ' Every key reuses the name key_m, so the post carries the keys as a repeated field.
            ' Each value is HTML-encoded because it sits inside an attribute.
            writer.Write(vbCrLf & "<input type=""hidden"" name=""key_m"" id=""key_m"" value=""")
            writer.Write(ew_HtmlEncode(sKeyValue1))
            writer.Write(""" />" & vbCrLf)
        Next
        writer.Write(vbCrLf & "<table class=""ewGrid""><tr><td class=""ewGridContent"">" & vbCrLf & "<div class=""ewGridMiddlePanel"">" & vbCrLf & "<table cellspacing=""0"" class=""ewTable ewTableSeparate"">" & vbCrLf)
        writer.Write(Client.TableCustomInnerHtml)
        writer.Write(vbCrLf & vbTab & "<thead>" & vbCrLf & vbTab & "<tr class=""ewTableHeader"">" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.CompanyID.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.RegisteredFromApplicationID.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.ClientName.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.ClientCityID.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.ClientMail.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.RegisterDate.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & vbTab & "<td valign=""top"">")
        writer.Write(Client.UserID.FldCaption)
        writer.Write("</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf & vbTab & "</thead>" & vbCrLf & vbTab & "<tbody>" & vbCrLf)
        ' RecCnt starts at zero and goes up by one for each row read, so after the loop it equals
        ' the number of rows shown.
        Client_delete.RecCnt = 0
        Do While Client_delete.Recordset.Read()
            Client_delete.RecCnt += 1

            ' Init row class and style
            Client.ResetAttrs()
            Client.RowType = 1 ' View

            ' Get the field contents
            Client_delete.LoadRowValues(Client_delete.Recordset)

            ' Render row
            Client_delete.RenderRow()
            writer.Write(vbCrLf & vbTab & "<tr")
            writer.Write(Client.RowAttributes)
            writer.Write(">" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.CompanyID.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.CompanyID.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.CompanyID.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.RegisteredFromApplicationID.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.RegisteredFromApplicationID.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.RegisteredFromApplicationID.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.ClientName.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.ClientName.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.ClientName.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.ClientCityID.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.ClientCityID.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.ClientCityID.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.ClientMail.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.ClientMail.ViewAttributes)
            writer.Write(">" & vbCrLf)
            ' The mail value is wrapped in an anchor only when LinkAttributes is not empty.
            ' Otherwise it is written as plain text.
            If ew_NotEmpty(Client.ClientMail.LinkAttributes) Then
                writer.Write(vbCrLf & "<a")
                writer.Write(Client.ClientMail.LinkAttributes)
                writer.Write(">")
                writer.Write(Client.ClientMail.ListViewValue)
                writer.Write("</a>" & vbCrLf)
            Else
                writer.Write(Client.ClientMail.ListViewValue)
                writer.Write(vbCrLf)
            End If
            writer.Write(vbCrLf & "</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.RegisterDate.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.RegisterDate.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.RegisterDate.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & vbTab & "<td")
            writer.Write(Client.UserID.CellAttributes)
            writer.Write(">" & vbCrLf & "<div")
            writer.Write(Client.UserID.ViewAttributes)
            writer.Write(">")
            writer.Write(Client.UserID.ListViewValue)
            writer.Write("</div>" & vbCrLf & "</td>" & vbCrLf & vbTab & "</tr>" & vbCrLf)
        Loop
        ' The recordset is closed only after every row has been read, because the loop reads
        ' directly from it.
        Client_delete.Recordset.Close()
        Client_delete.Recordset.Dispose()
        writer.Write(vbCrLf & vbTab & "</tbody>" & vbCrLf & "</table>" & vbCrLf & "</div>" & vbCrLf & "</td></tr></table>" & vbCrLf & "<p />" & vbCrLf & "<input type=""submit"" name=""Action"" id=""Action"" value=""")
        ' The submit button's caption comes from the language phrase and passes through
        ' ew_BtnCaption before it is written.
        writer.Write(ew_BtnCaption(Language.Phrase("DeleteBtn")))
        writer.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
        Client_delete.ShowPageFooter()
        writer.Write(vbCrLf & "<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf & "<!--" & vbCrLf & "// Write your table-specific startup script here" & vbCrLf & "// document.write(""page loaded"");" & vbCrLf & "//-->" & vbCrLf & "</script>" & vbCrLf)
    End Sub

    Private Sub BuildControlTree(ByVal ctrl As Clientdelete)
        ' Code page 65001 is UTF-8.
        ctrl.CodePage = 65001
        ctrl.MasterPageFile = "masterpage.master"
        ' Culture is initialised before the content template is registered, so language phrases
        ' are resolved in the request's culture when rendering happens.
        Me.InitializeCulture()
        ' Ties BuildControlContent to the master page's "Content" placeholder. That method in turn
        ' attaches RenderContent as the render delegate.
        Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildControlContent)))
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    ''' <summary>
    ''' Runs the base initialisation first, then builds this page's tree. This way the master page
    ''' and template are set before the page goes further through its life cycle.
    ''' </summary>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        BuildControlTree(Me)
    End Sub
End Class
End Namespace
