' Wraps directory-entry calls in a class whose public fields serve as both the input and the
' output of each call. GetDirectory, FindFirstDirectory, FindNextDirectory and AddDirectory each
' copy the fields into an IDIRECTORYENTRYTYPE, ending strings with a NUL through FormatString.
' They then call the matching Directory routine and copy the results back, with StripString
' cutting each string at its first NUL. GetFilteredListDataView drives FindFirstDirectory and then
' FindNextDirectory in a loop, resetting the fields between calls, and gathers matching entries
' into a DataTable. FilterTable separately prunes an existing table by a Like pattern on its
' FullName column.
Imports CylaTia
Imports MEStore = CylaTia.Store

Namespace CylaTia.Clients.WebAdmin
''' <summary>
''' The ProgId attribute gives COM clients the name Directory_NET.Directory for creating this class.
''' </summary>
<System.Runtime.InteropServices.ProgId("Directory_NET.Directory")> _
Public Class Directory
    Inherits Store

    ''' <summary>
    ''' Property tag names exposed to callers; some share a string, e.g. gc_MEPROP_EMAIL_BNP and
    ''' gc_PROP_EMAIL_ADDRESS are both PR_EMAIL_ADDRESS, and gc_MEPROP_NICKNAME_TAG equals
    ''' gc_PROP_NICKNAME.
    ''' </summary>
    Public Const gc_MEPROP_POSTOFFICE_TAG As String = "POSTOFFICE"
    Public Const gc_MEPROP_ACCOUNT_TAG As String = "ACCOUNT"
    Public Const gc_MEPROP_DIRECTORYID_TAG As String = "DIRECTORYID"
    Public Const gc_MEPROP_MAILBOX_TAG As String = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG As String = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG As String = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG As String = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG As String = "DISPLAYNAME"
    Public Const gc_MEPROP_NICKNAME_TAG As String = "PR_NICKNAME"
    Public Const gc_MEPROP_EMAIL_BNP As String = "PR_EMAIL_ADDRESS"

    Public Const gc_PROP_ITEMID As String = "ME_ITEM_ID"
    Public Const gc_PROP_COMPANY_NAME As String = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS As String = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address As String = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME As String = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME As String = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME As String = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME As String = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT As String = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT As String = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME As String = "PR_SURNAME"
    Public Const gc_PROP_NICKNAME As String = "PR_NICKNAME"
    Public Const gc_PROP_TITLE As String = "PR_TITLE"
    Public Const gc_PROP_DISPLAY_NAME_PREFIX As String = "PR_DISPLAY_NAME_PREFIX"

    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER As String = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER As String = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER As String = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE As String = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY As String = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS As String = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY As String = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE As String = "PR_POSTAL_CODE"
    Public Const gc_PROP_HOME_STATE_OR_PROVINCE As String = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PROP_HOME_COUNTRY As String = "PR_HOME_COUNTRY"
    Public Const gc_PROP_HOME_STREET_ADDRESS As String = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PROP_HOME_LOCALITY As String = "PR_HOME_LOCALITY"
    Public Const gc_PROP_HOME_POSTAL_CODE As String = "PR_HOME_POSTAL_CODE"
    Public Const gc_PROP_OTHER_STATE_OR_PROVINCE As String = "PR_OTHER_STATE_OR_PROVINCE"
    Public Const gc_PROP_OTHER_COUNTRY As String = "PR_OTHER_COUNTRY"
    Public Const gc_PROP_OTHER_STREET_ADDRESS As String = "PR_OTHER_STREET_ADDRESS"
    Public Const gc_PROP_OTHER_LOCALITY As String = "PR_OTHER_LOCALITY"
    Public Const gc_PROP_OTHER_POSTAL_CODE As String = "PR_OTHER_POSTAL_CODE"
    Public Const gc_PROP_ASSISTANT As String = "PR_ASSISTANT"

    Public Const gc_PROP_PAGER_TELEPHONE_NUMBER As String = "PR_PAGER_TELEPHONE_NUMBER"
    Public Const gc_PROP_BUSINESS_FAX_NUMBER As String = "PR_BUSINESS_FAX_NUMBER"
    Public Const gc_PROP_BIRTHDAY As String = "PR_BIRTHDAY"
    Public Const gc_PROP_BUSINESS_HOME_PAGE As String = "PR_BUSINESS_HOME_PAGE"
    Public Const gc_PROP_MSMESSENGER As String = "PR_MSMESSENGER"
    Public Const gc_PROP_NOTE As String = "PR_NOTE"
    Public Const gc_PROP_NOTE_UNICODE As String = "PR_NOTE_UNICODE"

    ''' <summary>
    ''' These fields are read as input by each directory call and overwritten with that call's
    ''' results, so their values after a call reflect the last entry returned.
    ''' </summary>
    Public DirectoryEntryID As String
    Public DisplayName As String
    Public Account As String
    Public MailAddress As String
    Public DirectoryLocatorID As String
    ''' <summary>
    ''' GetFilteredListDataView sets this to -1 before every search it issues.
    ''' </summary>
    Public EntryType As Integer
    Public Host As String
    Public SortOrder As String
    Public TopRecord As Integer
    Public RecordsPerPage As Integer
    Public NumRecords As Integer
    ''' <summary>
    ''' Method parameters named Filter shadow this field, which is why the search code writes
    ''' Me.Filter to reach it.
    ''' </summary>
    Public Filter As String = ""

    ''' <summary>
    ''' Removes, in place, rows whose FullName fails the VB Like pattern; rows with a null FullName
    ''' are kept. With Filter "A*", "Alice" stays and "Bob" is removed. Case sensitivity follows the
    ''' project's Option Compare setting.
    ''' </summary>
    Public Sub FilterTable(ByRef DT As DataTable, ByVal Filter As String)

        Dim bFilterSet As Boolean

        Dim bInclude As Boolean = True
        Dim Row As Integer
        ' An empty Filter argument keeps every row.
        bFilterSet = (Len(Filter) > 0)
        ' The loop bound is fixed at entry, so it goes stale as rows are removed; the check below
        ' ends the loop once Row passes the shrinking count.
        For Row = 0 To DT.Rows.Count - 1
            If Row >= DT.Rows.Count Then
                Exit For
            End If
            bInclude = True
            If bFilterSet Then
                If DT.Rows(Row)("FullName") IsNot DBNull.Value Then
                    If Not DT.Rows(Row)("FullName") Like Filter Then
                        bInclude = False
                    End If
                End If
            End If
            If Not bInclude Then
                DT.Rows.RemoveAt(Row)
                ' Trace with three rows that all fail: each removal at index 0 steps Row back to
                ' -1, then Next returns it to 0, until the count drops to 0, equals Row, and the
                ' loop exits.
                If DT.Rows.Count = Row Then
                    Exit For
                End If
                ' Stepping back re-examines this index, which the following row occupies once the
                ' removed row has left the collection.
                Row = Row - 1
            End If
        Next

    End Sub


    ''' <summary>
    ''' Returns DirectoryGet's status unchanged; the fields are overwritten from dirOBJ whether or
    ''' not the call succeeded.
    ''' </summary>
    Public Function GetDirectory() As Integer

        Dim dirOBJ As IDIRECTORYENTRYTYPE

        'Fill our type with the correct information to send to Directory call
        dirOBJ.DirectoryEntryID = FormatString(DirectoryEntryID)
        dirOBJ.DisplayName = FormatString(DisplayName)
        dirOBJ.EntryType = EntryType
        dirOBJ.Account = FormatString(Me.Account)
        dirOBJ.MailAddress = FormatString(Me.MailAddress)
        dirOBJ.DirectoryLocatorID = FormatString(DirectoryLocatorID)

        ' Results are read back from dirOBJ after this call, so any values the call writes into
        ' the structure become the new field values.
        GetDirectory = DirectoryGet(dirOBJ)

        DirectoryEntryID = StripString(dirOBJ.DirectoryEntryID)
        DisplayName = StripString(dirOBJ.DisplayName)
        EntryType = dirOBJ.EntryType
        Account = StripString(dirOBJ.Account)
        MailAddress = StripString(dirOBJ.MailAddress)
        DirectoryLocatorID = StripString(dirOBJ.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' Starts an enumeration; GetFilteredListDataView treats a return of 1 as an entry found.
    ''' </summary>
    Public Function FindFirstDirectory() As Integer

        Dim dirOBJ As IDIRECTORYENTRYTYPE

        'Fill our type with the correct information to send to Directory call
        dirOBJ.DirectoryEntryID = FormatString(DirectoryEntryID)
        dirOBJ.DisplayName = FormatString(DisplayName)
        dirOBJ.EntryType = EntryType
        dirOBJ.Account = FormatString(Me.Account)
        dirOBJ.MailAddress = FormatString(Me.MailAddress)
        dirOBJ.DirectoryLocatorID = FormatString(DirectoryLocatorID)

        FindFirstDirectory = DirectoryFindFirst(dirOBJ)

        DirectoryEntryID = StripString(dirOBJ.DirectoryEntryID)
        DisplayName = StripString(dirOBJ.DisplayName)
        EntryType = dirOBJ.EntryType
        Account = StripString(dirOBJ.Account)
        MailAddress = StripString(dirOBJ.MailAddress)
        DirectoryLocatorID = StripString(dirOBJ.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' Continues the enumeration begun by FindFirstDirectory, passing in whatever the fields hold
    ''' at call time.
    ''' </summary>
    Public Function FindNextDirectory() As Integer

        Dim dirOBJ As IDIRECTORYENTRYTYPE

        'Fill our type with the correct information to send to Directory call
        dirOBJ.DirectoryEntryID = FormatString(DirectoryEntryID)
        dirOBJ.DisplayName = FormatString(DisplayName)
        dirOBJ.EntryType = EntryType
        dirOBJ.Account = FormatString(Me.Account)
        dirOBJ.MailAddress = FormatString(Me.MailAddress)
        dirOBJ.DirectoryLocatorID = FormatString(DirectoryLocatorID)

        FindNextDirectory = DirectoryFindNext(dirOBJ)

        DirectoryEntryID = StripString(dirOBJ.DirectoryEntryID)
        DisplayName = StripString(dirOBJ.DisplayName)
        EntryType = dirOBJ.EntryType
        Account = StripString(dirOBJ.Account)
        MailAddress = StripString(dirOBJ.MailAddress)
        DirectoryLocatorID = StripString(dirOBJ.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' Same copy-in, call, copy-out pattern as GetDirectory, using DirectoryAdd.
    ''' </summary>
    Public Function AddDirectory() As Integer

        Dim dirOBJ As IDIRECTORYENTRYTYPE

        'Fill our type with the correct information to send to Directory call
        dirOBJ.DirectoryEntryID = FormatString(DirectoryEntryID)
        dirOBJ.DisplayName = FormatString(DisplayName)
        dirOBJ.EntryType = EntryType
        dirOBJ.Account = FormatString(Me.Account)
        dirOBJ.MailAddress = FormatString(Me.MailAddress)
        dirOBJ.DirectoryLocatorID = FormatString(DirectoryLocatorID)

        AddDirectory = DirectoryAdd(dirOBJ)

        DirectoryEntryID = StripString(dirOBJ.DirectoryEntryID)
        DisplayName = StripString(dirOBJ.DisplayName)
        EntryType = dirOBJ.EntryType
        Account = StripString(dirOBJ.Account)
        MailAddress = StripString(dirOBJ.MailAddress)
        DirectoryLocatorID = StripString(dirOBJ.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' These column names must match those GetFilteredListDataView writes; ResolveAddress receives
    ''' the entry's MailAddress.
    ''' </summary>
    Private Sub AddCommonColumns(ByRef DT As DataTable)

        'Set up table structure
        DT.Columns.Add("DirectoryEntryID", GetType(System.String))
        DT.Columns.Add("DisplayName", GetType(System.String))
        DT.Columns.Add("ResolveAddress", GetType(System.String))


    End Sub

    ''' <summary>
    ''' Lists entries whose DisplayName contains Filter as a case-insensitive substring; "sales"
    ''' matches "Sales Team". An empty Filter keeps every entry. Returns Nothing when the first
    ''' search does not return 1 or when no entry matches.
    ''' </summary>
    Public Function GetFilteredListDataView(ByVal Postoffice As String, ByVal Filter As String) As DataView


        Dim KeepThis As Boolean

        Dim DV As DataView = Nothing
        Dim DT As DataTable = Nothing

        Dim dr As DataRow


        ' Clears the search fields so that only Account, set to Postoffice, carries input into the
        ' first search.
        DirectoryEntryID = ""
        DisplayName = ""
        Account = Postoffice
        MailAddress = ""
        DirectoryLocatorID = ""
        EntryType = -1
        Host = ""
        SortOrder = ""
        Me.Filter = ""

        If FindFirstDirectory() = 1 Then

            'We'll be adding records to this datatable as we go along
            DT = New DataTable("Lists")

            AddCommonColumns(DT)

            ' The body runs first on the entry from FindFirstDirectory; each FindNextDirectory
            ' that returns 1 then adds one more pass.
            Do

                KeepThis = False

                If Len(Filter) > 0 Then
                    If InStr(1, DisplayName, Filter, CompareMethod.Text) > 0 Then
                        KeepThis = True
                    End If
                Else
                    KeepThis = True
                End If


                If KeepThis Then
                    dr = DT.NewRow()
                    dr("DirectoryEntryID") = DirectoryEntryID
                    dr("DisplayName") = DisplayName
                    dr("ResolveAddress") = MailAddress
                    DT.Rows.Add(dr)
                End If

                ' Resets the fields to the same inputs as the first search before
                ' FindNextDirectory reads them.
                DirectoryEntryID = ""
                DisplayName = ""
                Account = Postoffice
                MailAddress = ""
                DirectoryLocatorID = ""
                EntryType = -1
                Host = ""
                SortOrder = ""
                Me.Filter = ""

            Loop While FindNextDirectory() = 1

            ' An empty table yields Nothing instead of an empty view, so callers must check the
            ' result before using it.
            If DT.Rows.Count > 0 Then
                DV = New DataView(DT)
            End If


        End If

        Return DV

    End Function

    ''' <summary>
    ''' Returns the text before the first NUL, e.g. "Bob" followed by NUL and trailing bytes gives
    ''' "Bob"; a string with no NUL comes back unchanged.
    ''' </summary>
    Private Function StripString(ByVal sValue As String) As String
        Dim pos As Integer
        pos = InStr(1, sValue, Chr(0))
        If pos > 0 Then
            Return Left(sValue, pos - 1)
        Else
            Return sValue
        End If
    End Function

    ''' <summary>
    ''' Appends one NUL, so "Bob" becomes four characters; StripString reverses this on the way
    ''' back.
    ''' </summary>
    Private Function FormatString(ByVal sValue As String) As String
        Return sValue & Chr(0)
    End Function
End Class
End Namespace
