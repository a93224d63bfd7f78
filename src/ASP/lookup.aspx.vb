Namespace ASP
''' <summary>
''' Lookup lists for the add page's country and city selections, as JSON [value, text] pairs:
''' ?lookup=country gives the active countries, ?lookup=city&amp;country=N that country's cities.
''' </summary>
Public Class lookup
    Inherits AspNetMaker9_Travel_System_Centralized

    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Admin/lookup.aspx"
    End Sub

    ''' <summary>
    ''' Render is overridden, so the response body is only the JSON text, with no page markup.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Response.ContentType = "application/json"
        ' A request without a logged-in user gets status 403 and an empty body.
        If Not New cAdvancedSecurity(Nothing).IsLoggedIn() Then
            Response.StatusCode = 403
            Exit Sub
        End If
        ' The country query is the default, so any lookup value other than "city" returns
        ' countries.
        Dim sSql As String = "SELECT [CountryID], [Name_Unused] FROM [dbo].[Country] WHERE [IsActiveWebsite] = 1 ORDER BY [Name_Unused] Asc"
        Dim params As New Specialized.OrderedDictionary
        If ew_Get("lookup") = "city" Then
            sSql = "SELECT [CityID], [Name_Unused] FROM [dbo].[City] WHERE [CountryID] = @country ORDER BY [Name_Unused] Asc"
            ' A missing or non-integer country becomes 0. The value is always passed as a
            ' parameter, never put into the SQL text.
            params.Add("country", If(ew_CheckInteger(ew_Get("country")) AndAlso ew_NotEmpty(ew_Get("country")), CInt(ew_Get("country")), 0))
        End If
        Dim items As New List(Of String)
        Using conn As New cConnection
            Using dr As Data.SqlClient.SqlDataReader = conn.GetDataReader(sSql, params)
                While dr.Read()
                    ' Each row becomes ["value", "text"], with both parts escaped as JavaScript
                    ' strings. The page script reads them as rows[i][0] and rows[i][1].
                    items.Add("[""" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dr(0))) & """, """ & HttpUtility.JavaScriptStringEncode(Convert.ToString(dr(1))) & """]")
                End While
            End Using
        End Using
        writer.Write("[" & String.Join(", ", items) & "]")
    End Sub
End Class
End Namespace
