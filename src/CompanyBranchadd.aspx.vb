' Adds a branch row. A first visit shows a blank form with defaults or, when BranchID is in the
' query string, a form filled from that row to copy. A post back reads the fields, validates them
' and inserts the row. Page_Load builds the inner page object, runs Page_Init for the login and
' add-permission checks, then runs Page_Main, which picks the action code and renders. Table
' objects live on the parent page and are reached through pass-through properties, so grids and
' rendering share them. With a detail table selected, master and detail inserts share one
' transaction. Messages wait in session until ShowMessage writes them.
Partial Class CompanyBranchadd
    Inherits AspNetMaker9_Travel_System_Centralized

    ''' <summary>
    ''' The page object is created at the start of Page_Load below and disposed in Page_Unload, so
    ''' it lives for one request only.
    ''' </summary>
    Public CompanyBranch_add As cCompanyBranch_add

    '
    ' Page class
    '
    Public Class cCompanyBranch_add
        Inherits AspNetMakerPage
        Implements IDisposable

        '
        ' Page Variables
        '
        Private RsWrk As ArrayList
        ''' <summary>
        ''' Reader reused by every lookup in RenderRow; each lookup releases it through
        ''' Conn.CloseTempDataReader before the next lookup assigns the field again.
        ''' </summary>
        Private drWrk As Data.Common.DbDataReader
        ''' <summary>
        ''' SQL text for the current lookup, rebuilt from scratch for each field; LoadRow and
        ''' LoadOldRecord declare a local of the same name, so they do not touch this field.
        ''' </summary>
        Private sSqlWrk As String
        ''' <summary>
        ''' WHERE body being assembled; each piece is wrapped in parentheses and joined with AND,
        ''' and it is reset to empty before each lookup so conditions from one field never leak into
        ''' the next query.
        ''' </summary>
        Private sWhereWrk As String
        ''' <summary>
        ''' Key condition for the current lookup, such as the selected ID; in the add branch it
        ''' becomes "0=1" when there is no numeric value to match.
        ''' </summary>
        Private sFilterWrk As String
        Private arwrk() As String
        ''' <summary>
        ''' Option list for a dropdown or radio field; a new list is assigned before each field, so
        ''' every field's EditValue keeps its own list object.
        ''' </summary>
        Private alwrk As ArrayList
        ''' <summary>
        ''' One option row for the Show field, with key "0" holding the stored value and key "1" the
        ''' caption.
        ''' </summary>
        Private odwrk As Specialized.OrderedDictionary
        Private armultiwrk() As String

        '
        ' Table specific message variables
        '
        Public PageHeader As String = ""
        ''' <summary>
        ''' Text written by ShowPageFooter; it is empty by default, so nothing is written unless it
        ''' or the Page_DataRendered hook sets it.
        ''' </summary>
        Public PageFooter As String = ""
        Public DbMasterFilter As String
        Public DbDetailFilter As String
        Public Priv As Integer
        ''' <summary>
        ''' Reader positioned on the source row by LoadOldRecord; Page_Main turns its current row
        ''' into the RsOld dictionary handed to AddRow. It is Nothing when no key was stored.
        ''' </summary>
        Public OldRecordset As Data.SqlClient.SqlDataReader = Nothing
        ''' <summary>
        ''' True when a source row key is present, from the query string on a first visit or from
        ''' the stored key on a post back; SetUpDetailParms uses it to put detail grids in "copy"
        ''' rather than "add" mode.
        ''' </summary>
        Public CopyRecord As Boolean

        '
        ' Multiple Message
        '
        Public Property Message() As String
            Get
                ' Returns the pending information text kept in session until ShowMessage writes
                ' and clears it.
                Return CStr(ew_Session("Travel_System_Centralized_Message"))
            End Get
            Set(ByVal Value As String)
                ' Assigning appends rather than replaces: the stored text is read
                ' (Convert.ToString turns a missing entry into an empty string), ew_AddMessage
                ' merges the new text into it, and the result goes back to session. Two
                ' assignments in one request therefore both appear.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Message") = sMessage
            End Set
        End Property

        ''' <summary>
        ''' Failure text uses its own session key, so it is collected and shown apart from the plain
        ''' and success messages; Page_Main, ValidateForm's caller and AddRow assign it on errors.
        ''' </summary>
        Public Property FailureMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Failure_Message"))
            End Get
            Set(ByVal Value As String)
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Failure_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Failure_Message") = sMessage
            End Set
        End Property

        ''' <summary>
        ''' Success text set by Page_Main after an insert is held in session, so it survives the
        ''' redirect that follows and waits until ShowMessage runs.
        ''' </summary>
        Public Property SuccessMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Success_Message"))
            End Get
            Set(ByVal Value As String)
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Success_Message") = sMessage
            End Set
        End Property

        ''' <summary>
        ''' Writes the three kinds in a fixed order, information, success, then failure, each in its
        ''' own paragraph class. Each text first passes through the Message_Showing hook, which may
        ''' change it by reference; the session entry is cleared only when something was written, so
        ''' a hook that blanks a message leaves the stored text for a later call.
        ''' </summary>
        Public Sub ShowMessage()
            Dim sMessage, sSuccessMessage, sErrorMessage As String
            sMessage = Message
            Message_Showing(sMessage, "")
            If ew_NotEmpty(sMessage) Then ' Separate Message Class
                ew_Write("<p class=""ewMessage"">" & sMessage & "</p>")
                ew_Session("Travel_System_Centralized_Message") = ""
            End If
            sSuccessMessage = SuccessMessage
            Message_Showing(sSuccessMessage, "success")
            If ew_NotEmpty(sSuccessMessage) Then ' Separate Message Class
                ew_Write("<p class=""ewSuccessMessage"">" & sSuccessMessage & "</p>")
                ew_Session("Travel_System_Centralized_Success_Message") = ""
            End If
            sErrorMessage = FailureMessage
            Message_Showing(sErrorMessage, "failure")
            If ew_NotEmpty(sErrorMessage) Then ' Separate Message Class
                ew_Write("<p class=""ewErrorMessage"">" & sErrorMessage & "</p>")
                ew_Session("Travel_System_Centralized_Failure_Message") = ""
            End If
        End Sub

        '
        ' Page URL
        ' 
        Public ReadOnly Property PageUrl() As String
            Get
                ' Builds a base URL ending in "?" or "&" so callers can append parameters
                ' directly; with tokens enabled the result is the current page, then "?t=", the
                ' TableVar and "&".
                PageUrl = ew_CurrentPage() & "?"
                If (Me.CompanyBranch.UseTokenInUrl) Then PageUrl &= "t=" & Me.CompanyBranch.TableVar & "&" ' Add page token
            End Get
        End Property

        '
        ' Show Page Header
        '
        Public Sub ShowPageHeader()
            ' The header text goes through the Page_DataRendering hook by reference and is written
            ' only if it is still non-empty afterwards.
            Dim sHeader As String = Me.PageHeader
            Me.Page_DataRendering(sHeader)
            If (ew_NotEmpty(sHeader)) Then ew_Write("<p class=""aspnetmaker"">" & sHeader & "</p>") ' Header
        End Sub

        '
        ' Show Page Footer
        '
        Public Sub ShowPageFooter()
            ' Same pattern as the header, using the Page_DataRendered hook instead.
            Dim sFooter As String = Me.PageFooter
            Me.Page_DataRendered(sFooter)
            If (ew_NotEmpty(sFooter)) Then ew_Write("<p class=""aspnetmaker"">" & sFooter & "</p>") ' Footer
        End Sub

        '
        ' Validate Post Back
        ' 
        Public Function IsPageRequest() As Boolean
            ' With tokens on, the request counts as this page's only when the "t" value equals
            ' TableVar. The query string is checked after the form, so a non-empty query "t"
            ' decides over the posted one. Without tokens every request is accepted.
            If Me.CompanyBranch.UseTokenInUrl Then
                Dim bPageRequest As Boolean = False
                If Not Me.ObjForm Is Nothing Then
                    bPageRequest = (Me.CompanyBranch.TableVar = Me.ObjForm.GetValue("t"))
                End If
                If ew_Get("t") <> "" Then
                    bPageRequest = (Me.CompanyBranch.TableVar = ew_Get("t"))
                End If
                Return bPageRequest
            Else
                Return True
            End If
        End Function

        ' Table specific funtions
        Public ReadOnly Property AspNetPage() As CompanyBranchadd
            Get
                ' The parent page, typed as this file's page class; the table objects below are
                ' stored on it.
                Return m_ParentPage
            End Get
        End Property
        ''' <summary>
        ''' Table object for the branch table, stored on the parent page rather than here, so
        ''' anything holding the parent sees the same instance and its state.
        ''' </summary>
        Public Property CompanyBranch() As cCompanyBranch
            Get
                Return Me.ParentPage.CompanyBranch
            End Get
            Set(ByVal Value As cCompanyBranch)
                Me.ParentPage.CompanyBranch = Value
            End Set
        End Property
        ''' <summary>
        ''' Grid object for the first detail table; ValidateForm and AddRow replace it with fresh
        ''' instances when that detail is active.
        ''' </summary>
        Public Property CompanyBranchDictionary_grid() As cCompanyBranchDictionary_grid
            Get
                Return Me.ParentPage.CompanyBranchDictionary_grid
            End Get
            Set(ByVal Value As cCompanyBranchDictionary_grid)
                Me.ParentPage.CompanyBranchDictionary_grid = Value
            End Set
        End Property
        ''' <summary>
        ''' Detail table object whose DetailAdd flag and BranchID key SetUpDetailParms and AddRow
        ''' read and set.
        ''' </summary>
        Public Property CompanyBranchDictionary() As cCompanyBranchDictionary
            Get
                Return Me.ParentPage.CompanyBranchDictionary
            End Get
            Set(ByVal Value As cCompanyBranchDictionary)
                Me.ParentPage.CompanyBranchDictionary = Value
            End Set
        End Property
        ''' <summary>
        ''' Users table object, created with the others in the constructor and disposed in
        ''' Page_Terminate.
        ''' </summary>
        Public Property Users() As cUsers
            Get
                Return Me.ParentPage.Users
            End Get
            Set(ByVal Value As cUsers)
                Me.ParentPage.Users = Value
            End Set
        End Property
        ''' <summary>
        ''' Grid object for the second detail table, handled the same way as the first.
        ''' </summary>
        Public Property CompanyBranchContactDictionary_grid() As cCompanyBranchContactDictionary_grid
            Get
                Return Me.ParentPage.CompanyBranchContactDictionary_grid
            End Get
            Set(ByVal Value As cCompanyBranchContactDictionary_grid)
                Me.ParentPage.CompanyBranchContactDictionary_grid = Value
            End Set
        End Property
        ''' <summary>
        ''' Second detail table object, configured by SetUpDetailParms like the first.
        ''' </summary>
        Public Property CompanyBranchContactDictionary() As cCompanyBranchContactDictionary
            Get
                Return Me.ParentPage.CompanyBranchContactDictionary
            End Get
            Set(ByVal Value As cCompanyBranchContactDictionary)
                Me.ParentPage.CompanyBranchContactDictionary = Value
            End Set
        End Property

        ' 
        '  Page class constructor
        ' 
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)
            ' Each table object below is created only when the parent page does not already hold
            ' one, so an instance set up earlier in the request is reused. Grid objects are built
            ' with the parent page, the others with this page object.
            MyBase.New()

            ' Initialize
            m_ParentPage = APage
            m_Page = Me
            m_PageID = "add"
            m_PageObjName = "CompanyBranch_add"
            m_PageObjTypeName = "cCompanyBranch_add"

            ' Initialize language object
            If Me.Language Is Nothing Then
                Me.Language = New cLanguage(Me)
            End If

            ' Table object (CompanyBranch)
            If Me.CompanyBranch Is Nothing Then
                Me.CompanyBranch = New cCompanyBranch(Me)
            End If

            ' Table object (CompanyBranchDictionary)
            If Me.CompanyBranchDictionary_grid Is Nothing Then
                Me.CompanyBranchDictionary_grid = New cCompanyBranchDictionary_grid(Me.ParentPage)
            End If
            If Me.CompanyBranchDictionary Is Nothing Then
                Me.CompanyBranchDictionary = New cCompanyBranchDictionary(Me)
            End If

            ' Table object (Users)
            If Me.Users Is Nothing Then
                Me.Users = New cUsers(Me)
            End If

            ' Table object (CompanyBranchContactDictionary)
            If Me.CompanyBranchContactDictionary_grid Is Nothing Then
                Me.CompanyBranchContactDictionary_grid = New cCompanyBranchContactDictionary_grid(Me.ParentPage)
            End If
            If Me.CompanyBranchContactDictionary Is Nothing Then
                Me.CompanyBranchContactDictionary = New cCompanyBranchContactDictionary(Me)
            End If

            ' Start up parent table
            m_TableName = "CompanyBranch"
            ' The branch table becomes the page's main and current table; m_TableName above
            ' supplies the TableName that Page_Init passes to LoadCurrentUserLevel.
            m_Table = CompanyBranch
            CurrentTable = CompanyBranch

            ' Open connection
            If Me.Conn Is Nothing Then
                ' A connection is created only if none exists yet; Page_Terminate disposes it at
                ' the end.
                Me.Conn = New cConnection
            End If

        End Sub

        '
        '  Page init
        '
        Public Sub Page_Init()

            ' Security
            Me.Security = New cAdvancedSecurity(Me)
            ' Auto-login is tried only for a user who is not yet logged in.
            If Not Me.Security.IsLoggedIn() Then Me.Security.AutoLogin()
            If Not Me.Security.IsLoggedIn() Then
                Me.Security.SaveLastUrl()
                ' Page_Terminate runs the cleanup and redirects; Response.Redirect with one
                ' argument ends the response, so the checks below do not run for this request.
                Me.Page_Terminate("login.aspx")
            End If
            ' The user level for this table is loaded between its loading and loaded hooks, and
            ' the login check is then repeated on the state those steps leave.
            Me.Security.TablePermission_Loading()
            Me.Security.LoadCurrentUserLevel(TableName)
            Me.Security.TablePermission_Loaded()
            If Not Me.Security.IsLoggedIn() Then
                Me.Security.SaveLastUrl()
                Me.Page_Terminate("login.aspx")
            End If
            ' Logged-in users without add rights are sent back to the list page instead of the
            ' form.
            If Not Me.Security.CanAdd Then
                Me.Security.SaveLastUrl()
                Me.Page_Terminate("CompanyBranchlist.aspx")
            End If
            Me.Security.UserID_Loading()
            ' The user ID is loaded only for a logged-in user, bracketed by its two hooks.
            If Me.Security.IsLoggedIn() Then Me.Security.LoadUserID()
            Me.Security.UserID_Loaded()

            ' Create form object
            Me.ObjForm = New cFormObj

            ' Global Page Loading event
            Me.ParentPage.Page_Loading()

            ' Page Load event
            Me.Page_Load()
        End Sub

        '
        '  Class terminate
        '
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs the full termination with an empty URL, so the termination hooks and disposals
            ' happen without any redirect.
            Me.Page_Terminate("")
        End Sub

        '
        '  Page terminate
        '
        Public Sub Page_Terminate(ByVal url As String)

            ' Page Unload event
            Me.Page_Unload()

            ' Global Page Unloaded event
            Me.ParentPage.Page_Unloaded()

            ' Page Redirecting event
            Dim sRedirectUrl As String = url
            ' The hook gets the target by reference and may change or empty it; an empty result
            ' means no redirect.
            Me.Page_Redirecting(sRedirectUrl)

            ' Close connection and table objects
            Me.Conn.Dispose()
            ' Table objects are disposed only after the unload hooks have run, so those hooks can
            ' still use them.
            Me.CompanyBranch.Dispose()
            Me.CompanyBranchDictionary_grid.Dispose()
            Me.CompanyBranchDictionary.Dispose()
            Me.Users.Dispose()
            Me.CompanyBranchContactDictionary_grid.Dispose()
            Me.CompanyBranchContactDictionary.Dispose()

            ' Go to URL if specified
            If ew_NotEmpty(sRedirectUrl) Then
                ' Buffered output is discarded before the redirect, so no partial page is sent
                ' along with it.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(sRedirectUrl)
            End If
        End Sub

        '
        ' Page Main
        '
        Public Sub Page_Main()

            ' Process form if post back
            If ew_NotEmpty(Me.ObjForm.GetValue("a_add")) Then
                ' A non-empty a_add field marks a post back; its value becomes the action code
                ' that the Select below dispatches on.
                Me.CompanyBranch.CurrentAction = Me.ObjForm.GetValue("a_add") ' Get form action
                ' The old row is loaded from the stored key before the form values, so
                ' LoadFormValues then overwrites the fields with posted input; CopyRecord ends up
                ' True whenever a key was stored.
                Me.CopyRecord = Me.LoadOldRecord() ' Load old recordset
                Me.LoadFormValues() ' Load form values

                ' Set up detail parameters
                Me.SetUpDetailParms()

                ' Validate form
                If Not Me.ValidateForm() Then
                    ' On errors the action falls back to "I", so the Select does nothing and the
                    ' form renders again with the posted values and the collected error text.
                    Me.CompanyBranch.CurrentAction = "I" ' Form error, reset action
                    Me.CompanyBranch.EventCancelled = True
                    Me.RestoreFormValues()
                    Me.FailureMessage = gsFormError ' Set validation error message
                End If
            Else ' Not post back

                ' Load key values from QueryString
                Me.CopyRecord = True
                ' On a first visit a BranchID in the query string means copy that row; the key is
                ' stored with SetKey so LoadOldRecord can read it back on the post back.
                If ew_Get("BranchID") <> "" Then
                    Me.CompanyBranch.BranchID.QueryStringValue = ew_Get("BranchID") ' BranchID
                    Me.CompanyBranch.SetKey("BranchID", Me.CompanyBranch.BranchID.CurrentValue) ' Set up key
                Else
                    ' Without BranchID the key is cleared, so a key left from an earlier copy is
                    ' not picked up by LoadOldRecord later.
                    Me.CompanyBranch.SetKey("BranchID", "") ' Clear key
                    Me.CopyRecord = False
                End If
                If Me.CopyRecord Then
                    Me.CompanyBranch.CurrentAction = "C" ' Copy record
                Else
                    Me.CompanyBranch.CurrentAction = "I" ' Display blank record
                    ' Only a blank form gets defaults; a copy gets its values from LoadRow in the
                    ' Select below.
                    Me.LoadDefaultValues() ' Load default values
                End If
            End If

            ' Set up detail parameters
            Me.SetUpDetailParms()

            ' Perform action based on action code
            Dim sReturnUrl As String
            ' Dispatch on the action code: "I" shows the blank or restored form, "C" fills it from
            ' the source row, "A" inserts.
            Select Case Me.CompanyBranch.CurrentAction
                Case "I" ' Blank record, no action required
                Case "C" ' Copy an existing record
                    ' A missing or unreadable source row sets the NoRecord message and sends the
                    ' user back to the list.
                    If Not Me.LoadRow() Then ' Load record based on key
                        Me.FailureMessage = Language.Phrase("NoRecord") ' No record
                        Me.Page_Terminate("CompanyBranchlist.aspx") ' No matching record, return to list
                    End If
                Case "A" ' Add new record
                    ' Sets the table's SendEmail flag before the insert; what it triggers lies in
                    ' the table object.
                    Me.CompanyBranch.SendEmail = True ' Send email on add success
                    ' Conn.GetRow copies the row under OldRecordset into a dictionary passed to
                    ' AddRow as RsOld, so the insert hooks see the source row of a copy.
                    If Me.AddRow(Conn.GetRow(OldRecordset)) Then ' Add successful
                        Me.SuccessMessage = Language.Phrase("AddSuccess") ' Set up success message

                        ' Show Detail
                        If (ew_NotEmpty(Me.CompanyBranch.CurrentDetailTable)) Then
                            ' After a successful insert the user goes to the detail page when a
                            ' detail table is active, otherwise to the table's return URL.
                            sReturnUrl = Me.CompanyBranch.DetailUrl
                        Else
                            sReturnUrl = Me.CompanyBranch.ReturnUrl
                        End If
                        ' When that return target is the view page, ViewUrl is used instead so the
                        ' link carries the new record's key.
                        If (ew_GetPageName(sReturnUrl) = "CompanyBranchview.aspx") Then sReturnUrl = Me.CompanyBranch.ViewUrl ' View page, return to view page with keyurl directly
                        Me.Page_Terminate(sReturnUrl) ' Clean up and return
                    Else
                        ' The insert failed or was cancelled; AddRow has already set
                        ' FailureMessage, and the posted values are put back so the form shows
                        ' what the user entered.
                        Me.CompanyBranch.EventCancelled = True ' Event cancelled
                        Me.RestoreFormValues() ' Add failed, restore form values
                    End If
            End Select

            ' Render row based on row type
            Me.CompanyBranch.RowType = 2 ' Render add type

            ' Reset attributes for add row
            Me.CompanyBranch.ResetAttrs()

            ' Render row
            Me.RenderRow()
        End Sub

        '
        ' Get upload files
        '
        Public Sub GetUploadFiles()
            ' Reads a_confirm at form index 0 and then puts the previous index back, so a row
            ' position set by a caller is kept.
            Dim ii As Integer
            Dim bPostBack As Boolean
            ii = Me.ObjForm.Index
            Me.ObjForm.Index = 0
            bPostBack = ew_NotEmpty(Me.ObjForm.GetValue("a_confirm"))
            Me.ObjForm.Index = ii
        End Sub

        '
        ' Load default values
        '
        Public Sub LoadDefaultValues()

            ' Load default values for add
            Me.CompanyBranch.CompanyID.CurrentValue = DBNull.Value
            ' Each field starts with DBNull as both current and old value, so the two agree from
            ' the start.
            Me.CompanyBranch.CompanyID.OldValue = Me.CompanyBranch.CompanyID.CurrentValue
            Me.CompanyBranch.CountryID.CurrentValue = DBNull.Value
            Me.CompanyBranch.CountryID.OldValue = Me.CompanyBranch.CountryID.CurrentValue
            Me.CompanyBranch.CityID.CurrentValue = DBNull.Value
            Me.CompanyBranch.CityID.OldValue = Me.CompanyBranch.CityID.CurrentValue
            Me.CompanyBranch.Name_Unused.CurrentValue = DBNull.Value
            Me.CompanyBranch.Name_Unused.OldValue = Me.CompanyBranch.Name_Unused.CurrentValue
            Me.CompanyBranch.zEmail.CurrentValue = DBNull.Value
            Me.CompanyBranch.zEmail.OldValue = Me.CompanyBranch.zEmail.CurrentValue
            Me.CompanyBranch.Tele.CurrentValue = DBNull.Value
            Me.CompanyBranch.Tele.OldValue = Me.CompanyBranch.Tele.CurrentValue
            Me.CompanyBranch.Fax.CurrentValue = DBNull.Value
            Me.CompanyBranch.Fax.OldValue = Me.CompanyBranch.Fax.CurrentValue
            Me.CompanyBranch.WorkingHours.CurrentValue = DBNull.Value
            Me.CompanyBranch.WorkingHours.OldValue = Me.CompanyBranch.WorkingHours.CurrentValue
            Me.CompanyBranch.GoogleMap.CurrentValue = DBNull.Value
            Me.CompanyBranch.GoogleMap.OldValue = Me.CompanyBranch.GoogleMap.CurrentValue
            ' Show and Sort start at 1 and, unlike the fields above, get no OldValue here; Show's
            ' 1 selects the first radio option built in RenderRow.
            Me.CompanyBranch.Show.CurrentValue = 1
            Me.CompanyBranch.Sort.CurrentValue = 1
            Me.CompanyBranch.UserID_Add.CurrentValue = DBNull.Value
            Me.CompanyBranch.UserID_Add.OldValue = Me.CompanyBranch.UserID_Add.CurrentValue
            Me.CompanyBranch.Date_Add.CurrentValue = DBNull.Value
            Me.CompanyBranch.Date_Add.OldValue = Me.CompanyBranch.Date_Add.CurrentValue
        End Sub

        '
        ' Load form values
        '
        Public Sub LoadFormValues()

            ' Load from form
            If Not Me.CompanyBranch.CompanyID.FldIsDetailKey Then
                ' Each field reads its posted "x_" input unless it is marked FldIsDetailKey, in
                ' which case its value comes from the master key and posted input is ignored.
                Me.CompanyBranch.CompanyID.FormValue = Me.ObjForm.GetValue("x_CompanyID")
            End If
            If Not Me.CompanyBranch.CountryID.FldIsDetailKey Then
                Me.CompanyBranch.CountryID.FormValue = Me.ObjForm.GetValue("x_CountryID")
            End If
            If Not Me.CompanyBranch.CityID.FldIsDetailKey Then
                Me.CompanyBranch.CityID.FormValue = Me.ObjForm.GetValue("x_CityID")
            End If
            If Not Me.CompanyBranch.Name_Unused.FldIsDetailKey Then
                Me.CompanyBranch.Name_Unused.FormValue = Me.ObjForm.GetValue("x_Name_Unused")
            End If
            If Not Me.CompanyBranch.zEmail.FldIsDetailKey Then
                Me.CompanyBranch.zEmail.FormValue = Me.ObjForm.GetValue("x_zEmail")
            End If
            If Not Me.CompanyBranch.Tele.FldIsDetailKey Then
                Me.CompanyBranch.Tele.FormValue = Me.ObjForm.GetValue("x_Tele")
            End If
            If Not Me.CompanyBranch.Fax.FldIsDetailKey Then
                Me.CompanyBranch.Fax.FormValue = Me.ObjForm.GetValue("x_Fax")
            End If
            If Not Me.CompanyBranch.WorkingHours.FldIsDetailKey Then
                Me.CompanyBranch.WorkingHours.FormValue = Me.ObjForm.GetValue("x_WorkingHours")
            End If
            If Not Me.CompanyBranch.GoogleMap.FldIsDetailKey Then
                Me.CompanyBranch.GoogleMap.FormValue = Me.ObjForm.GetValue("x_GoogleMap")
            End If
            If Not Me.CompanyBranch.Show.FldIsDetailKey Then
                Me.CompanyBranch.Show.FormValue = Me.ObjForm.GetValue("x_Show")
            End If
            If Not Me.CompanyBranch.Sort.FldIsDetailKey Then
                Me.CompanyBranch.Sort.FormValue = Me.ObjForm.GetValue("x_Sort")
            End If
            If Not Me.CompanyBranch.UserID_Add.FldIsDetailKey Then
                Me.CompanyBranch.UserID_Add.FormValue = Me.ObjForm.GetValue("x_UserID_Add")
            End If
            If Not Me.CompanyBranch.Date_Add.FldIsDetailKey Then
                Me.CompanyBranch.Date_Add.FormValue = Me.ObjForm.GetValue("x_Date_Add")
                ' When Date_Add was posted, its current value is converted back from display
                ' format 11, the same code RenderRow formats dates with.
                If Me.ObjForm.HasValue("x_Date_Add") Then
                    Me.CompanyBranch.Date_Add.CurrentValue = ew_UnformatDateTime(Me.CompanyBranch.Date_Add.CurrentValue, 11)
                End If
            End If
        End Sub

        '
        ' Restore form values
        ' 
        Public Sub RestoreFormValues()
            ' The old row is reloaded first and the posted values are then copied over it, so user
            ' input wins while fields that are not on the form, such as CompanyCountryID and the
            ' edit stamps, keep the source row's values. Reversing the order would show the
            ' database values instead of what was typed.
            Me.LoadOldRecord()
            Me.CompanyBranch.CompanyID.CurrentValue = Me.CompanyBranch.CompanyID.FormValue
            Me.CompanyBranch.CountryID.CurrentValue = Me.CompanyBranch.CountryID.FormValue
            Me.CompanyBranch.CityID.CurrentValue = Me.CompanyBranch.CityID.FormValue
            Me.CompanyBranch.Name_Unused.CurrentValue = Me.CompanyBranch.Name_Unused.FormValue
            Me.CompanyBranch.zEmail.CurrentValue = Me.CompanyBranch.zEmail.FormValue
            Me.CompanyBranch.Tele.CurrentValue = Me.CompanyBranch.Tele.FormValue
            Me.CompanyBranch.Fax.CurrentValue = Me.CompanyBranch.Fax.FormValue
            Me.CompanyBranch.WorkingHours.CurrentValue = Me.CompanyBranch.WorkingHours.FormValue
            Me.CompanyBranch.GoogleMap.CurrentValue = Me.CompanyBranch.GoogleMap.FormValue
            Me.CompanyBranch.Show.CurrentValue = Me.CompanyBranch.Show.FormValue
            Me.CompanyBranch.Sort.CurrentValue = Me.CompanyBranch.Sort.FormValue
            Me.CompanyBranch.UserID_Add.CurrentValue = Me.CompanyBranch.UserID_Add.FormValue
            Me.CompanyBranch.Date_Add.CurrentValue = Me.CompanyBranch.Date_Add.FormValue
            ' The posted date is converted back from display format 11 into a stored value.
            Me.CompanyBranch.Date_Add.CurrentValue = ew_UnformatDateTime(Me.CompanyBranch.Date_Add.CurrentValue, 11)
            Me.CompanyBranch.BranchID.CurrentValue = Me.CompanyBranch.BranchID.FormValue
        End Sub

        ' -----------------------------------------------------------------
        ' Load row based on key values
        ' -----------------------------------------------------------------
        Function LoadRow() As Boolean
            ' Reads the row matching the stored key; Row_Selecting may rewrite the filter before
            ' it becomes CurrentFilter, from which SQL builds the query.
            Dim dr As Data.SqlClient.SqlDataReader = Nothing
            Dim sSql As String = Me.CompanyBranch.KeyFilter
            Me.CompanyBranch.Row_Selecting(sSql)
            Me.CompanyBranch.CurrentFilter = sSql
            Dim sSqlWrk As String = Me.CompanyBranch.SQL
            Try
                ' Any exception gives False just like a missing row; Finally closes the temporary
                ' reader on every path, including the Returns inside Try.
                dr = Conn.GetTempDataReader(sSqlWrk)
                If Not dr.Read() Then
                    Return False
                Else
                    ' Only the first returned row is used.
                    Me.LoadRowValues(dr)
                    Return True
                End If
            Catch
                Return False
            Finally
                Conn.CloseTempDataReader()
            End Try
        End Function

        ' -----------------------------------------------------------------
        ' Load row values from recordset
        ' -----------------------------------------------------------------
        Public Sub LoadRowValues(ByRef dr As Data.SqlClient.SqlDataReader)
            ' A Nothing reader is ignored. The current row is copied into a dictionary first, so
            ' the Row_Selected hook can change values before they reach the fields.
            Dim RsRow As Specialized.OrderedDictionary
            If (dr Is Nothing) Then Exit Sub
            RsRow = Conn.GetRow(dr)
            Me.CompanyBranch.Row_Selected(RsRow)
            Me.CompanyBranch.BranchID.DbValue = RsRow("BranchID")
            Me.CompanyBranch.CompanyID.DbValue = RsRow("CompanyID")
            Me.CompanyBranch.CompanyCountryID.DbValue = RsRow("CompanyCountryID")
            Me.CompanyBranch.CountryID.DbValue = RsRow("CountryID")
            Me.CompanyBranch.CityID.DbValue = RsRow("CityID")
            Me.CompanyBranch.Name_Unused.DbValue = RsRow("Name_Unused")
            ' The database column Email fills the zEmail field.
            Me.CompanyBranch.zEmail.DbValue = RsRow("Email")
            Me.CompanyBranch.Tele.DbValue = RsRow("Tele")
            Me.CompanyBranch.Fax.DbValue = RsRow("Fax")
            Me.CompanyBranch.WorkingHours.DbValue = RsRow("WorkingHours")
            Me.CompanyBranch.GoogleMap.DbValue = RsRow("GoogleMap")
            ' Show is read as a boolean but kept as the string "1" or "0", which is what RenderRow
            ' compares against and what the radio options use as values. Example: a True column
            ' becomes "1" and is shown with caption 1, or "Y".
            Me.CompanyBranch.Show.DbValue = IIf(ew_ConvertToBool(RsRow("Show")), "1", "0")
            Me.CompanyBranch.Sort.DbValue = RsRow("Sort")
            Me.CompanyBranch.UserID_Add.DbValue = RsRow("UserID_Add")
            Me.CompanyBranch.Date_Add.DbValue = RsRow("Date_Add")
            Me.CompanyBranch.UserID_Edit.DbValue = RsRow("UserID_Edit")
            Me.CompanyBranch.Date_Edit.DbValue = RsRow("Date_Edit")
        End Sub

        ' -----------------------------------------------------------------
        ' Load old record
        ' -----------------------------------------------------------------
        Function LoadOldRecord() As Boolean
            ' Returns True when a key is stored and False otherwise. With a key, the row is read
            ' and kept open in OldRecordset for Page_Main; if the key matches no row the function
            ' still returns True without loading any values.
            Dim bLoaded As Boolean = True

            ' Load key values from Session
            If ew_NotEmpty(Me.CompanyBranch.GetKey("BranchID")) Then
                Me.CompanyBranch.BranchID.CurrentValue = Me.CompanyBranch.GetKey("BranchID") ' BranchID
            Else
                bLoaded = False ' Key not specified
            End If

            ' Get from row
            If bLoaded Then
                Me.CompanyBranch.CurrentFilter = Me.CompanyBranch.KeyFilter
                Dim sSqlWrk As String = Me.CompanyBranch.SQL
                ' The reader is not closed here, because Page_Main reads its current row through
                ' Conn.GetRow after validation.
                Me.OldRecordset = Conn.GetTempDataReader(sSqlWrk)
                If (Not Me.OldRecordset Is Nothing AndAlso Me.OldRecordset.Read()) Then
                    Me.LoadRowValues(Me.OldRecordset) ' Get row values
                    Return True
                End If
            Else
                ' OldRecordset is reset so that no reader from earlier use stays attached when no
                ' key is stored.
                Me.OldRecordset = Nothing
            End If
            Return bLoaded
        End Function

        '
        ' Render Row
        '
        Public Sub RenderRow()
            ' The Row_Rendering hook runs before any value is prepared. Page_Main sets RowType to
            ' 2 before calling, so on that path the add branch runs; the view branch serves when
            ' RowType is 1.
            Me.CompanyBranch.Row_Rendering()

            If (Me.CompanyBranch.RowType = 1) Then ' View row

                ' CompanyID
                If (ew_NotEmpty(Me.CompanyBranch.CompanyID.CurrentValue)) Then
                    ' Lookup for the view row: the ID filter is combined with the fixed table
                    ' condition, each in parentheses and joined by AND. For a CompanyID whose
                    ' adjusted text is 5 the query is SELECT [Name_Unused] FROM [dbo].[Company]
                    ' WHERE ([CompanyID] >= 0) AND ([CompanyID] = 5) ORDER BY [Name_Unused] Asc.
                    Me.sFilterWrk = "[CompanyID] = " & ew_AdjustSql(Me.CompanyBranch.CompanyID.CurrentValue) & ""
                    Me.sSqlWrk = "SELECT [Name_Unused] FROM [dbo].[Company]"
                    Me.sWhereWrk = ""
                    sLookupTblFilter = "[CompanyID] >= 0"
                    If ew_NotEmpty(sLookupTblFilter) Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & sLookupTblFilter & ")"
                    End If
                    If Me.sFilterWrk <> "" Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                    End If
                    If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                    Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                    drWrk = Conn.GetTempDataReader(Me.sSqlWrk)
                    ' The first matching row's name is shown; with no match the raw ID is shown
                    ' instead.
                    If drWrk.Read() Then
                        Me.CompanyBranch.CompanyID.ViewValue = drWrk("Name_Unused")
                    Else
                        Me.CompanyBranch.CompanyID.ViewValue = Me.CompanyBranch.CompanyID.CurrentValue
                    End If
                    Me.Conn.CloseTempDataReader()
                Else
                    ' An empty ID shows as DBNull without running a query.
                    Me.CompanyBranch.CompanyID.ViewValue = System.DBNull.Value
                End If
                Me.CompanyBranch.CompanyID.ViewCustomAttributes = ""

                ' CountryID
                If (ew_NotEmpty(Me.CompanyBranch.CountryID.CurrentValue)) Then
                    Me.sFilterWrk = "[CountryID] = " & ew_AdjustSql(Me.CompanyBranch.CountryID.CurrentValue) & ""
                    Me.sSqlWrk = "SELECT [Name_Unused] FROM [dbo].[Country]"
                    Me.sWhereWrk = ""
                    ' Countries are limited to IsActiveWebsite = 1, so a branch whose country is
                    ' not active shows the raw CountryID.
                    sLookupTblFilter = "[IsActiveWebsite] = 1"
                    If ew_NotEmpty(sLookupTblFilter) Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & sLookupTblFilter & ")"
                    End If
                    If Me.sFilterWrk <> "" Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                    End If
                    If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                    Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                    drWrk = Conn.GetTempDataReader(Me.sSqlWrk)
                    If drWrk.Read() Then
                        Me.CompanyBranch.CountryID.ViewValue = drWrk("Name_Unused")
                    Else
                        Me.CompanyBranch.CountryID.ViewValue = Me.CompanyBranch.CountryID.CurrentValue
                    End If
                    Me.Conn.CloseTempDataReader()
                Else
                    Me.CompanyBranch.CountryID.ViewValue = System.DBNull.Value
                End If
                Me.CompanyBranch.CountryID.ViewCustomAttributes = ""

                ' CityID
                If (ew_NotEmpty(Me.CompanyBranch.CityID.CurrentValue)) Then
                    ' Cities have no fixed condition, so only the ID filter applies.
                    Me.sFilterWrk = "[CityID] = " & ew_AdjustSql(Me.CompanyBranch.CityID.CurrentValue) & ""
                    Me.sSqlWrk = "SELECT [Name_Unused] FROM [dbo].[City]"
                    Me.sWhereWrk = ""
                    If Me.sFilterWrk <> "" Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                    End If
                    If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                    Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                    drWrk = Conn.GetTempDataReader(Me.sSqlWrk)
                    If drWrk.Read() Then
                        Me.CompanyBranch.CityID.ViewValue = drWrk("Name_Unused")
                    Else
                        Me.CompanyBranch.CityID.ViewValue = Me.CompanyBranch.CityID.CurrentValue
                    End If
                    Me.Conn.CloseTempDataReader()
                Else
                    Me.CompanyBranch.CityID.ViewValue = System.DBNull.Value
                End If
                Me.CompanyBranch.CityID.ViewCustomAttributes = ""

                ' Name_Unused
                Me.CompanyBranch.Name_Unused.ViewValue = Me.CompanyBranch.Name_Unused.CurrentValue
                Me.CompanyBranch.Name_Unused.ViewCustomAttributes = ""

                ' zEmail
                Me.CompanyBranch.zEmail.ViewValue = Me.CompanyBranch.zEmail.CurrentValue
                Me.CompanyBranch.zEmail.ViewCustomAttributes = ""

                ' Tele
                Me.CompanyBranch.Tele.ViewValue = Me.CompanyBranch.Tele.CurrentValue
                Me.CompanyBranch.Tele.ViewCustomAttributes = ""

                ' Fax
                Me.CompanyBranch.Fax.ViewValue = Me.CompanyBranch.Fax.CurrentValue
                Me.CompanyBranch.Fax.ViewCustomAttributes = ""

                ' WorkingHours
                Me.CompanyBranch.WorkingHours.ViewValue = Me.CompanyBranch.WorkingHours.CurrentValue
                Me.CompanyBranch.WorkingHours.ViewCustomAttributes = ""

                ' GoogleMap
                Me.CompanyBranch.GoogleMap.ViewValue = Me.CompanyBranch.GoogleMap.CurrentValue
                Me.CompanyBranch.GoogleMap.ViewCustomAttributes = ""

                ' Show
                If (Convert.ToString(Me.CompanyBranch.Show.CurrentValue) = "1") Then
                    Me.CompanyBranch.Show.ViewValue = IIf(Me.CompanyBranch.Show.FldTagCaption(1) <> "", Me.CompanyBranch.Show.FldTagCaption(1), "Y")
                Else
                    Me.CompanyBranch.Show.ViewValue = IIf(Me.CompanyBranch.Show.FldTagCaption(2) <> "", Me.CompanyBranch.Show.FldTagCaption(2), "N")
                End If
                Me.CompanyBranch.Show.ViewCustomAttributes = ""

                ' Sort
                Me.CompanyBranch.Sort.ViewValue = Me.CompanyBranch.Sort.CurrentValue
                Me.CompanyBranch.Sort.ViewCustomAttributes = ""

                ' UserID_Add
                If (ew_NotEmpty(Me.CompanyBranch.UserID_Add.CurrentValue)) Then
                    ' The creator's ID is looked up as FullName in Users; there is no ORDER BY,
                    ' the first row read is used, and the raw ID is the fallback.
                    Me.sFilterWrk = "[UserID] = " & ew_AdjustSql(Me.CompanyBranch.UserID_Add.CurrentValue) & ""
                    Me.sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    Me.sWhereWrk = ""
                    If Me.sFilterWrk <> "" Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                    End If
                    If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                    drWrk = Conn.GetTempDataReader(Me.sSqlWrk)
                    If drWrk.Read() Then
                        Me.CompanyBranch.UserID_Add.ViewValue = drWrk("FullName")
                    Else
                        Me.CompanyBranch.UserID_Add.ViewValue = Me.CompanyBranch.UserID_Add.CurrentValue
                    End If
                    Me.Conn.CloseTempDataReader()
                Else
                    Me.CompanyBranch.UserID_Add.ViewValue = System.DBNull.Value
                End If
                Me.CompanyBranch.UserID_Add.ViewCustomAttributes = ""

                ' Date_Add
                Me.CompanyBranch.Date_Add.ViewValue = Me.CompanyBranch.Date_Add.CurrentValue
                ' Dates are displayed in format 11, the format that LoadFormValues and
                ' RestoreFormValues convert back from.
                Me.CompanyBranch.Date_Add.ViewValue = ew_FormatDateTime(Me.CompanyBranch.Date_Add.ViewValue, 11)
                Me.CompanyBranch.Date_Add.ViewCustomAttributes = ""

                ' UserID_Edit
                If (ew_NotEmpty(Me.CompanyBranch.UserID_Edit.CurrentValue)) Then
                    ' Same lookup as for UserID_Add, applied to the editor's ID.
                    Me.sFilterWrk = "[UserID] = " & ew_AdjustSql(Me.CompanyBranch.UserID_Edit.CurrentValue) & ""
                    Me.sSqlWrk = "SELECT [FullName] FROM [dbo].[Users]"
                    Me.sWhereWrk = ""
                    If Me.sFilterWrk <> "" Then
                        If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                        Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                    End If
                    If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                    drWrk = Conn.GetTempDataReader(Me.sSqlWrk)
                    If drWrk.Read() Then
                        Me.CompanyBranch.UserID_Edit.ViewValue = drWrk("FullName")
                    Else
                        Me.CompanyBranch.UserID_Edit.ViewValue = Me.CompanyBranch.UserID_Edit.CurrentValue
                    End If
                    Me.Conn.CloseTempDataReader()
                Else
                    Me.CompanyBranch.UserID_Edit.ViewValue = System.DBNull.Value
                End If
                Me.CompanyBranch.UserID_Edit.ViewCustomAttributes = ""

                ' Date_Edit
                Me.CompanyBranch.Date_Edit.ViewValue = Me.CompanyBranch.Date_Edit.CurrentValue
                Me.CompanyBranch.Date_Edit.ViewValue = ew_FormatDateTime(Me.CompanyBranch.Date_Edit.ViewValue, 11)
                Me.CompanyBranch.Date_Edit.ViewCustomAttributes = ""

                ' CompanyID
                Me.CompanyBranch.CompanyID.LinkCustomAttributes = ""
                Me.CompanyBranch.CompanyID.HrefValue = ""
                Me.CompanyBranch.CompanyID.TooltipValue = ""

                ' CountryID
                Me.CompanyBranch.CountryID.LinkCustomAttributes = ""
                Me.CompanyBranch.CountryID.HrefValue = ""
                Me.CompanyBranch.CountryID.TooltipValue = ""

                ' CityID
                Me.CompanyBranch.CityID.LinkCustomAttributes = ""
                Me.CompanyBranch.CityID.HrefValue = ""
                Me.CompanyBranch.CityID.TooltipValue = ""

                ' Name_Unused
                Me.CompanyBranch.Name_Unused.LinkCustomAttributes = ""
                Me.CompanyBranch.Name_Unused.HrefValue = ""
                Me.CompanyBranch.Name_Unused.TooltipValue = ""

                ' zEmail
                Me.CompanyBranch.zEmail.LinkCustomAttributes = ""
                ' With a non-null email the link uses the display value, or the raw value when the
                ' display value is empty, and opens in a new window; exports turn it into a full
                ' URL. A null email gets no link.
                If Not IsDBNull(Me.CompanyBranch.zEmail.CurrentValue) Then
                    Me.CompanyBranch.zEmail.HrefValue = IIf(ew_NotEmpty(Me.CompanyBranch.zEmail.ViewValue), Convert.ToString(Me.CompanyBranch.zEmail.ViewValue), Convert.ToString(Me.CompanyBranch.zEmail.CurrentValue))
                    Me.CompanyBranch.zEmail.LinkAttrs("target") = "_blank"
                    If Me.CompanyBranch.Export <> "" Then
                        Me.CompanyBranch.zEmail.HrefValue = ew_ConvertFullUrl(Convert.ToString(Me.CompanyBranch.zEmail.HrefValue))
                    End If
                Else
                    Me.CompanyBranch.zEmail.HrefValue = ""
                End If
                Me.CompanyBranch.zEmail.TooltipValue = ""

                ' Tele
                Me.CompanyBranch.Tele.LinkCustomAttributes = ""
                Me.CompanyBranch.Tele.HrefValue = ""
                Me.CompanyBranch.Tele.TooltipValue = ""

                ' Fax
                Me.CompanyBranch.Fax.LinkCustomAttributes = ""
                Me.CompanyBranch.Fax.HrefValue = ""
                Me.CompanyBranch.Fax.TooltipValue = ""

                ' WorkingHours
                Me.CompanyBranch.WorkingHours.LinkCustomAttributes = ""
                Me.CompanyBranch.WorkingHours.HrefValue = ""
                Me.CompanyBranch.WorkingHours.TooltipValue = ""

                ' GoogleMap
                Me.CompanyBranch.GoogleMap.LinkCustomAttributes = ""
                Me.CompanyBranch.GoogleMap.HrefValue = ""
                Me.CompanyBranch.GoogleMap.TooltipValue = ""

                ' Show
                Me.CompanyBranch.Show.LinkCustomAttributes = ""
                Me.CompanyBranch.Show.HrefValue = ""
                Me.CompanyBranch.Show.TooltipValue = ""

                ' Sort
                Me.CompanyBranch.Sort.LinkCustomAttributes = ""
                Me.CompanyBranch.Sort.HrefValue = ""
                Me.CompanyBranch.Sort.TooltipValue = ""

                ' UserID_Add
                Me.CompanyBranch.UserID_Add.LinkCustomAttributes = ""
                Me.CompanyBranch.UserID_Add.HrefValue = ""
                Me.CompanyBranch.UserID_Add.TooltipValue = ""

                ' Date_Add
                Me.CompanyBranch.Date_Add.LinkCustomAttributes = ""
                Me.CompanyBranch.Date_Add.HrefValue = ""
                Me.CompanyBranch.Date_Add.TooltipValue = ""
            ElseIf (Me.CompanyBranch.RowType = 2) Then ' Add row

                ' CompanyID
                Me.CompanyBranch.CompanyID.EditCustomAttributes = "class='Company'"
                ' Add row: there is no key filter, so the dropdown lists every company meeting
                ' [CompanyID] >= 0, ordered by name.
                Me.sFilterWrk = ""
                ' Each option row has the same column layout: the value column, DispFld for the
                ' caption, empty Disp2Fld to Disp4Fld, and SelectFilterFld.
                Me.sSqlWrk = "SELECT [CompanyID], [Name_Unused] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[Company]"
                Me.sWhereWrk = ""
                sLookupTblFilter = "[CompanyID] >= 0"
                If ew_NotEmpty(sLookupTblFilter) Then
                    If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                    Me.sWhereWrk &= "(" & sLookupTblFilter & ")"
                End If
                If Me.sFilterWrk <> "" Then
                    If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                    Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                End If
                If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                ' A placeholder row is inserted at index 0 with an empty value under "0" and the
                ' PleaseSelect phrase under "1". With three matching companies the list has four
                ' rows and the first is the prompt; choosing it leaves the field empty, which
                ' fails the required check in ValidateForm.
                Me.alwrk = Conn.GetRows(Me.sSqlWrk)
                Me.alwrk.Insert(0, New Specialized.OrderedDictionary)
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("0", "")
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                Me.CompanyBranch.CompanyID.EditValue = Me.alwrk

                ' CountryID
                Me.CompanyBranch.CountryID.EditCustomAttributes = ""
                ' Without a numeric current value the filter is "0=1", so the query returns no
                ' country and the list holds only the placeholder; with a value such as 12 it
                ' becomes [CountryID] = 12 together with the active-country condition, giving at
                ' most that one row.
                If Convert.ToString(Me.CompanyBranch.CountryID.CurrentValue) = "" OrElse Not IsNumeric(Me.CompanyBranch.CountryID.CurrentValue) Then
                    Me.sFilterWrk = "0=1"
                Else
                    Me.sFilterWrk = "[CountryID] = " & ew_AdjustSql(Me.CompanyBranch.CountryID.CurrentValue) & ""
                End If
                Me.sSqlWrk = "SELECT [CountryID], [Name_Unused] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], '' AS [SelectFilterFld] FROM [dbo].[Country]"
                Me.sWhereWrk = ""
                sLookupTblFilter = "[IsActiveWebsite] = 1"
                If ew_NotEmpty(sLookupTblFilter) Then
                    If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                    Me.sWhereWrk &= "(" & sLookupTblFilter & ")"
                End If
                If Me.sFilterWrk <> "" Then
                    If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                    Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                End If
                If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                Me.alwrk = Conn.GetRows(Me.sSqlWrk)
                Me.alwrk.Insert(0, New Specialized.OrderedDictionary)
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("0", "")
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                Me.CompanyBranch.CountryID.EditValue = Me.alwrk

                ' CityID
                Me.CompanyBranch.CityID.EditCustomAttributes = ""
                If Convert.ToString(Me.CompanyBranch.CityID.CurrentValue) = "" OrElse Not IsNumeric(Me.CompanyBranch.CityID.CurrentValue) Then
                    Me.sFilterWrk = "0=1"
                Else
                    Me.sFilterWrk = "[CityID] = " & ew_AdjustSql(Me.CompanyBranch.CityID.CurrentValue) & ""
                End If
                ' City rows carry their CountryID as SelectFilterFld; the list is filtered the
                ' same way as countries, with "0=1" when CityID is empty or not numeric.
                Me.sSqlWrk = "SELECT [CityID], [Name_Unused] AS [DispFld], '' AS [Disp2Fld], '' AS [Disp3Fld], '' AS [Disp4Fld], [CountryID] AS [SelectFilterFld] FROM [dbo].[City]"
                Me.sWhereWrk = ""
                If Me.sFilterWrk <> "" Then
                    If Me.sWhereWrk <> "" Then Me.sWhereWrk &= " AND "
                    Me.sWhereWrk &= "(" & Me.sFilterWrk & ")"
                End If
                If (Me.sWhereWrk <> "") Then Me.sSqlWrk &= " WHERE " & Me.sWhereWrk
                Me.sSqlWrk &= " ORDER BY [Name_Unused] Asc"
                Me.alwrk = Conn.GetRows(Me.sSqlWrk)
                Me.alwrk.Insert(0, New Specialized.OrderedDictionary)
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("0", "")
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("1", Language.Phrase("PleaseSelect"))
                ' The city placeholder also gets an empty entry under "2", beside the value and
                ' caption entries the other two placeholders have.
                DirectCast(Me.alwrk(0), Specialized.OrderedDictionary).Add("2", "")
                Me.CompanyBranch.CityID.EditValue = Me.alwrk

                ' Name_Unused
                Me.CompanyBranch.Name_Unused.EditCustomAttributes = ""
                ' Free-text fields are HTML-encoded, so stored or posted text is shown as plain
                ' text in the inputs.
                Me.CompanyBranch.Name_Unused.EditValue = ew_HtmlEncode(Me.CompanyBranch.Name_Unused.CurrentValue)

                ' zEmail
                Me.CompanyBranch.zEmail.EditCustomAttributes = ""
                Me.CompanyBranch.zEmail.EditValue = ew_HtmlEncode(Me.CompanyBranch.zEmail.CurrentValue)

                ' Tele
                Me.CompanyBranch.Tele.EditCustomAttributes = ""
                Me.CompanyBranch.Tele.EditValue = ew_HtmlEncode(Me.CompanyBranch.Tele.CurrentValue)

                ' Fax
                Me.CompanyBranch.Fax.EditCustomAttributes = ""
                Me.CompanyBranch.Fax.EditValue = ew_HtmlEncode(Me.CompanyBranch.Fax.CurrentValue)

                ' WorkingHours
                Me.CompanyBranch.WorkingHours.EditCustomAttributes = ""
                Me.CompanyBranch.WorkingHours.EditValue = ew_HtmlEncode(Me.CompanyBranch.WorkingHours.CurrentValue)

                ' GoogleMap
                Me.CompanyBranch.GoogleMap.EditCustomAttributes = ""
                Me.CompanyBranch.GoogleMap.EditValue = ew_HtmlEncode(Me.CompanyBranch.GoogleMap.CurrentValue)

                ' Show
                Me.CompanyBranch.Show.EditCustomAttributes = ""
                ' Show uses a fixed two-option list, "1" first and then "0", labelled with the tag
                ' captions or with Yes and No; these values match the "1" and "0" strings
                ' LoadRowValues produces.
                Me.alwrk = New ArrayList
                Me.odwrk = New Specialized.OrderedDictionary
                Me.odwrk.Add("0", "1")
                Me.odwrk.Add("1", IIf(ew_NotEmpty(Me.CompanyBranch.Show.FldTagCaption(1)), Me.CompanyBranch.Show.FldTagCaption(1), "Yes"))
                Me.alwrk.Add(Me.odwrk)
                Me.odwrk = New Specialized.OrderedDictionary
                Me.odwrk.Add("0", "0")
                Me.odwrk.Add("1", IIf(ew_NotEmpty(Me.CompanyBranch.Show.FldTagCaption(2)), Me.CompanyBranch.Show.FldTagCaption(2), "No"))
                Me.alwrk.Add(Me.odwrk)
                Me.CompanyBranch.Show.EditValue = Me.alwrk

                ' Sort
                Me.CompanyBranch.Sort.EditCustomAttributes = ""
                ' Sort is encoded like the text fields; ValidateForm checks it as an integer on
                ' the post back.
                Me.CompanyBranch.Sort.EditValue = ew_HtmlEncode(Me.CompanyBranch.Sort.CurrentValue)

                ' CompanyID
                Me.CompanyBranch.CompanyID.HrefValue = ""

                ' CountryID
                Me.CompanyBranch.CountryID.HrefValue = ""

                ' CityID
                Me.CompanyBranch.CityID.HrefValue = ""

                ' Name_Unused
                Me.CompanyBranch.Name_Unused.HrefValue = ""

                ' zEmail
                If Not IsDBNull(Me.CompanyBranch.zEmail.CurrentValue) Then
                    ' Same link rule as in the view row, but built from the encoded EditValue.
                    Me.CompanyBranch.zEmail.HrefValue = IIf(ew_NotEmpty(Me.CompanyBranch.zEmail.EditValue), Convert.ToString(Me.CompanyBranch.zEmail.EditValue), Convert.ToString(Me.CompanyBranch.zEmail.CurrentValue))
                    Me.CompanyBranch.zEmail.LinkAttrs("target") = "_blank"
                    If Me.CompanyBranch.Export <> "" Then
                        Me.CompanyBranch.zEmail.HrefValue = ew_ConvertFullUrl(Convert.ToString(Me.CompanyBranch.zEmail.HrefValue))
                    End If
                Else
                    Me.CompanyBranch.zEmail.HrefValue = ""
                End If

                ' Tele
                Me.CompanyBranch.Tele.HrefValue = ""

                ' Fax
                Me.CompanyBranch.Fax.HrefValue = ""

                ' WorkingHours
                Me.CompanyBranch.WorkingHours.HrefValue = ""

                ' GoogleMap
                Me.CompanyBranch.GoogleMap.HrefValue = ""

                ' Show
                Me.CompanyBranch.Show.HrefValue = ""

                ' Sort
                Me.CompanyBranch.Sort.HrefValue = ""

                ' UserID_Add
                Me.CompanyBranch.UserID_Add.HrefValue = ""

                ' Date_Add
                Me.CompanyBranch.Date_Add.HrefValue = ""
            End If
            ' Field titles are set up only for row types 2, 3 and 4.
            If (Me.CompanyBranch.RowType = 2) OrElse _
                (Me.CompanyBranch.RowType = 3) OrElse _
                (Me.CompanyBranch.RowType = 4) Then ' Add/Edit/Search row
                CompanyBranch.SetupFieldTitles()
            End If

            ' Call Row Rendered event
            If (Me.CompanyBranch.RowType <> 6) Then
                Me.CompanyBranch.Row_Rendered()
            End If
        End Sub

        '
        ' Validate form
        '
        Public Function ValidateForm() As Boolean

            ' Initialize form error message
            gsFormError = ""

            ' Check field CompanyID
            If ew_Empty(Me.CompanyBranch.CompanyID.FormValue) Then
                ' gsFormError is reset first, so errors from earlier use do not carry over. Each
                ' empty required field adds the EnterRequiredField phrase, " - " and the field
                ' caption; the required fields are CompanyID, CountryID, CityID and Name_Unused.
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyBranch.CompanyID.FldCaption)
            End If

            ' Check field CountryID
            If ew_Empty(Me.CompanyBranch.CountryID.FormValue) Then
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyBranch.CountryID.FldCaption)
            End If

            ' Check field CityID
            If ew_Empty(Me.CompanyBranch.CityID.FormValue) Then
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyBranch.CityID.FldCaption)
            End If

            ' Check field Name_Unused
            If ew_Empty(Me.CompanyBranch.Name_Unused.FormValue) Then
                ew_AddMessage(gsFormError, Language.Phrase("EnterRequiredField") & " - " & CompanyBranch.Name_Unused.FldCaption)
            End If

            ' Check field Sort
            If Not ew_CheckInteger(Me.CompanyBranch.Sort.FormValue) Then
                ew_AddMessage(gsFormError, CompanyBranch.Sort.FldErrMsg)
            End If

            ' Validate detail grid
            If (Me.CompanyBranch.CurrentDetailTable = "CompanyBranchDictionary") AndAlso Me.CompanyBranchDictionary.DetailAdd Then
                ' A fresh grid object validates the posted detail rows and is then disposed; the
                ' result below depends only on gsFormError, so detail errors count only through
                ' what the grid adds there.
                Me.CompanyBranchDictionary_grid = New cCompanyBranchDictionary_grid(Me.ParentPage)
                Me.CompanyBranchDictionary_grid.ValidateGridForm()
                Me.CompanyBranchDictionary_grid.Dispose()
            End If
            If (Me.CompanyBranch.CurrentDetailTable = "CompanyBranchContactDictionary") AndAlso Me.CompanyBranchContactDictionary.DetailAdd Then
                Me.CompanyBranchContactDictionary_grid = New cCompanyBranchContactDictionary_grid(Me.ParentPage)
                Me.CompanyBranchContactDictionary_grid.ValidateGridForm()
                Me.CompanyBranchContactDictionary_grid.Dispose()
            End If

            ' Return validate result
            Dim bValidateForm As Boolean = ew_Empty(gsFormError)

            ' Call Form_CustomValidate event
            Dim sFormCustomError As String = ""
            ' Form_CustomValidate runs only when the built-in checks passed, since AndAlso
            ' short-circuits; its error text is appended in either case. Example: with Name_Unused
            ' empty, bValidateForm is False, the hook is skipped and sFormCustomError stays empty.
            bValidateForm = bValidateForm AndAlso Form_CustomValidate(sFormCustomError)
            ew_AddMessage(gsFormError, sFormCustomError)
            Return bValidateForm
        End Function

        '
        ' Add record
        '
        Function AddRow(ByVal RsOld As Specialized.OrderedDictionary) As Boolean
            ' Builds RsNew from the current field values, runs the insert hook and the insert,
            ' then the detail grid inserts. Returns True only when the master insert and any
            ' active detail insert both succeeded.
            Dim bInsertRow As Boolean
            bInsertRow = False
            Dim RsNew As New Specialized.OrderedDictionary
            Dim sFilter As String = ""
            Dim dr As Data.SqlClient.SqlDataReader = Nothing
            ' A transaction is opened only when a detail table is active, so master and detail
            ' rows are committed or rolled back together.
            If ew_NotEmpty(Me.CompanyBranch.CurrentDetailTable) Then
                Me.Conn.BeginTrans()
            End If
            Try

                ' Field CompanyID
                Me.CompanyBranch.CompanyID.SetDbValue(RsNew, Me.CompanyBranch.CompanyID.CurrentValue, DBNull.Value, False)

                ' Field CountryID
                Me.CompanyBranch.CountryID.SetDbValue(RsNew, Me.CompanyBranch.CountryID.CurrentValue, DBNull.Value, False)

                ' Field CityID
                Me.CompanyBranch.CityID.SetDbValue(RsNew, Me.CompanyBranch.CityID.CurrentValue, DBNull.Value, False)

                ' Field Name_Unused
                Me.CompanyBranch.Name_Unused.SetDbValue(RsNew, Me.CompanyBranch.Name_Unused.CurrentValue, DBNull.Value, False)

                ' Field zEmail
                Me.CompanyBranch.zEmail.SetDbValue(RsNew, Me.CompanyBranch.zEmail.CurrentValue, DBNull.Value, False)

                ' Field Tele
                Me.CompanyBranch.Tele.SetDbValue(RsNew, Me.CompanyBranch.Tele.CurrentValue, DBNull.Value, False)

                ' Field Fax
                Me.CompanyBranch.Fax.SetDbValue(RsNew, Me.CompanyBranch.Fax.CurrentValue, DBNull.Value, False)

                ' Field WorkingHours
                Me.CompanyBranch.WorkingHours.SetDbValue(RsNew, Me.CompanyBranch.WorkingHours.CurrentValue, DBNull.Value, False)

                ' Field GoogleMap
                Me.CompanyBranch.GoogleMap.SetDbValue(RsNew, Me.CompanyBranch.GoogleMap.CurrentValue, DBNull.Value, False)

                ' Field Show
                Me.CompanyBranch.Show.SetDbValue(RsNew, ew_ConvertToBool(Me.CompanyBranch.Show.CurrentValue), DBNull.Value, False)

                ' Field Sort
                Me.CompanyBranch.Sort.SetDbValue(RsNew, Me.CompanyBranch.Sort.CurrentValue, DBNull.Value, False)

                ' Field UserID_Add
                Me.CompanyBranch.UserID_Add.DbValue = CurrentUserID()
                ' The creator is the current user rather than the posted x_UserID_Add, and is
                ' written straight into RsNew.
                RsNew("UserID_Add") = Me.CompanyBranch.UserID_Add.DbValue

                ' Field Date_Add
                Me.CompanyBranch.Date_Add.DbValue = ew_CurrentDateTime()
                ' Date_Add is the server time at insert, replacing any posted date.
                RsNew("Date_Add") = Me.CompanyBranch.Date_Add.DbValue
            Catch ex As Exception
                ' An error while building RsNew ends the add, and its message becomes the failure
                ' text.
                Me.FailureMessage = ex.Message
                Return False
            End Try

            ' Call Row Inserting event
            If Me.CompanyBranch.Row_Inserting(RsOld, RsNew) Then
                Try
                    ' An insert error is caught, its message becomes the failure text and
                    ' bInsertRow stays False.
                    Me.CompanyBranch.Insert(RsNew)
                    bInsertRow = True
                Catch ex As Exception
                    Me.FailureMessage = ex.Message
                    bInsertRow = False
                End Try
            Else
                ' The hook's CancelMessage is shown once and then cleared; without one, the
                ' generic InsertCancelled phrase is used.
                If Me.CompanyBranch.CancelMessage <> "" Then
                    Me.FailureMessage = Me.CompanyBranch.CancelMessage
                    Me.CompanyBranch.CancelMessage = ""
                Else
                    Me.FailureMessage = Language.Phrase("InsertCancelled")
                End If
                bInsertRow = False
            End If

            ' Get insert id if necessary
            If bInsertRow Then
                ' The new identity is read right after the insert and stored in BranchID and
                ' RsNew, so the detail rows and Row_Inserted get the new key.
                Me.CompanyBranch.BranchID.DbValue = Me.Conn.GetLastInsertId()
                RsNew("BranchID") = Me.CompanyBranch.BranchID.DbValue
            End If

            ' Add detail rows
            If bInsertRow Then

                ' Insert detail records to CompanyBranchDictionary
                If (Me.CompanyBranch.CurrentDetailTable = "CompanyBranchDictionary") AndAlso Me.CompanyBranchDictionary.DetailAdd Then
                    ' The new master key is set as the detail's session value before GridInsert,
                    ' so the inserted detail rows attach to the new branch.
                    Me.CompanyBranchDictionary.BranchID.SessionValue = Me.CompanyBranch.BranchID.CurrentValue ' Set master key
                    Me.ParentPage.CompanyBranchDictionary_grid = New cCompanyBranchDictionary_grid(Me.ParentPage)
                    ' The grid's result replaces bInsertRow, so a failed detail insert turns the
                    ' whole add into a failure and the transaction below rolls back.
                    bInsertRow = Me.ParentPage.CompanyBranchDictionary_grid.GridInsert() ' Insert  detail records
                    Me.ParentPage.CompanyBranchDictionary_grid.Dispose()
                End If

                ' Insert detail records to CompanyBranchContactDictionary
                If (Me.CompanyBranch.CurrentDetailTable = "CompanyBranchContactDictionary") AndAlso Me.CompanyBranchContactDictionary.DetailAdd Then
                    Me.CompanyBranchContactDictionary.BranchID.SessionValue = Me.CompanyBranch.BranchID.CurrentValue ' Set master key
                    Me.ParentPage.CompanyBranchContactDictionary_grid = New cCompanyBranchContactDictionary_grid(Me.ParentPage)
                    bInsertRow = Me.ParentPage.CompanyBranchContactDictionary_grid.GridInsert() ' Insert  detail records
                    Me.ParentPage.CompanyBranchContactDictionary_grid.Dispose()
                End If
            End If
            ' Commit or rollback closes the transaction opened at the start, under the same
            ' detail-table condition.
            If ew_NotEmpty(Me.CompanyBranch.CurrentDetailTable) Then
                If bInsertRow Then
                    Me.Conn.CommitTrans()
                Else
                    Me.Conn.RollbackTrans()
                End If
            End If

            ' Call Row Inserted event
            If bInsertRow Then
                ' Row_Inserted runs only after a successful insert and, when a detail table is
                ' active, after the commit.
                Me.CompanyBranch.Row_Inserted(RsOld, RsNew)
            End If
            Return bInsertRow
        End Function

        '
        ' Set up detail parms based on QueryString
        ' 
        Public Sub SetUpDetailParms()
            ' Decides which detail table, if any, to prepare. A showdetail parameter in the query
            ' string, even an empty one, replaces the stored CurrentDetailTable; without it the
            ' stored value is used. Example: "?showdetail=" clears the detail table.
            Dim bValidDetailRequest As Boolean = False
            Dim sDetailTblVar As String = ""

            ' Get the keys for master table
            If Not System.Web.HttpContext.Current.Request.QueryString("showdetail") Is Nothing Then
                sDetailTblVar = ew_Get("showdetail")
                Me.CompanyBranch.CurrentDetailTable = sDetailTblVar
            Else
                sDetailTblVar = Me.CompanyBranch.CurrentDetailTable
            End If
            If ew_NotEmpty(sDetailTblVar) Then

                ' Detail table CompanyBranchDictionary
                If sDetailTblVar = "CompanyBranchDictionary" Then
                    If Me.CompanyBranchDictionary Is Nothing Then
                        Me.CompanyBranchDictionary = New cCompanyBranchDictionary(Me)
                    End If
                    ' Setup happens only when that detail table allows adding; otherwise it stays
                    ' untouched, and ValidateForm and AddRow skip it as well.
                    If Me.CompanyBranchDictionary.DetailAdd Then
                        ' A copy puts the grid in "copy" mode and a blank add puts it in "add"
                        ' mode.
                        If Me.CopyRecord Then
                            Me.CompanyBranchDictionary.CurrentMode = "copy"
                        Else
                            Me.CompanyBranchDictionary.CurrentMode = "add"
                        End If

                        ' Save current master table
                        Me.CompanyBranchDictionary.CurrentAction = "gridadd"
                        ' The grid records this table as its master and starts at record 1.
                        Me.CompanyBranchDictionary.CurrentMasterTable = Me.CompanyBranch.TableVar
                        Me.CompanyBranchDictionary.StartRecordNumber = 1

                        ' Set up detail parameters
                        Me.CompanyBranchDictionary.BranchID.FldIsDetailKey = True
                        ' The detail's BranchID takes the master's current value, which is the
                        ' copy source's key or empty on a blank add; AddRow replaces the session
                        ' value with the new identity before inserting the detail rows.
                        Me.CompanyBranchDictionary.BranchID.CurrentValue = Me.CompanyBranch.BranchID.CurrentValue
                        Me.CompanyBranchDictionary.BranchID.SessionValue = Me.CompanyBranchDictionary.BranchID.CurrentValue
                    End If
                End If

                ' Detail table CompanyBranchContactDictionary
                If sDetailTblVar = "CompanyBranchContactDictionary" Then
                    If Me.CompanyBranchContactDictionary Is Nothing Then
                        Me.CompanyBranchContactDictionary = New cCompanyBranchContactDictionary(Me)
                    End If
                    ' Same setup as for the first detail table, applied to the second.
                    If Me.CompanyBranchContactDictionary.DetailAdd Then
                        If Me.CopyRecord Then
                            Me.CompanyBranchContactDictionary.CurrentMode = "copy"
                        Else
                            Me.CompanyBranchContactDictionary.CurrentMode = "add"
                        End If

                        ' Save current master table
                        Me.CompanyBranchContactDictionary.CurrentAction = "gridadd"
                        Me.CompanyBranchContactDictionary.CurrentMasterTable = Me.CompanyBranch.TableVar
                        Me.CompanyBranchContactDictionary.StartRecordNumber = 1

                        ' Set up detail parameters
                        Me.CompanyBranchContactDictionary.BranchID.FldIsDetailKey = True
                        ' Same key binding as for the first detail table.
                        Me.CompanyBranchContactDictionary.BranchID.CurrentValue = Me.CompanyBranch.BranchID.CurrentValue
                        Me.CompanyBranchContactDictionary.BranchID.SessionValue = Me.CompanyBranchContactDictionary.BranchID.CurrentValue
                    End If
                End If

            End If
        End Sub

        ' Page Load event
        Public Sub Page_Load()
        End Sub

        ' Page Unload event
        Public Sub Page_Unload()
        End Sub

        ' Page Redirecting event
        Public Sub Page_Redirecting(ByRef url As String)
        End Sub

        ' Message Showing event
        Public Sub Message_Showing(ByRef msg As String, ByVal type As String)
        End Sub

        ' Page Data Rendering event
        Public Sub Page_DataRendering(ByRef header As String)
        End Sub

        ' Page Data Rendered event
        Public Sub Page_DataRendered(ByRef footer As String)
        End Sub

        ' Form Custom Validate event
        Public Function Form_CustomValidate(ByRef CustomError As String) As Boolean
            ' The default accepts; returning False with text in CustomError blocks the save and
            ' adds that text to the form errors, but the hook is reached only when the built-in
            ' checks pass.
            Return True
        End Function

    End Class
    ' Page class end

    '
    ' Page Load event
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Page init
        CompanyBranch_add = New cCompanyBranch_add(Me)

        ' Save form values
        Dim oFormObj As Specialized.NameValueCollection = New Specialized.NameValueCollection()
        ' The posted form is copied into session under EW_FORM_VALUES before Page_Init and
        ' Page_Main run, and it stays there for this request only; Page_Unload clears and removes
        ' it.
        oFormObj.Add(Request.Form)
        Session("EW_FORM_VALUES") = oFormObj

        ' Current Page
        CurrentPage = CompanyBranch_add

        ' Page init processing
        CompanyBranch_add.Page_Init()

        ' Enable response buffering
        Response.Buffer = True

        ' Write header    
        ew_Header(False)

        ' Page main processing
        CompanyBranch_add.Page_Main()
    End Sub

    '
    ' Page Unload event
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Clean up objects
        If Not Session("EW_FORM_VALUES") Is Nothing Then
            ' The collection is emptied before its session entry is removed.
            DirectCast(Session("EW_FORM_VALUES"), Specialized.NameValueCollection).Clear()
            Session.Remove("EW_FORM_VALUES")
        End If
        ' Disposing the page object runs its cleanup as the request ends, with no redirect.
        If Not CompanyBranch_add Is Nothing Then CompanyBranch_add.Dispose()
    End Sub
End Class
