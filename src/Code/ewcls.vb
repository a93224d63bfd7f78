'
' Base page class of every page: holds the request's table objects and language
'
Public Class AspNetMaker9_Travel_System_Centralized
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Page objects reach these properties through ParentPage and fill them only when they are
    ''' empty, so objects created for the same page share them.
    ''' </summary>
    Public Property Language As cLanguage
    ''' <summary>
    ''' The page's Page_Load sets this to its page object.
    ''' </summary>
    Public Property CurrentPage As Object
    Public Property CompanyBranch As cCompanyBranch
    Public Property CompanyBranchDictionary As cCompanyBranchDictionary
    Public Property CompanyBranchDictionary_grid As cCompanyBranchDictionary_grid
    Public Property CompanyBranchContactDictionary As cCompanyBranchContactDictionary
    Public Property CompanyBranchContactDictionary_grid As cCompanyBranchContactDictionary_grid
    Public Property Users As cUsers
    Public Property Client As cClient

    ' Global Page Loading event
    Public Sub Page_Loading()
    End Sub

    ' Global Page Unloaded event
    Public Sub Page_Unloaded()
    End Sub
End Class

'
' Base class of the page objects
'
Public Class AspNetMakerPage
    ''' <summary>
    ''' Set by each page object's constructor. Language and Client forward to it, so it must be set
    ''' before either is used.
    ''' </summary>
    Protected m_ParentPage As AspNetMaker9_Travel_System_Centralized
    Protected m_Page As Object
    Protected m_PageID As String
    Protected m_PageObjName As String
    Protected m_PageObjTypeName As String
    Protected m_TableName As String
    Protected m_Table As Object
    Public CurrentTable As Object
    Public sLookupTblFilter As String
    Public Security As cAdvancedSecurity
    Public ObjForm As cFormObj

    Public ReadOnly Property ParentPage() As AspNetMaker9_Travel_System_Centralized
        Get
            Return m_ParentPage
        End Get
    End Property

    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    ''' <summary>
    ''' The value is stored on the parent page, not on this object.
    ''' </summary>
    Public Property Language() As cLanguage
        Get
            Return m_ParentPage.Language
        End Get
        Set(ByVal Value As cLanguage)
            m_ParentPage.Language = Value
        End Set
    End Property

    ' One connection object per request, shared by the page objects and grids
    Public Property Conn() As cConnection
        Get
            ' A missing key reads as Nothing, which is why the page constructors test Conn before
            ' creating one.
            Return HttpContext.Current.Items("EW_CONN")
        End Get
        Set(ByVal Value As cConnection)
            HttpContext.Current.Items("EW_CONN") = Value
        End Set
    End Property
End Class

