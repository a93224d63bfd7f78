'
' Base of the table classes: fields, keys, the table's session state, SQL and the Row_ events
'
Public Class cTable
    Implements IDisposable

    ''' <summary>
    ''' TableVar builds session keys, language phrase lookups and URL names. TableName is the name
    ''' used in SQL and starts equal to TableVar.
    ''' </summary>
    Public TableVar As String
    Public TableName As String
    Public ListPage As String
    Public Language As cLanguage
    Public Fields As New List(Of cField)
    Public KeyField As cField
    Public CurrentAction As String = ""
    Public CurrentFilter As String = ""
    Public CurrentMode As String = ""
    Public CurrentMasterTable As String = ""
    Public StartRecordNumber As Integer = 1
    Public DetailAdd As Boolean = False
    Public Export As String = ""
    Public RowType As Integer
    Public SendEmail As Boolean = False
    Public EventCancelled As Boolean = False
    Public CancelMessage As String = ""
    Public UseTokenInUrl As Boolean = False
    Public TableCustomInnerHtml As String = ""
    ''' <summary>
    ''' Rendered by RowAttributes. It is emptied by ResetAttrs, so entries never outlive one row.
    ''' </summary>
    Public RowAttrs As New Dictionary(Of String, String)
    Protected Page As AspNetMakerPage

    Public Sub New(ByVal APage As AspNetMakerPage, ByVal tblvar As String, ByVal listpage As String)
        Page = APage
        Language = APage.Language
        TableVar = tblvar
        TableName = tblvar
        Me.ListPage = listpage
    End Sub

    Protected Function AddField(ByVal fldvar As String, ByVal fldname As String) As cField
        ' Fields keeps the order of the AddField calls. That order is what ResetAttrs,
        ' SetupFieldTitles and lookups with Fields.Find see.
        Dim fld As New cField(Me, fldvar, fldname)
        Fields.Add(fld)
        Return fld
    End Function

    Public ReadOnly Property TableCaption() As String
        Get
            Return Language.TablePhrase(TableVar, "caption")
        End Get
    End Property

    Public ReadOnly Property RowAttributes() As String
        Get
            Return ew_AttributesToString(RowAttrs, "")
        End Get
    End Property

    Public Sub ResetAttrs()
        ' Clears the row's attributes and every field's attributes, so settings from the
        ' previously rendered row do not carry over.
        RowAttrs.Clear()
        For Each fld As cField In Fields
            fld.ResetAttrs()
        Next
    End Sub

    ' Field titles (tooltips) from the language file
    Public Sub SetupFieldTitles()
        For Each fld As cField In Fields
            Dim title As String = Language.FieldPhrase(TableVar, fld.FldVar, "title")
            ' A missing phrase adds no title attribute at all, rather than an empty one.
            If ew_NotEmpty(title) Then fld.EditAttrs("title") = title
        Next
    End Sub

    Private Function SessionName(ByVal name As String) As String
        ' Keeps each table's session state apart. For CompanyBranch, "ReturnUrl" becomes
        ' EW_PROJECT_NAME & "_CompanyBranch_ReturnUrl", which cannot collide with another table's
        ' entry.
        Return EW_PROJECT_NAME & "_" & TableVar & "_" & name
    End Function

    Public Function GetKey(ByVal fld As String) As Object
        ' Reads the per-field entry "Key_" plus the field name, e.g. Key_BranchID. It returns
        ' Nothing if SetKey has not been called in this session.
        Return ew_Session(SessionName("Key_" & fld))
    End Function

    Public Sub SetKey(ByVal fld As String, ByVal value As Object)
        ew_Session(SessionName("Key_" & fld)) = value
    End Sub

    Public Property ReturnUrl() As String
        Get
            Dim url As String = Convert.ToString(ew_Session(SessionName("ReturnUrl")))
            ' Falls back to the table's list page when no return URL has been saved in the
            ' session.
            If ew_Empty(url) Then url = ListPage
            Return url
        End Get
        Set(ByVal Value As String)
            ew_Session(SessionName("ReturnUrl")) = Value
        End Set
    End Property

    Public Property CurrentDetailTable() As String
        Get
            Return Convert.ToString(ew_Session(SessionName("DetailTable")))
        End Get
        Set(ByVal Value As String)
            ew_Session(SessionName("DetailTable")) = Value
        End Set
    End Property

    ' Filter on the key; a key that is not an integer matches nothing
    Public ReadOnly Property KeyFilter() As String
        Get
            ' Only an integer is placed into the SQL text, and anything else yields a filter that
            ' is always false, so no row matches. "+7" becomes "[BranchID] = 7". A digit string
            ' beyond the range of Long passes the pattern check but makes CLng throw an
            ' OverflowException.
            If ew_Empty(KeyField.CurrentValue) OrElse Not ew_CheckInteger(KeyField.CurrentValue) Then Return "0=1"
            Return "[" & KeyField.FldName & "] = " & CLng(KeyField.CurrentValue)
        End Get
    End Property

    Public ReadOnly Property KeyUrl() As String
        Get
            ' URL-encodes the value, so a space becomes "+" and "&" becomes "%26". This keeps the
            ' pair intact when it is appended to a query string.
            Return KeyField.FldVar & "=" & HttpUtility.UrlEncode(Convert.ToString(KeyField.CurrentValue))
        End Get
    End Property

    Public ReadOnly Property SQL() As String
        Get
            Dim s As String = "SELECT * FROM [dbo].[" & TableName & "]"
            ' CurrentFilter is appended as given, so it must already be valid SQL. KeyFilter is
            ' one producer of such text.
            If ew_NotEmpty(CurrentFilter) Then s &= " WHERE " & CurrentFilter
            Return s
        End Get
    End Property

    ' Inserts the row; with SendEmail, mails a notification
    Public Function Insert(ByVal rs As OrderedDictionary) As Integer
        Dim names As New List(Of String), params As New OrderedDictionary
        For Each kv As DictionaryEntry In rs
            ' Keys become bracketed column names in the dictionary's order, and values are bound
            ' as p0, p1 and so on. For example, BranchID, LanguageID and Name give "([BranchID],
            ' [LanguageID], [Name]) VALUES (@p0, @p1, @p2)".
            names.Add("[" & kv.Key & "]")
            params.Add("p" & params.Count, kv.Value)
        Next
        Dim sql As String = "INSERT INTO [dbo].[" & TableName & "] (" & String.Join(", ", names) & ") VALUES (@" & String.Join(", @", params.Keys.Cast(Of String)()) & ")"
        Dim result As Integer = Page.Conn.Execute(sql, params)
        ' Mail is sent only after Execute has returned. If the insert throws, no mail goes out.
        If SendEmail Then SendNotification(rs)
        Return result
    End Function

    Public Function Delete(ByVal rs As OrderedDictionary) As Integer
        Dim params As New OrderedDictionary
        ' The key value is looked up by the column name (FldName), so the dictionary passed in
        ' must be keyed by column names, as Insert's is.
        params.Add("key", rs(KeyField.FldName))
        Return Page.Conn.Execute("DELETE FROM [dbo].[" & TableName & "] WHERE [" & KeyField.FldName & "] = @key", params)
    End Function

    ' Notification mail to the recipient in web.config, delivered as its mail settings say
    Private Sub SendNotification(ByVal rs As OrderedDictionary)
        Dim sender As String = Configuration.ConfigurationManager.AppSettings("EW_SENDER_EMAIL")
        Dim recipient As String = Configuration.ConfigurationManager.AppSettings("EW_RECIPIENT_EMAIL")
        ' If either setting is missing, the insert simply goes unnotified, with no error.
        If ew_Empty(sender) OrElse ew_Empty(recipient) Then Exit Sub
        Dim body As New Text.StringBuilder
        For Each kv As DictionaryEntry In rs
            ' The body has one "column: value" line for each inserted value, in insert order.
            ' DBNull and Nothing print as empty text.
            body.AppendLine(kv.Key & ": " & Convert.ToString(kv.Value))
        Next
        ' Mono's SmtpClient leaves the delivery settings of web.config unread, so they are set here
        Dim settings As Net.Configuration.SmtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
        Dim smtp As New Net.Mail.SmtpClient()
        ' Other delivery methods keep SmtpClient's own defaults.
        If settings IsNot Nothing AndAlso settings.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory Then
            Dim folder As String = settings.SpecifiedPickupDirectory.PickupDirectoryLocation
            ' An app-relative "~" path is mapped to a physical folder. CreateDirectory does
            ' nothing if the folder already exists.
            If folder.StartsWith("~") Then folder = HttpContext.Current.Server.MapPath(folder)
            IO.Directory.CreateDirectory(folder)
            smtp.DeliveryMethod = settings.DeliveryMethod
            smtp.PickupDirectoryLocation = folder
        End If
        ' The subject is the localized phrase followed by the table caption. Using disposes the
        ' message even when sending fails.
        Using msg As New Net.Mail.MailMessage(sender, recipient, Language.Phrase("MailSubjectAdd") & " " & TableCaption, body.ToString())
            Try
                smtp.Send(msg)
            Catch ex As Net.Mail.SmtpException
                ' The row is in; a notification that could not be sent does not undo it
            End Try
        End Using
    End Sub

    ' Row Selecting event
    Public Overridable Sub Row_Selecting(ByRef filter As String)
    End Sub

    ' Row Selected event
    Public Overridable Sub Row_Selected(ByRef rs As OrderedDictionary)
    End Sub

    ' Row Rendering event
    Public Overridable Sub Row_Rendering()
    End Sub

    ' Row Rendered event
    Public Overridable Sub Row_Rendered()
    End Sub

    ' Row Inserting event
    Public Overridable Function Row_Inserting(ByVal rsold As OrderedDictionary, ByRef rsnew As OrderedDictionary) As Boolean
        ' The default allows the insert. An override that returns False vetoes it, and in
        ' GridInsert that also ends the loop.
        Return True
    End Function

    ' Row Inserted event
    Public Overridable Sub Row_Inserted(ByVal rsold As OrderedDictionary, ByVal rsnew As OrderedDictionary)
    End Sub

    ' Row Deleting event
    Public Overridable Function Row_Deleting(ByVal rs As OrderedDictionary) As Boolean
        ' The default allows the delete. An override can return False to veto it.
        Return True
    End Function

    ' Row Deleted event
    Public Overridable Sub Row_Deleted(ByVal rs As OrderedDictionary)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Page = Nothing
    End Sub
End Class

Public Class cCompanyBranch
    Inherits cTable
    ''' <summary>
    ''' zEmail is the field variable for the column Email. Form values use FldVar, while Insert and
    ''' Delete use column names.
    ''' </summary>
    Public BranchID, CompanyID, CompanyCountryID, CountryID, CityID, Name_Unused, zEmail, Tele, Fax, WorkingHours, GoogleMap, Show, Sort, UserID_Add, Date_Add, UserID_Edit, Date_Edit As cField

    Public Sub New(ByVal APage As AspNetMakerPage)
        MyBase.New(APage, "CompanyBranch", "CompanyBranchlist.aspx")
        BranchID = AddField("BranchID", "BranchID")
        CompanyID = AddField("CompanyID", "CompanyID")
        CompanyCountryID = AddField("CompanyCountryID", "CompanyCountryID")
        CountryID = AddField("CountryID", "CountryID")
        CityID = AddField("CityID", "CityID")
        Name_Unused = AddField("Name_Unused", "Name_Unused")
        zEmail = AddField("zEmail", "Email")
        Tele = AddField("Tele", "Tele")
        Fax = AddField("Fax", "Fax")
        WorkingHours = AddField("WorkingHours", "WorkingHours")
        GoogleMap = AddField("GoogleMap", "GoogleMap")
        Show = AddField("Show", "Show")
        Sort = AddField("Sort", "Sort")
        ' Sets the default integer-format error text for Sort.
        Sort.FldDefaultErrMsg = Language.Phrase("IncorrectInteger")
        UserID_Add = AddField("UserID_Add", "UserID_Add")
        Date_Add = AddField("Date_Add", "Date_Add")
        UserID_Edit = AddField("UserID_Edit", "UserID_Edit")
        Date_Edit = AddField("Date_Edit", "Date_Edit")
        ' KeyFilter, KeyUrl, ViewUrl and Delete all go through this field.
        KeyField = BranchID
    End Sub

    Public ReadOnly Property ViewUrl() As String
        Get
            Return "CompanyBranchview.aspx?" & KeyUrl
        End Get
    End Property

    ' List of the detail table's rows under this branch
    Public ReadOnly Property DetailUrl() As String
        Get
            ' The page name comes from CurrentDetailTable plus "list.aspx". For example,
            ' CompanyBranchDictionary with branch 5 gives
            ' "CompanyBranchDictionarylist.aspx?showmaster=CompanyBranch&BranchID=5". With no
            ' detail table set, the result starts with "list.aspx".
            Return CurrentDetailTable & "list.aspx?showmaster=" & TableVar & "&" & KeyUrl
        End Get
    End Property
End Class

Public Class cCompanyBranchDictionary
    Inherits cTable
    Public ID, BranchID, LanguageID, Name As cField

    Public Sub New(ByVal APage As AspNetMakerPage)
        MyBase.New(APage, "CompanyBranchDictionary", "CompanyBranchDictionarylist.aspx")
        ID = AddField("ID", "ID")
        BranchID = AddField("BranchID", "BranchID")
        LanguageID = AddField("LanguageID", "LanguageID")
        ' LanguageID is the column that ValidateGridForm checks with ew_CheckInteger, and this
        ' sets its default error text.
        LanguageID.FldDefaultErrMsg = Language.Phrase("IncorrectInteger")
        Name = AddField("Name", "Name")
        KeyField = ID
        ' Set only on the two dictionary tables, the ones cDetailGrid fills from the branch add
        ' page.
        DetailAdd = True
    End Sub
End Class

Public Class cCompanyBranchContactDictionary
    Inherits cTable
    Public ID, BranchID, LanguageID, ContactName As cField

    Public Sub New(ByVal APage As AspNetMakerPage)
        MyBase.New(APage, "CompanyBranchContactDictionary", "CompanyBranchContactDictionarylist.aspx")
        ID = AddField("ID", "ID")
        BranchID = AddField("BranchID", "BranchID")
        LanguageID = AddField("LanguageID", "LanguageID")
        LanguageID.FldDefaultErrMsg = Language.Phrase("IncorrectInteger")
        ' ContactName is the second grid column for this table, in the place that Name takes in
        ' CompanyBranchDictionary.
        ContactName = AddField("ContactName", "ContactName")
        KeyField = ID
        DetailAdd = True
    End Sub
End Class

Public Class cUsers
    Inherits cTable
    Public UserID, UserName, Password, FullName, UserLevel As cField

    Public Sub New(ByVal APage As AspNetMakerPage)
        MyBase.New(APage, "Users", "Userslist.aspx")
        UserID = AddField("UserID", "UserID")
        UserName = AddField("UserName", "UserName")
        Password = AddField("Password", "Password")
        FullName = AddField("FullName", "FullName")
        UserLevel = AddField("UserLevel", "UserLevel")
        ' The integer UserID is the key here, while sign-in looks users up by UserName.
        KeyField = UserID
    End Sub
End Class

Public Class cClient
    Inherits cTable
    Public ClientID, CompanyID, RegisteredFromApplicationID, ClientName, ClientCityID, ClientMail, RegisterDate, UserID As cField

    Public Sub New(ByVal APage As AspNetMakerPage)
        MyBase.New(APage, "Client", "Clientlist.aspx")
        ClientID = AddField("ClientID", "ClientID")
        CompanyID = AddField("CompanyID", "CompanyID")
        RegisteredFromApplicationID = AddField("RegisteredFromApplicationID", "RegisteredFromApplicationID")
        ClientName = AddField("ClientName", "ClientName")
        ClientCityID = AddField("ClientCityID", "ClientCityID")
        ClientMail = AddField("ClientMail", "ClientMail")
        RegisterDate = AddField("RegisterDate", "RegisterDate")
        UserID = AddField("UserID", "UserID")
        ' ClientID is the key, so KeyFilter and Delete match on [ClientID].
        KeyField = ClientID
    End Sub
End Class
