Namespace ASP
Public Class masterpage_master
    Inherits System.Web.UI.MasterPage

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Admin/masterpage.master"
    End Sub

    ''' <summary>
    ''' The page's HTML around the "Content" placeholder, filled from the page's content template.
    ''' </summary>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        Me.ContentPlaceHolders.Add("content")
        Dim parser As IParserAccessor = Me
        ' This literal holds everything that comes before the placeholder: the doctype, the UTF-8
        ' meta tag, the title, the shared styles for ewTable and the message classes, and the
        ' heading.
        parser.AddParsedSubObject(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf & "<meta charset=""utf-8"" />" & vbCrLf & "<title>Travel System Centralized</title>" & vbCrLf & _
            "<style type=""text/css"">body { font-family: sans-serif; font-size: 14px; } .ewTable td { padding: 4px 8px; border-bottom: 1px solid #ddd; } .ewTableHeader td { font-weight: bold; } .ewErrorMessage { color: #b00; } .ewSuccessMessage { color: #070; }</style>" & vbCrLf & _
            "</head>" & vbCrLf & "<body>" & vbCrLf & "<h2>Travel System Centralized</h2>" & vbCrLf))
        Dim placeholder As New WebControls.ContentPlaceHolder()
        placeholder.ID = "Content"
        ' When the page supplies no "Content" template, the placeholder stays empty and only the
        ' surrounding HTML is written.
        If Me.ContentTemplates IsNot Nothing AndAlso Me.ContentTemplates("Content") IsNot Nothing Then
            DirectCast(Me.ContentTemplates("Content"), ITemplate).InstantiateIn(placeholder)
        End If
        ' The order of the AddParsedSubObject calls is the output order: the opening HTML, then
        ' the page content, then the closing tags.
        parser.AddParsedSubObject(placeholder)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub
End Class
End Namespace
