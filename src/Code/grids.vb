'
' Detail grids of a branch on the add page: rows x1_..., x2_... counted by key_count
'
Public Class cDetailGrid
    Inherits AspNetMakerPage
    Implements IDisposable

    Public Const BlankRows As Integer = 3
    Public GridTable As cTable
    Public GridFields() As cField

    ''' <summary>
    ''' A language object and a connection are created only if none is set yet. ObjForm is always
    ''' replaced with a new form reader.
    ''' </summary>
    Protected Sub New(ByVal APage As AspNetMaker9_Travel_System_Centralized, ByVal objname As String)
        m_ParentPage = APage
        m_Page = Me
        m_PageID = "grid"
        m_PageObjName = objname
        m_PageObjTypeName = "c" & objname
        If Me.Language Is Nothing Then Me.Language = New cLanguage(Me)
        If Me.Conn Is Nothing Then Me.Conn = New cConnection
        Me.ObjForm = New cFormObj
    End Sub

    ''' <summary>
    ''' The two fields are the grid's columns in this order. ValidateGridForm runs its integer check
    ''' on GridFields(0), so the language field must come first.
    ''' </summary>
    Protected Sub Setup(ByVal table As cTable, ByVal languageID As cField, ByVal text As cField)
        GridTable = table
        m_Table = table
        m_TableName = table.TableName
        CurrentTable = table
        GridFields = New cField() {languageID, text}
    End Sub

    Private ReadOnly Property RowCount() As Integer
        Get
            Dim n As Integer
            ' key_count is the number of posted rows. If it is missing or not a number, TryParse
            ' leaves n at 0, and the loops over rows run zero times.
            Integer.TryParse(ObjForm.GetValue("key_count"), n)
            Return n
        End Get
    End Property

    ' An all-blank row is skipped
    Private Function LoadRow(ByVal i As Integer) As Boolean
        ' Setting Index makes GetValue read row i's inputs. Index is set back to 0 afterwards so
        ' that later reads of the main form are not shifted to this row.
        ObjForm.Index = i
        Dim blank As Boolean = True
        For Each fld As cField In GridFields
            fld.FormValue = ObjForm.GetValue("x_" & fld.FldVar)
            If ew_NotEmpty(fld.FormValue) Then blank = False
        Next
        ObjForm.Index = 0
        Return Not blank
    End Function

    ' Adds each posted row's errors to gsFormError
    Public Function ValidateGridForm() As Boolean
        Dim sError As String = gsFormError
        For i As Integer = 1 To RowCount
            ' Rows with every field blank are the spare rows. Skipping them keeps them from
            ' raising required-field errors or being inserted.
            If Not LoadRow(i) Then Continue For
            For Each fld As cField In GridFields
                If ew_Empty(fld.FormValue) Then
                    ew_AddMessage(sError, Language.Phrase("EnterRequiredField") & " - " & fld.FldCaption)
                End If
            Next
            ' An empty value passes ew_CheckInteger, so an empty language gets only the
            ' required-field message, not an integer error as well.
            If Not ew_CheckInteger(GridFields(0).FormValue) Then ew_AddMessage(sError, GridFields(0).FldErrMsg)
        Next
        ' Validity depends only on whether this call appended anything. Errors already in
        ' gsFormError from the master form therefore do not make the grid invalid, though they are
        ' kept.
        Dim bValid As Boolean = (sError = gsFormError)
        gsFormError = sError
        Return bValid
    End Function

    ' Inserts every non-blank row under the master key, on the connection's open transaction
    Public Function GridInsert() As Boolean
        Try
            For i As Integer = 1 To RowCount
                If Not LoadRow(i) Then Continue For
                Dim rs As New OrderedDictionary
                ' Every row gets the same branch key, taken from the SessionValue of the grid
                ' table's BranchID field, which is expected to hold the master branch's key before
                ' this runs.
                rs("BranchID") = GridTable.Fields.Find(Function(f) f.FldVar = "BranchID").SessionValue
                For Each fld As cField In GridFields
                    fld.SetDbValue(rs, fld.CurrentValue, DBNull.Value, False)
                Next
                ' A Row_Inserting veto ends the loop and returns False. Rows inserted in earlier
                ' passes of this loop are not undone here.
                If Not GridTable.Row_Inserting(Nothing, rs) Then Return False
                GridTable.Insert(rs)
                GridTable.Row_Inserted(Nothing, rs)
            Next
            Return True
        Catch ex As Exception
            ' The error is appended to a session entry rather than to gsFormError, so it stays
            ' available to a later request.
            Dim sMessage As String = Convert.ToString(ew_Session(EW_PROJECT_NAME & "_Failure_Message"))
            ew_AddMessage(sMessage, ex.Message)
            ew_Session(EW_PROJECT_NAME & "_Failure_Message") = sMessage
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ObjForm = Nothing
        GridTable = Nothing
    End Sub
End Class

Public Class cCompanyBranchDictionary_grid
    Inherits cDetailGrid

    Public Sub New(ByVal APage As AspNetMaker9_Travel_System_Centralized)
        MyBase.New(APage, "CompanyBranchDictionary_grid")
        If ParentPage.CompanyBranchDictionary Is Nothing Then ParentPage.CompanyBranchDictionary = New cCompanyBranchDictionary(Me)
        Dim table As cCompanyBranchDictionary = ParentPage.CompanyBranchDictionary
        Setup(table, table.LanguageID, table.Name)
    End Sub
End Class

Public Class cCompanyBranchContactDictionary_grid
    Inherits cDetailGrid

    Public Sub New(ByVal APage As AspNetMaker9_Travel_System_Centralized)
        MyBase.New(APage, "CompanyBranchContactDictionary_grid")
        If ParentPage.CompanyBranchContactDictionary Is Nothing Then ParentPage.CompanyBranchContactDictionary = New cCompanyBranchContactDictionary(Me)
        Dim table As cCompanyBranchContactDictionary = ParentPage.CompanyBranchContactDictionary
        Setup(table, table.LanguageID, table.ContactName)
    End Sub
End Class