'
' Database connection: the main connection (commands and transactions) and a temporary reader
' on a connection of its own
'
Public Class cConnection
    Implements IDisposable

    Public Conn As SqlConnection
    Private Trans As SqlTransaction
    Private TempReader As SqlDataReader

    Public Sub New()
        ' The connection opens at once. The owner must Dispose the object to close it.
        Conn = New SqlConnection(ConnectionString)
        Conn.Open()
    End Sub

    ' web.config's connection string, unless the environment names another server
    Public Shared ReadOnly Property ConnectionString() As String
        Get
            ' The variable is read on every call, so each new connection, including each temporary
            ' reader's, uses its current value.
            Dim s As String = Environment.GetEnvironmentVariable("EW_DB_CONNECTION")
            If ew_NotEmpty(s) Then Return s
            Return Configuration.ConfigurationManager.ConnectionStrings(EW_PROJECT_NAME).ConnectionString
        End Get
    End Property

    Public Function GetCommand(ByVal sql As String, Optional ByVal params As OrderedDictionary = Nothing) As SqlCommand
        ' Commands join the open transaction, if any, because Trans is passed in. Parameter keys
        ' are given without "@", and the prefix is added here; Nothing is sent as DBNull. Example:
        ' the key "country" with 5 becomes @country = 5.
        Dim cmd As New SqlCommand(sql, Conn, Trans)
        If params IsNot Nothing Then
            For Each p As DictionaryEntry In params
                cmd.Parameters.AddWithValue("@" & p.Key, If(p.Value Is Nothing, DBNull.Value, p.Value))
            Next
        End If
        Return cmd
    End Function

    Public Function Execute(ByVal sql As String, Optional ByVal params As OrderedDictionary = Nothing) As Integer
        Using cmd As SqlCommand = GetCommand(sql, params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteScalar(ByVal sql As String, Optional ByVal params As OrderedDictionary = Nothing) As Object
        Using cmd As SqlCommand = GetCommand(sql, params)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Reader on the main connection
    Public Function GetDataReader(ByVal sql As String, Optional ByVal params As OrderedDictionary = Nothing) As SqlDataReader
        Using cmd As SqlCommand = GetCommand(sql, params)
            ' The command is disposed on return, but the reader stays open on the main connection.
            ' The caller must close it before running another command on that connection.
            Return cmd.ExecuteReader()
        End Using
    End Function

    ' Temporary reader on its own connection, so the main connection stays free
    Public Function GetTempDataReader(ByVal sql As String, Optional ByVal params As OrderedDictionary = Nothing) As SqlDataReader
        ' Only one temporary reader exists at a time; any earlier one is closed first.
        CloseTempDataReader()
        Dim tempConn As New SqlConnection(ConnectionString)
        tempConn.Open()
        Using cmd As SqlCommand = GetCommand(sql, params)
            ' The command moves to the new connection and drops Trans, because the transaction
            ' belongs to the main connection.
            cmd.Connection = tempConn
            cmd.Transaction = Nothing
            ' With CloseConnection, closing the reader also closes tempConn.
            TempReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Using
        Return TempReader
    End Function

    Public Sub CloseTempDataReader()
        If TempReader IsNot Nothing Then
            TempReader.Close()
            TempReader = Nothing
        End If
    End Sub

    ' All rows, each an OrderedDictionary keyed by column ordinal ("0", "1", ...)
    Public Function GetRows(ByVal sql As String) As ArrayList
        Dim rows As New ArrayList
        ' Runs on the main connection and closes its reader before returning. The rows have the
        ' shape SelectInput and RadioInput expect.
        Using dr As SqlDataReader = GetDataReader(sql)
            While dr.Read()
                Dim od As New OrderedDictionary
                For i As Integer = 0 To dr.FieldCount - 1
                    od.Add(i.ToString(), dr(i))
                Next
                rows.Add(od)
            End While
        End Using
        Return rows
    End Function

    ' The reader's current row, keyed by column name; Nothing when it has no row
    Public Function GetRow(ByVal dr As SqlDataReader) As OrderedDictionary
        ' Reads only the current row, so the caller must already have called Read. Example: after
        ' Read on SELECT [CityID], [Name_Unused], the keys are CityID and Name_Unused.
        If dr Is Nothing OrElse dr.IsClosed OrElse Not dr.HasRows Then Return Nothing
        Dim od As New OrderedDictionary
        For i As Integer = 0 To dr.FieldCount - 1
            od(dr.GetName(i)) = dr(i)
        Next
        Return od
    End Function

    Public Function GetLastInsertId() As Object
        Return ExecuteScalar("SELECT @@IDENTITY")
    End Function

    Public Sub BeginTrans()
        ' Every later GetCommand attaches to this transaction until CommitTrans or RollbackTrans
        ' clears Trans.
        Trans = Conn.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        ' Calling this without BeginTrans fails, because Trans is Nothing.
        Trans.Commit()
        Trans = Nothing
    End Sub

    Public Sub RollbackTrans()
        Trans.Rollback()
        Trans = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseTempDataReader()
        ' An open transaction is rolled back on dispose, so unfinished work is never committed.
        If Trans IsNot Nothing Then RollbackTrans()
        Conn.Close()
    End Sub
End Class

'
' Posted form values; Index n > 0 reads row n of a grid (x1_Field, x2_Field, ...)
'
Public Class cFormObj
    ''' <summary>
    ''' 0 reads plain names; a row number reads that row of a grid.
    ''' </summary>
    Public Index As Integer = 0

    Private ReadOnly Property Form() As NameValueCollection
        Get
            ' The copy saved by the page's Page_Load takes priority over Request.Form.
            Dim saved As Object = ew_Session("EW_FORM_VALUES")
            If saved IsNot Nothing Then Return saved
            Return HttpContext.Current.Request.Form
        End Get
    End Property

    Private Function FormName(ByVal name As String) As String
        ' Only names starting with x_ are rewritten. With Index 3, x_Name becomes x3_Name, while
        ' names such as a_add or key_m stay as given.
        If Index > 0 AndAlso name.StartsWith("x_") Then Return "x" & Index & name.Substring(1)
        Return name
    End Function

    Public Function GetValue(ByVal name As String) As String
        ' A name that was not posted gives Nothing.
        Return Form(FormName(name))
    End Function

    Public Function HasValue(ByVal name As String) As Boolean
        Return Form(FormName(name)) IsNot Nothing
    End Function
End Class

'
' Phrases and captions from lang/english.xml
'
Public Class cLanguage
    Private Shared Doc As Xml.XmlDocument

    Public Sub New(ByVal page As AspNetMakerPage)
        ' The XML is loaded once and shared by every instance. The lock stops two concurrent first
        ' uses from both loading it.
        SyncLock GetType(cLanguage)
            If Doc Is Nothing Then
                Dim d As New Xml.XmlDocument
                d.Load(HttpContext.Current.Server.MapPath("~/lang/english.xml"))
                Doc = d
            End If
        End SyncLock
    End Sub

    Private Function Lookup(ByVal xpath As String, ByVal attr As String) As String
        Dim node As Xml.XmlElement = Doc.SelectSingleNode(xpath)
        ' A missing element gives an empty string, and GetAttribute also returns an empty string
        ' for a missing attribute.
        If node Is Nothing Then Return ""
        Return node.GetAttribute(attr)
    End Function

    Public Function Phrase(ByVal id As String) As String
        ' Example: Phrase("AddBtn") returns the value attribute of the global phrase element whose
        ' id is AddBtn.
        Return Lookup("/ew-language/global/phrase[@id='" & id & "']", "value")
    End Function

    Public Function TablePhrase(ByVal tblVar As String, ByVal attr As String) As String
        Return Lookup("/ew-language/project/table[@id='" & tblVar & "']", attr)
    End Function

    Public Function FieldPhrase(ByVal tblVar As String, ByVal fldVar As String, ByVal attr As String) As String
        ' Field captions, tags and error messages come from the field element under its table
        ' element, selected by TblVar and FldVar.
        Return Lookup("/ew-language/project/table[@id='" & tblVar & "']/field[@id='" & fldVar & "']", attr)
    End Function
End Class

'
' Field of a table
'
Public Class cField
    Public TblVar As String
    Public FldVar As String
    Public FldName As String
    Public FldDefaultErrMsg As String = ""
    Public FldIsDetailKey As Boolean = False
    ''' <summary>
    ''' Setting FormValue, QueryStringValue or DbValue also overwrites this, so it holds whichever
    ''' was set last.
    ''' </summary>
    Public CurrentValue As Object
    Public OldValue As Object
    Public ViewValue As Object
    Public EditValue As Object
    Public HrefValue As String = ""
    Public TooltipValue As String = ""
    Public CellCustomAttributes As String = ""
    Public ViewCustomAttributes As String = ""
    Public EditCustomAttributes As String = ""
    Public LinkCustomAttributes As String = ""
    Public CellAttrs As New Dictionary(Of String, String)
    Public ViewAttrs As New Dictionary(Of String, String)
    Public EditAttrs As New Dictionary(Of String, String)
    Public LinkAttrs As New Dictionary(Of String, String)
    Private m_FormValue As Object
    Private m_QueryStringValue As Object
    Private m_DbValue As Object
    Private Language As cLanguage

    Public Sub New(ByVal table As cTable, ByVal fldvar As String, ByVal fldname As String)
        ' TblVar and Language are copied from the table when the field is built, so the captions
        ' come from that table's entries.
        Me.TblVar = table.TableVar
        Me.FldVar = fldvar
        Me.FldName = fldname
        Me.Language = table.Language
    End Sub

    Public Property FormValue() As Object
        Get
            Return m_FormValue
        End Get
        Set(ByVal Value As Object)
            m_FormValue = Value
            CurrentValue = Value
        End Set
    End Property

    Public Property QueryStringValue() As Object
        Get
            Return m_QueryStringValue
        End Get
        Set(ByVal Value As Object)
            m_QueryStringValue = Value
            CurrentValue = Value
        End Set
    End Property

    Public Property DbValue() As Object
        Get
            Return m_DbValue
        End Get
        Set(ByVal Value As Object)
            m_DbValue = Value
            CurrentValue = Value
        End Set
    End Property

    ' Kept in the session, e.g. a detail table's master key
    Public Property SessionValue() As Object
        Get
            ' The key joins the project name, TblVar and FldVar, so the same field name in two
            ' tables keeps separate values.
            Return ew_Session(EW_PROJECT_NAME & "_" & TblVar & "_" & FldVar & "_SessionValue")
        End Get
        Set(ByVal Value As Object)
            ew_Session(EW_PROJECT_NAME & "_" & TblVar & "_" & FldVar & "_SessionValue") = Value
        End Set
    End Property

    Public ReadOnly Property FldCaption() As String
        Get
            Return Language.FieldPhrase(TblVar, FldVar, "caption")
        End Get
    End Property

    Public Function FldTagCaption(ByVal i As Integer) As String
        Return Language.FieldPhrase(TblVar, FldVar, "tag" & i)
    End Function

    Public ReadOnly Property FldErrMsg() As String
        Get
            Dim msg As String = Language.FieldPhrase(TblVar, FldVar, "errmsg")
            ' When there is no errmsg phrase, the message is the default joined to the caption;
            ' for example, "Required" and "Name" give "Required - Name".
            If ew_Empty(msg) Then msg = FldDefaultErrMsg & " - " & FldCaption
            Return msg
        End Get
    End Property

    Public ReadOnly Property ListViewValue() As String
        Get
            ' An empty view value becomes a non-breaking space; any other value is HTML-encoded.
            If ew_Empty(ViewValue) Then Return "&nbsp;"
            Return ew_HtmlEncode(ViewValue)
        End Get
    End Property

    Public ReadOnly Property CellAttributes() As String
        Get
            Return ew_AttributesToString(CellAttrs, CellCustomAttributes)
        End Get
    End Property

    Public ReadOnly Property ViewAttributes() As String
        Get
            Return ew_AttributesToString(ViewAttrs, ViewCustomAttributes)
        End Get
    End Property

    Public ReadOnly Property EditAttributes() As String
        Get
            Return ew_AttributesToString(EditAttrs, EditCustomAttributes)
        End Get
    End Property

    ' A link only when there is an href
    Public ReadOnly Property LinkAttributes() As String
        Get
            If ew_Empty(HrefValue) Then Return ""
            ' A copy of LinkAttrs is used, so href and title are never written back into the
            ' field's own dictionary.
            Dim attrs As New Dictionary(Of String, String)(LinkAttrs)
            attrs("href") = HrefValue
            If ew_NotEmpty(TooltipValue) Then attrs("title") = TooltipValue
            Return ew_AttributesToString(attrs, LinkCustomAttributes)
        End Get
    End Property

    ' Puts the value (or the default when empty) into the row, unless skipped
    Public Sub SetDbValue(ByRef rs As OrderedDictionary, ByVal value As Object, ByVal def As Object, ByVal skip As Boolean)
        If skip Then Exit Sub
        ' The row is keyed by FldName, not FldVar. An empty value stores def instead; for example,
        ' an empty Sort with def 0 stores 0.
        rs(FldName) = If(ew_Empty(value), def, value)
    End Sub

    Public Sub ResetAttrs()
        ' Clears every attribute dictionary and custom string, so nothing set for an earlier row
        ' remains.
        CellAttrs.Clear()
        ViewAttrs.Clear()
        EditAttrs.Clear()
        LinkAttrs.Clear()
        CellCustomAttributes = ""
        ViewCustomAttributes = ""
        EditCustomAttributes = ""
        LinkCustomAttributes = ""
    End Sub
End Class
