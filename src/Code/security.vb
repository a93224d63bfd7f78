'
' Sign-in and permissions: users in [dbo].[Users], rights per user level in
' [dbo].[UserLevelPermissions]; user level -1 is the administrator
'
Public Class cAdvancedSecurity
    ''' <summary>
    ''' AllowAdd and AllowDelete are bit flags within one Permission value. For example, 3 grants
    ''' both adding and deleting, and 2 grants deleting only.
    ''' </summary>
    Public Const AllowAdd As Integer = 1
    Public Const AllowDelete As Integer = 2
    ''' <summary>
    ''' For this level, LoadCurrentUserLevel sets the permission to -1, which has every bit set, so
    ''' every Can check passes without a database lookup.
    ''' </summary>
    Public Const AdminUserLevel As Integer = -1
    Private Const SessionPrefix As String = EW_PROJECT_NAME & "_"
    Private Page As AspNetMakerPage
    ''' <summary>
    ''' Reset to 0 at the start of each LoadCurrentUserLevel call. 0 grants nothing.
    ''' </summary>
    Private CurrentPermission As Integer = 0

    Public Sub New(ByVal APage As AspNetMakerPage)
        Page = APage
    End Sub

    Public Function IsLoggedIn() As Boolean
        ' Holds "login" only after ValidateUser has succeeded in this session.
        Return Convert.ToString(ew_Session(SessionPrefix & "Status")) = "login"
    End Function

    Public ReadOnly Property CurrentUserName() As String
        Get
            Return Convert.ToString(ew_Session(SessionPrefix & "UserName"))
        End Get
    End Property

    ' Checks the pair against [dbo].[Users] and signs the user in; a remembered sign-in gives the
    ' password's hash instead of the password
    Public Function ValidateUser(ByVal username As String, ByVal password As String, ByVal hashed As Boolean) As Boolean
        ' An empty name or password fails before any query is run.
        If ew_Empty(username) OrElse ew_Empty(password) Then Return False
        Dim params As New OrderedDictionary
        params.Add("UserName", username)
        ' The name is passed as a parameter, and only the first matching row is read.
        Using dr As SqlDataReader = Page.Conn.GetDataReader("SELECT [Password], [UserLevel] FROM [dbo].[Users] WHERE [UserName] = @UserName", params)
            If Not dr.Read() Then Return False
            Dim stored As String = Convert.ToString(dr("Password"))
            ' A normal sign-in compares the typed password with the stored value. A cookie sign-in
            ' compares the cookie's hash with the hash of the stored value, so changing the stored
            ' password makes old cookies fail.
            If password <> If(hashed, PasswordHash(stored), stored) Then Return False
            ' The session entries are written only after a match, so a failed attempt leaves any
            ' earlier sign-in in place.
            ew_Session(SessionPrefix & "Status") = "login"
            ew_Session(SessionPrefix & "UserName") = username
            ew_Session(SessionPrefix & "UserLevel") = Convert.ToInt32(dr("UserLevel"))
        End Using
        Return True
    End Function

    Public Shared Function PasswordHash(ByVal password As String) As String
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            ' Gives 64 uppercase hex characters: the SHA-256 of the UTF-8 bytes, with
            ' BitConverter's dashes removed.
            Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(password))).Replace("-", "")
        End Using
    End Function

    ' "Remember me": the cookie AutoLogin reads on a later visit
    Public Sub SaveAutoLogin(ByVal username As String, ByVal password As String)
        Dim cookie As New HttpCookie(EW_PROJECT_NAME)
        cookie("username") = username
        cookie("password") = PasswordHash(password)
        ' The cookie lasts one year. HttpOnly keeps page scripts from reading it.
        cookie.Expires = DateTime.Now.AddDays(365)
        cookie.HttpOnly = True
        HttpContext.Current.Response.Cookies.Add(cookie)
    End Sub

    Public Function AutoLogin() As Boolean
        Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(EW_PROJECT_NAME)
        If cookie Is Nothing Then Return False
        ' A missing value in the cookie gives Nothing, which ValidateUser rejects as empty.
        Return ValidateUser(cookie("username"), cookie("password"), True)
    End Function

    Public Sub SaveLastUrl()
        ' RawUrl includes the query string, so going back restores the same view.
        ew_Session(SessionPrefix & "LastUrl") = HttpContext.Current.Request.RawUrl
    End Sub

    Public ReadOnly Property LastUrl() As String
        Get
            Return Convert.ToString(ew_Session(SessionPrefix & "LastUrl"))
        End Get
    End Property

    ' The signed-in user's rights on the table
    Public Sub LoadCurrentUserLevel(ByVal table As String)
        CurrentPermission = 0
        If Not IsLoggedIn() Then Exit Sub
        Dim level As Integer = Convert.ToInt32(ew_Session(SessionPrefix & "UserLevel"))
        ' Administrators skip the table lookup, so their rights do not depend on
        ' UserLevelPermissions rows.
        If level = AdminUserLevel Then
            CurrentPermission = -1
            Exit Sub
        End If
        Dim params As New OrderedDictionary
        params.Add("UserLevelID", level)
        params.Add("TableName", table)
        Dim permission As Object = Page.Conn.ExecuteScalar("SELECT [Permission] FROM [dbo].[UserLevelPermissions] WHERE [UserLevelID] = @UserLevelID AND [TableName] = @TableName", params)
        ' If no row exists for this level and table, the value stays 0 and both CanAdd and
        ' CanDelete are False.
        If ew_NotEmpty(permission) Then CurrentPermission = Convert.ToInt32(permission)
    End Sub

    Public ReadOnly Property CanAdd() As Boolean
        Get
            Return (CurrentPermission And AllowAdd) <> 0
        End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
        Get
            Return (CurrentPermission And AllowDelete) <> 0
        End Get
    End Property

    ' The signed-in user's UserID, for CurrentUserID()
    Public Sub LoadUserID()
        Dim params As New OrderedDictionary
        params.Add("UserName", CurrentUserName)
        ' Stores whatever the lookup returns for the current name. CurrentUserID in ewfn reads
        ' this same session entry.
        ew_Session(SessionPrefix & "UserID") = Page.Conn.ExecuteScalar("SELECT [UserID] FROM [dbo].[Users] WHERE [UserName] = @UserName", params)
    End Sub

    ' Table Permission Loading event
    Public Sub TablePermission_Loading()
    End Sub

    ' Table Permission Loaded event
    Public Sub TablePermission_Loaded()
    End Sub

    ' User ID Loading event
    Public Sub UserID_Loading()
    End Sub

    ' User ID Loaded event
    Public Sub UserID_Loaded()
    End Sub
End Class
