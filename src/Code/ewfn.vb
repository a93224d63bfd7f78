'
' Shared helpers that the pages call unqualified. Per-request state lives in the request.
'
Public Module ewfn

    ''' <summary>
    ''' Used as the prefix of every session key that these files build and as the name of the
    ''' remember-me cookie. Renaming it makes values already stored in live sessions and in existing
    ''' cookies unreachable.
    ''' </summary>
    Public Const EW_PROJECT_NAME As String = "Travel_System_Centralized"

    ' Form error of the current request
    Public Property gsFormError() As String
        Get
            ' HttpContext.Items lasts for one request only, so an error set here never carries
            ' over to the next request. An unset entry yields Nothing, which Convert.ToString
            ' turns into an empty string.
            Return Convert.ToString(HttpContext.Current.Items("gsFormError"))
        End Get
        Set(ByVal Value As String)
            HttpContext.Current.Items("gsFormError") = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading a key that was never stored returns Nothing rather than raising an error, so callers
    ''' test the result with ew_Empty or convert it.
    ''' </summary>
    Public Property ew_Session(ByVal name As String) As Object
        Get
            Return HttpContext.Current.Session(name)
        End Get
        Set(ByVal Value As Object)
            HttpContext.Current.Session(name) = Value
        End Set
    End Property

    ' UserID of the signed-in user, as LoadUserID found it
    Public Function CurrentUserID() As Object
        ' Stays Nothing until cAdvancedSecurity.LoadUserID has stored a value in this session.
        Return ew_Session(EW_PROJECT_NAME & "_UserID")
    End Function

    ' Appends a message, separated by <br />
    Public Sub ew_AddMessage(ByRef msg As String, ByVal msgtoadd As String)
        ' An empty addition leaves msg unchanged, and the separator is added only between two
        ' messages. For example, "a" plus "b" gives "a<br />b", while "" plus "b" gives "b".
        If ew_NotEmpty(msgtoadd) Then
            If ew_NotEmpty(msg) Then msg &= "<br />"
            msg &= msgtoadd
        End If
    End Sub

    Public Function ew_AdjustSql(ByVal value As Object) As String
        ' Trims the value and then doubles each single quote, so O'Brien becomes O''Brien for use
        ' inside a quoted SQL literal. Nothing becomes an empty string.
        Return Convert.ToString(value).Trim().Replace("'", "''")
    End Function

    Public Function ew_BtnCaption(ByVal caption As String) As String
        Return ew_HtmlEncode(caption)
    End Function

    ' Empty passes; otherwise an optional sign and digits
    Public Function ew_CheckInteger(ByVal value As Object) As Boolean
        ' Blank passes because required-field checks report it separately. " -12 " passes after
        ' trimming, while "1.5" and "1e3" fail.
        If ew_Empty(value) Then Return True
        Return Text.RegularExpressions.Regex.IsMatch(Convert.ToString(value).Trim(), "^[+-]?\d+$")
    End Function

    Public Function ew_ConvertFullUrl(ByVal url As String) As String
        ' Any colon is taken as a scheme, so such a URL comes back unchanged. Anything else is
        ' resolved against the current request URL, so a bare page name lands in the same folder
        ' as the current page.
        If url.Contains(":") Then Return url
        Dim current As Uri = HttpContext.Current.Request.Url
        Return New Uri(current, url).ToString()
    End Function

    Public Function ew_ConvertToBool(ByVal value As Object) As Boolean
        If ew_Empty(value) Then Return False
        If TypeOf value Is Boolean Then Return CBool(value)
        ' Common spellings of true are matched without regard to case. Other text counts as true
        ' only if it is numeric and nonzero, so "2" is true while "0", "no" and "abc" are false.
        Select Case Convert.ToString(value).Trim().ToLowerInvariant()
            Case "1", "true", "y", "yes", "on" : Return True
            Case Else : Return IsNumeric(value) AndAlso CDbl(value) <> 0
        End Select
    End Function

    Public Function ew_CurrentDateTime() As DateTime
        Return DateTime.Now
    End Function

    Public Function ew_CurrentPage() As String
        Return ew_GetPageName(HttpContext.Current.Request.Url.AbsolutePath)
    End Function

    Public Function ew_Empty(ByVal value As Object) As Boolean
        ' Whitespace-only text counts as empty, as does a DBNull read from the database.
        Return value Is Nothing OrElse IsDBNull(value) OrElse Convert.ToString(value).Trim() = ""
    End Function

    Public Function ew_NotEmpty(ByVal value As Object) As Boolean
        Return Not ew_Empty(value)
    End Function

    ' Date formats: 11 = dd/mm/yyyy hh:mm:ss
    Private Function ew_DateFormat(ByVal namedformat As Integer) As String
        Select Case namedformat
            ' The quoted '/' and ':' are literal separators, so the output is the same under any
            ' culture. Format 11 puts the day first with a 24-hour clock, and every other number
            ' falls back to year-first.
            Case 11 : Return "dd'/'MM'/'yyyy HH':'mm':'ss"
            Case Else : Return "yyyy'/'MM'/'dd HH':'mm':'ss"
        End Select
    End Function

    Public Function ew_FormatDateTime(ByVal value As Object, ByVal namedformat As Integer) As Object
        ' Non-dates are returned unchanged, so invalid input is redisplayed as it was typed.
        If ew_Empty(value) OrElse Not IsDate(value) Then Return value
        Return CDate(value).ToString(ew_DateFormat(namedformat), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Reads a date shown in the given format back into a DateTime
    Public Function ew_UnformatDateTime(ByVal value As Object, ByVal namedformat As Integer) As Object
        If ew_Empty(value) OrElse TypeOf value Is DateTime Then Return value
        Dim fmt As String = ew_DateFormat(namedformat)
        Dim dt As DateTime
        ' Accepts the full pattern or only its date part (the text before the space), so a date
        ' typed without a time still parses, with the time at midnight. Text that fails both
        ' patterns is returned as it came, still a String.
        If DateTime.TryParseExact(Convert.ToString(value).Trim(), New String() {fmt, fmt.Split(" "c)(0)}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return dt
        Return value
    End Function

    Public Function ew_Get(ByVal name As String) As String
        Return Convert.ToString(HttpContext.Current.Request.QueryString(name))
    End Function

    Public Function ew_GetPageName(ByVal url As String) As String
        ' Drops the query string, then keeps the text after the last slash. With no slash,
        ' LastIndexOf gives -1 and the +1 makes the start 0, so the whole string is returned.
        If url.Contains("?") Then url = url.Substring(0, url.IndexOf("?"))
        Return url.Substring(url.LastIndexOf("/") + 1)
    End Function

    Public Sub ew_Header(ByVal cache As Boolean)
        Dim response As HttpResponse = HttpContext.Current.Response
        response.ContentType = "text/html"
        response.Charset = "utf-8"
        If Not cache Then
            response.Cache.SetCacheability(HttpCacheability.NoCache)
            response.AddHeader("Pragma", "no-cache")
        End If
    End Sub

    Public Function ew_HtmlEncode(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    Public Sub ew_Write(ByVal value As Object)
        HttpContext.Current.Response.Write(value)
    End Sub

    ' Renders attributes as name="value" pairs, then the custom attributes
    Public Function ew_AttributesToString(ByVal attrs As Dictionary(Of String, String), ByVal custom As String) As String
        Dim s As String = ""
        For Each kv As KeyValuePair(Of String, String) In attrs
            ' Empty values are left out entirely rather than rendered as name="". Values are
            ' HTML-encoded, but keys and the custom text are written as given.
            If ew_NotEmpty(kv.Value) Then s &= " " & kv.Key & "=""" & ew_HtmlEncode(kv.Value) & """"
        Next
        If ew_NotEmpty(custom) Then s &= " " & custom
        Return s
    End Function

End Module
