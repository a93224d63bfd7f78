Partial Public Class Clientdelete
    Inherits AspNetMaker9_Travel_System_Centralized

    ''' <summary>
    ''' This is created in Page_Load and disposed in Page_Unload.
    ''' </summary>
    Public Client_delete As cClient_delete

    '
    ' Page class
    '
    Public Class cClient_delete
        Inherits AspNetMakerPage
        Implements IDisposable

        '
        ' Page Variables
        '
        Private drWrk As Data.SqlClient.SqlDataReader
        ''' <summary>
        ''' The header is passed through Page_DataRendering before it is shown; an empty result
        ''' writes no header paragraph.
        ''' </summary>
        Public PageHeader As String = ""
        Public PageFooter As String = ""
        Public Recordset As Data.SqlClient.SqlDataReader = Nothing
        ''' <summary>
        ''' LoadRecordset sets this from a COUNT over the chosen keys.
        ''' </summary>
        Public TotalRecs As Integer = 0
        Public RecCnt As Integer = 0
        ''' <summary>
        ''' Holds integer ClientID values from GetRecordKeys. Page_Main leaves for the list page
        ''' when this is empty.
        ''' </summary>
        Public RecKeys As New ArrayList

        '
        ' Multiple Message
        '
        Public Property Message() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Message"))
            End Get
            Set(ByVal Value As String)
                ' The stored text and the new value go to ew_AddMessage, and whatever that call
                ' leaves in sMessage is written back under the key the getter reads. ShowMessage
                ' blanks the key once the text is shown.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Message") = sMessage
            End Set
        End Property

        Public Property FailureMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Failure_Message"))
            End Get
            Set(ByVal Value As String)
                ' Works like Message, but under the failure key; DeleteRows sets it from the
                ' caught exception.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Failure_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Failure_Message") = sMessage
            End Set
        End Property

        Public Property SuccessMessage() As String
            Get
                Return CStr(ew_Session("Travel_System_Centralized_Success_Message"))
            End Get
            Set(ByVal Value As String)
                ' Works like Message, but under the success key; Page_Main sets it before
                ' redirecting after a delete.
                Dim sMessage As String = Convert.ToString(ew_Session("Travel_System_Centralized_Success_Message"))
                ew_AddMessage(sMessage, Value)
                ew_Session("Travel_System_Centralized_Success_Message") = sMessage
            End Set
        End Property

        Public Sub ShowMessage()
            ' Messages are shown in the order plain, success, failure, each in its own paragraph
            ' class. Message_Showing may change the text first. A session key is blanked only
            ' after its text is written; an empty result writes nothing and leaves the key as it
            ' was.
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
        ' Show Page Header
        '
        Public Sub ShowPageHeader()
            ' Page_DataRendering gets the header by reference and may change it. The footer
            ' follows the same pattern through Page_DataRendered.
            Dim sHeader As String = Me.PageHeader
            Me.Page_DataRendering(sHeader)
            If (ew_NotEmpty(sHeader)) Then ew_Write("<p class=""aspnetmaker"">" & sHeader & "</p>") ' Header
        End Sub

        '
        ' Show Page Footer
        '
        Public Sub ShowPageFooter()
            Dim sFooter As String = Me.PageFooter
            Me.Page_DataRendered(sFooter)
            If (ew_NotEmpty(sFooter)) Then ew_Write("<p class=""aspnetmaker"">" & sFooter & "</p>") ' Footer
        End Sub

        ' Table specific funtions
        Public Property Client() As cClient
            Get
                ' The Client table object lives on the parent page, so this page object and the
                ' page share one instance.
                Return Me.ParentPage.Client
            End Get
            Set(ByVal Value As cClient)
                Me.ParentPage.Client = Value
            End Set
        End Property

        ' 
        '  Page class constructor
        ' 
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)
            MyBase.New()

            ' Initialize
            m_ParentPage = APage
            m_Page = Me
            m_PageID = "delete"
            m_PageObjName = "Client_delete"
            m_PageObjTypeName = "cClient_delete"

            ' Initialize language object
            If Me.Language Is Nothing Then
                ' The language object is created only when the parent page has none; this getter
                ' reads the parent page's object.
                Me.Language = New cLanguage(Me)
            End If

            ' Table object (Client)
            If Me.Client Is Nothing Then
                ' Client must exist before m_Table and CurrentTable take it below.
                Me.Client = New cClient(Me)
            End If

            ' Start up parent table
            m_TableName = "Client"
            m_Table = Client
            CurrentTable = Client

            ' Open connection
            If Me.Conn Is Nothing Then
                ' Conn is kept in the request's items, so only the first page object of a request
                ' opens a connection.
                Me.Conn = New cConnection
            End If
        End Sub

        '
        '  Page init
        '
        Public Sub Page_Init()

            ' Security
            Me.Security = New cAdvancedSecurity(Me)
            ' AutoLogin is tried only when the user is not logged in. If that also fails, the URL
            ' is saved and Page_Terminate redirects to login.aspx. Response.Redirect with one
            ' argument ends the request, so the checks below only run for logged-in users.
            If Not Me.Security.IsLoggedIn() Then Me.Security.AutoLogin()
            If Not Me.Security.IsLoggedIn() Then
                Me.Security.SaveLastUrl()
                Me.Page_Terminate("login.aspx")
            End If
            Me.Security.TablePermission_Loading()
            ' Permissions are loaded for TableName, which is "Client", between the two permission
            ' events.
            Me.Security.LoadCurrentUserLevel(TableName)
            Me.Security.TablePermission_Loaded()
            ' A user without the delete right is sent back to Clientlist.aspx.
            If Not Me.Security.CanDelete Then
                Me.Security.SaveLastUrl()
                Me.Page_Terminate("Clientlist.aspx")
            End If
            Me.Security.UserID_Loading()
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
            ' Dispose runs the same teardown with an empty URL, so no redirect happens.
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
            ' Page_Redirecting gets the URL by reference and may change or blank it; a blank URL
            ' means no redirect.
            Me.Page_Redirecting(sRedirectUrl)

            ' Close connection and table objects
            Me.Conn.Dispose()
            ' Both the shared connection and the Client object are disposed here, so nothing may
            ' use them after this call.
            Me.Client.Dispose()

            ' Go to URL if specified
            If ew_NotEmpty(sRedirectUrl) Then
                ' Clearing drops any output already buffered before the redirect.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(sRedirectUrl)
            End If
        End Sub

        '
        ' Page Main
        '
        Public Sub Page_Main()

            ' Load keys from the query string or the posted key_m values
            Me.RecKeys = Me.GetRecordKeys()
            ' Page_Terminate redirects and ends the request, so the action handling below only
            ' runs with at least one key.
            If Me.RecKeys.Count = 0 Then Me.Page_Terminate("Clientlist.aspx") ' Prevent SQL injection, return to list

            ' Get action
            If ew_NotEmpty(Me.ObjForm.GetValue("a_delete")) Then
                ' A posted a_delete chooses the action. Without one, the action is "I" and the
                ' records are only displayed.
                Me.Client.CurrentAction = Me.ObjForm.GetValue("a_delete")
            Else
                Me.Client.CurrentAction = "I" ' Display record
            End If
            ' Only "D" deletes. On success the message is stored in the session before the
            ' redirect to the Client's ReturnUrl. On failure the page stays, with FailureMessage
            ' set by DeleteRows.
            If Me.Client.CurrentAction = "D" Then ' Delete
                If Me.DeleteRows() Then ' Delete rows
                    Me.SuccessMessage = Language.Phrase("DeleteSuccess") ' Set up success message
                    Me.Page_Terminate(Me.Client.ReturnUrl) ' Return to caller
                End If
            End If
        End Sub

        ' Integer keys from ?ClientID= or from the posted key_m values
        Public Function GetRecordKeys() As ArrayList
            Dim keys As New ArrayList
            Dim values() As String = System.Web.HttpContext.Current.Request.Form.GetValues("key_m")
            ' A non-empty ClientID in the query string replaces all posted key_m values. Example:
            ' ?ClientID=12 with posted 3 and 4 gives [12]. Posted 3, abc and 4 with no query value
            ' give [3, 4]. Blank entries and entries that fail ew_CheckInteger are dropped;
            ' duplicates are kept.
            If ew_Get("ClientID") <> "" Then values = New String() {ew_Get("ClientID")}
            If values IsNot Nothing Then
                For Each sKey As String In values
                    If ew_NotEmpty(sKey) AndAlso ew_CheckInteger(sKey) Then keys.Add(CInt(sKey))
                Next
            End If
            Return keys
        End Function

        ' Key filter with one parameter per key
        Private Function KeyFilter(ByVal params As Specialized.OrderedDictionary) As String
            ' Each key gets its own parameter, named from the dictionary's count at that moment.
            ' Example: keys [3, 4] give key0 = 3, key1 = 4 and [ClientID] IN (@key0, @key1).
            ' params must start empty, because every key already in it also lands in the IN list.
            For Each oKey As Object In Me.RecKeys
                params.Add("key" & params.Count, oKey)
            Next
            Return "[ClientID] IN (@" & String.Join(", @", params.Keys.Cast(Of String)()) & ")"
        End Function

        ' -----------------------------------------------------------------
        ' Load recordset of the chosen keys, and TotalRecs
        ' -----------------------------------------------------------------
        Public Function LoadRecordset() As Data.SqlClient.SqlDataReader
            Dim params As New Specialized.OrderedDictionary
            Dim sFilter As String = Me.KeyFilter(params)
            ' Row_Selecting may change the filter by reference. The count and the select both use
            ' the changed text with the same parameters.
            Me.Client.Row_Selecting(sFilter)
            Me.TotalRecs = Convert.ToInt32(Conn.ExecuteScalar("SELECT COUNT(*) FROM [dbo].[Client] WHERE " & sFilter, params))
            ' The reader is on the main connection. It runs inside the transaction when DeleteRows
            ' has started one, because GetCommand attaches Trans.
            Return Conn.GetDataReader("SELECT * FROM [dbo].[Client] WHERE " & sFilter, params)
        End Function

        ' -----------------------------------------------------------------
        ' Load row values from recordset
        ' -----------------------------------------------------------------
        Public Sub LoadRowValues(ByRef dr As Data.SqlClient.SqlDataReader)
            Dim RsRow As Specialized.OrderedDictionary
            If (dr Is Nothing) Then Exit Sub
            ' GetRow keys the row by column name. Each DbValue assignment below also sets the
            ' field's CurrentValue.
            RsRow = Conn.GetRow(dr)
            Me.Client.Row_Selected(RsRow)
            Me.Client.ClientID.DbValue = RsRow("ClientID")
            Me.Client.CompanyID.DbValue = RsRow("CompanyID")
            Me.Client.RegisteredFromApplicationID.DbValue = RsRow("RegisteredFromApplicationID")
            Me.Client.ClientName.DbValue = RsRow("ClientName")
            Me.Client.ClientCityID.DbValue = RsRow("ClientCityID")
            Me.Client.ClientMail.DbValue = RsRow("ClientMail")
            Me.Client.RegisterDate.DbValue = RsRow("RegisterDate")
            Me.Client.UserID.DbValue = RsRow("UserID")
        End Sub

        ' The looked-up name, else the raw value
        Private Function LookupValue(ByVal sSql As String, ByVal oValue As Object) As Object
            ' An empty value gives DBNull without running a query.
            If ew_Empty(oValue) Then Return System.DBNull.Value
            Dim params As New Specialized.OrderedDictionary
            params.Add("value", oValue)
            ' The query runs on the temp reader's own connection, outside any transaction, and
            ' drWrk is closed again before returning. A value with no matching row falls back to
            ' the raw value; for example, CityID 99 with no City row shows 99.
            drWrk = Conn.GetTempDataReader(sSql, params)
            If drWrk.Read() Then LookupValue = drWrk(0) Else LookupValue = oValue
            Conn.CloseTempDataReader()
        End Function

        '
        ' Render Row
        '
        Public Sub RenderRow()
            Me.Client.Row_Rendering()

            ' Only row type 1 gets view values; other types only raise the two events.
            If (Me.Client.RowType = 1) Then ' View row
                ' Each rendered row runs one lookup query for each of CompanyID, ClientCityID and
                ' UserID.
                Me.Client.CompanyID.ViewValue = LookupValue("SELECT [Name_Unused] FROM [dbo].[Company] WHERE ([CompanyID] >= 0) AND ([CompanyID] = @value)", Me.Client.CompanyID.CurrentValue)
                Me.Client.RegisteredFromApplicationID.ViewValue = Me.Client.RegisteredFromApplicationID.CurrentValue
                Me.Client.ClientName.ViewValue = Me.Client.ClientName.CurrentValue
                Me.Client.ClientCityID.ViewValue = LookupValue("SELECT [Name_Unused] FROM [dbo].[City] WHERE [CityID] = @value", Me.Client.ClientCityID.CurrentValue)
                Me.Client.ClientMail.ViewValue = Me.Client.ClientMail.CurrentValue
                Me.Client.RegisterDate.ViewValue = ew_FormatDateTime(Me.Client.RegisterDate.CurrentValue, 11)
                Me.Client.UserID.ViewValue = LookupValue("SELECT [FullName] FROM [dbo].[Users] WHERE [UserID] = @value", Me.Client.UserID.CurrentValue)

                ' ClientMail
                If ew_NotEmpty(Me.Client.ClientMail.CurrentValue) Then
                    ' The href is set only when a mail address exists. Clearing it otherwise makes
                    ' LinkAttributes write no link.
                    Me.Client.ClientMail.HrefValue = "mailto:" & Convert.ToString(Me.Client.ClientMail.CurrentValue)
                Else
                    Me.Client.ClientMail.HrefValue = ""
                End If
            End If

            ' Call Row Rendered event
            Me.Client.Row_Rendered()
        End Sub

        '
        ' Delete the chosen rows in one transaction
        '
        Public Function DeleteRows() As Boolean
            ' All rows are read into memory first. The reader shares the main connection, and it
            ' must be closed before the delete commands run on that connection.
            Dim rows As New List(Of Specialized.OrderedDictionary)
            Conn.BeginTrans()
            Try
                Using dr As Data.SqlClient.SqlDataReader = Me.LoadRecordset()
                    While dr.Read()
                        rows.Add(Conn.GetRow(dr))
                    End While
                End Using
                ' When no key matches a row, NoRecord is thrown, so the transaction rolls back and
                ' that phrase becomes the failure message.
                If rows.Count = 0 Then Throw New Exception(Language.Phrase("NoRecord"))
                For Each row As Specialized.OrderedDictionary In rows
                    ' Row_Deleting can veto any row, and one veto aborts the whole batch.
                    ' CancelMessage is used when it is set, otherwise DeleteCancelled.
                    If Not Me.Client.Row_Deleting(row) Then
                        Throw New Exception(If(Me.Client.CancelMessage <> "", Me.Client.CancelMessage, Language.Phrase("DeleteCancelled")))
                    End If
                    Me.Client.Delete(row)
                Next
                Conn.CommitTrans()
            Catch ex As Exception
                ' Any exception, from the database or thrown above, rolls everything back, so
                ' either every chosen row is deleted or none is. CancelMessage is cleared so it
                ' does not carry over to a later call.
                Conn.RollbackTrans()
                Me.Client.CancelMessage = ""
                Me.FailureMessage = ex.Message
                Return False
            End Try
            For Each row As Specialized.OrderedDictionary In rows
                ' Row_Deleted runs only after the commit, once for each deleted row.
                Me.Client.Row_Deleted(row)
            Next
            Return True
        End Function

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

    End Class
    ' Page class end

    '
    ' Page Load event
    '
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Page init
        Client_delete = New cClient_delete(Me)

        ' Save form values
        Dim oFormObj As Specialized.NameValueCollection = New Specialized.NameValueCollection()
        ' The posted form is copied into a new collection kept in the session. cFormObj reads this
        ' copy in preference to Request.Form, and Page_Unload removes it.
        oFormObj.Add(Request.Form)
        Session("EW_FORM_VALUES") = oFormObj

        ' Current Page
        CurrentPage = Client_delete

        ' Page init processing
        Client_delete.Page_Init()

        ' Enable response buffering
        Response.Buffer = True

        ' Write header
        ew_Header(False)

        ' Page main processing
        Client_delete.Page_Main()
    End Sub

    '
    ' Page Unload event
    '
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Clean up objects
        If Not Session("EW_FORM_VALUES") Is Nothing Then
            ' Removing the copy makes a later request in the same session read Request.Form again.
            DirectCast(Session("EW_FORM_VALUES"), Specialized.NameValueCollection).Clear()
            Session.Remove("EW_FORM_VALUES")
        End If
        ' Dispose runs Page_Terminate with no URL, so the connection and the Client object are
        ' closed even when no redirect happened.
        If Not Client_delete Is Nothing Then Client_delete.Dispose()
    End Sub
End Class
