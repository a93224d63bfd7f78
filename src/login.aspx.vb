Partial Public Class login
    Inherits AspNetMaker9_Travel_System_Centralized

    ''' <summary>
    ''' This is created in Page_Load and disposed in Page_Unload.
    ''' </summary>
    Public login_page As clogin

    '
    ' Page class
    '
    Public Class clogin
        Inherits AspNetMakerPage
        Implements IDisposable

        Public Username As String = ""
        Public RememberMe As Boolean = False
        Public FailureMessage As String = ""

        ''' <summary>
        ''' Language and Conn are created only when the inherited properties are still Nothing,
        ''' while Security and ObjForm are replaced on every construction; Page_Main reads the
        ''' posted fields through ObjForm and checks them through Security.
        ''' </summary>
        Public Sub New(ByRef APage As AspNetMaker9_Travel_System_Centralized)
            m_ParentPage = APage
            m_Page = Me
            m_PageID = "login"
            m_PageObjName = "login_page"
            m_PageObjTypeName = "clogin"
            If Me.Language Is Nothing Then Me.Language = New cLanguage(Me)
            If Me.Conn Is Nothing Then Me.Conn = New cConnection
            Me.Security = New cAdvancedSecurity(Me)
            Me.ObjForm = New cFormObj
        End Sub

        '
        ' Page Main: a right pair signs the user in and returns to the saved URL
        '
        Public Sub Page_Main()
            ' A request that posts no username field, such as a first visit, leaves FailureMessage
            ' empty, so ShowMessage writes nothing.
            If Not Me.ObjForm.HasValue("username") Then Exit Sub
            ' The user name is trimmed but the password is not, so spaces around a password count.
            Me.Username = Convert.ToString(Me.ObjForm.GetValue("username")).Trim()
            Dim sPassword As String = Convert.ToString(Me.ObjForm.GetValue("password"))
            Me.RememberMe = ew_ConvertToBool(Me.ObjForm.GetValue("rememberme"))
            ' Checks run in order and stop at the first failure: empty name, then empty password,
            ' then the credential check, so only one message is ever set.
            If ew_Empty(Me.Username) Then
                Me.FailureMessage = Language.Phrase("EnterUid")
            ElseIf ew_Empty(sPassword) Then
                Me.FailureMessage = Language.Phrase("EnterPwd")
            ElseIf Me.Security.ValidateUser(Me.Username, sPassword, False) Then
                If Me.RememberMe Then Me.Security.SaveAutoLogin(Me.Username, sPassword)
                Dim sLastUrl As String = Me.Security.LastUrl
                If ew_Empty(sLastUrl) Then sLastUrl = "CompanyBranchadd.aspx"
                Me.Page_Terminate(sLastUrl)
            Else
                Me.FailureMessage = Language.Phrase("InvalidUidPwd")
            End If
        End Sub

        Public Sub ShowMessage()
            If ew_NotEmpty(Me.FailureMessage) Then ew_Write("<p class=""ewErrorMessage"">" & Me.FailureMessage & "</p>")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing only releases the connection, because the empty URL skips the redirect.
            Me.Page_Terminate("")
        End Sub

        Public Sub Page_Terminate(ByVal url As String)
            Me.Conn.Dispose()
            If ew_NotEmpty(url) Then
                ' Clearing discards output already buffered; Page_Load turns on Response.Buffer,
                ' so nothing has been sent yet.
                System.Web.HttpContext.Current.Response.Clear()
                System.Web.HttpContext.Current.Response.Redirect(url)
            End If
        End Sub
    End Class
    ' Page class end

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        login_page = New clogin(Me)
        CurrentPage = login_page
        ' Buffering and headers are set before Page_Main, which may clear the response and
        ' redirect.
        Response.Buffer = True
        ew_Header(False)
        login_page.Page_Main()
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The check covers a request where Page_Load never got as far as creating the page object.
        If Not login_page Is Nothing Then login_page.Dispose()
    End Sub
End Class
