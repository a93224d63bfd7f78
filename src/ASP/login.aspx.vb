Namespace ASP
Public Class login
    Inherits Global.login

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Admin/login.aspx"
    End Sub

    Private Sub BuildControlContent(ByVal ctrl As Control)
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderContent))
    End Sub

    ''' <summary>
    ''' The user name is refilled from login_page.Username and HTML-encoded. The password box is
    ''' always written empty.
    ''' </summary>
    Private Sub RenderContent(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
        writer.Write(vbCrLf & "<p class=""aspnetmaker ewTitle"">")
        writer.Write(Language.Phrase("Login"))
        writer.Write("</p>" & vbCrLf)
        ' Any messages held by the login page object appear above the form.
        login_page.ShowMessage()
        ' The form has no action attribute, so it posts back to the page's own URL.
        writer.Write(vbCrLf & "<form method=""post"">" & vbCrLf & "<table class=""ewTable"">" & vbCrLf & vbTab & "<tr><td>")
        writer.Write(Language.Phrase("UserName"))
        writer.Write("</td><td><input type=""text"" name=""username"" id=""username"" value=""")
        writer.Write(ew_HtmlEncode(login_page.Username))
        writer.Write(""" /></td></tr>" & vbCrLf & vbTab & "<tr><td>")
        writer.Write(Language.Phrase("Password"))
        writer.Write("</td><td><input type=""password"" name=""password"" id=""password"" /></td></tr>" & vbCrLf & vbTab & "<tr><td>&nbsp;</td><td><label><input type=""checkbox"" name=""rememberme"" id=""rememberme"" value=""1""")
        ' The remember-me box is ticked when login_page.RememberMe is set.
        If login_page.RememberMe Then writer.Write(" checked=""checked""")
        writer.Write(" />")
        writer.Write(Language.Phrase("RememberMe"))
        writer.Write("</label></td></tr>" & vbCrLf & "</table>" & vbCrLf & "<p />" & vbCrLf & "<input type=""submit"" name=""btnSubmit"" id=""btnSubmit"" value=""")
        writer.Write(ew_BtnCaption(Language.Phrase("LoginBtn")))
        writer.Write(""" />" & vbCrLf & "</form>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' The setup matches the add page: UTF-8 output, the master page, and a content template whose
    ''' build step installs RenderContent.
    ''' </summary>
    Private Sub BuildControlTree(ByVal ctrl As login)
        ctrl.CodePage = 65001
        ctrl.MasterPageFile = "masterpage.master"
        Me.InitializeCulture()
        Me.AddContentTemplate("Content", New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildControlContent)))
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf))
    End Sub

    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        BuildControlTree(Me)
    End Sub
End Class
End Namespace
