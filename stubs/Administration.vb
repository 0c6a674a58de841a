' Stand-in for the mail server's administration API (see README): postoffices, logins, lists,
' mailboxes, address maps, domains and system options, kept as records (see Record.vb).
Namespace CylaTia.Administration

    ''' <summary>File postoffices.tsv: Name, Account, Status, Quota.</summary>
    Public Class Postoffice
        Inherits Record

        Public Name As String
        Public Account As String
        Public Status As Long = 1

        Public Sub New()
            MyBase.New("postoffices", 1)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {Name, Account, CStr(Status)}
            End Get
            Set(ByVal r As String())
                Name = Col(r, 0) : Account = Col(r, 1) : Status = CLng(Val(Col(r, 2)))
            End Set
        End Property

        Public Function GetPostoffice() As Integer
            Return Find(True)
        End Function
    End Class

    ''' <summary>
    ''' File logins.tsv: UserName, Account, Password, Rights, Status, Description, LoginAttempts,
    ''' LastAttempt, LastSuccessfulLogin.
    ''' </summary>
    Public Class Login
        Inherits Record

        Private Const ERROR_ALREADY_EXISTS As Integer = 183
        Private Const ERROR_NOT_FOUND As Integer = 1168

        Public UserName As String
        Public Account As String
        Public Password As String
        Public Rights As String
        Public Status As Long = 1
        Public Description As String
        Public LoginAttempts As Long
        Public LastAttempt As Long
        Public LastSuccessfulLogin As Long
        Private iLastError As Integer

        Public Sub New()
            MyBase.New("logins", 1)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {UserName, Account, Password, Rights, CStr(Status), Description, CStr(LoginAttempts), CStr(LastAttempt), CStr(LastSuccessfulLogin)}
            End Get
            Set(ByVal r As String())
                UserName = Col(r, 0) : Account = Col(r, 1) : Password = Col(r, 2) : Rights = Col(r, 3)
                Status = CLng(Val(Col(r, 4))) : Description = Col(r, 5)
                LoginAttempts = CLng(Val(Col(r, 6))) : LastAttempt = CLng(Val(Col(r, 7))) : LastSuccessfulLogin = CLng(Val(Col(r, 8)))
            End Set
        End Property

        ''' <summary>Keeps the error of a failed call, 0 after a successful one.</summary>
        Private Function Outcome(ByVal Result As Integer, ByVal ErrorCode As Integer) As Integer
            iLastError = If(Result = 1, 0, ErrorCode)
            Return Result
        End Function

        Public Function GetLastErrorCode() As Integer
            Return iLastError
        End Function

        Public Function Exists(ByVal Name As String) As Boolean
            Return Load(Kind).Exists(Function(r) SameText(Col(r, 0), Name))
        End Function

        Public Function AddLogin() As Integer
            Return Outcome(AddRecord(), ERROR_ALREADY_EXISTS)
        End Function

        Public Function GetLogin() As Integer
            Return Outcome(Find(True), ERROR_NOT_FOUND)
        End Function

        Public Function FindFirstLogin() As Integer
            Return Outcome(Find(True), ERROR_NOT_FOUND)
        End Function

        Public Function FindNextLogin() As Integer
            Return Outcome(Find(False), ERROR_NOT_FOUND)
        End Function

        ''' <summary>Changes the login named UserName to the values given: 1, or 0 when there is none.</summary>
        Public Function EditLogin(ByVal UserName As String, ByVal Status As Long, ByVal Password As String, ByVal Account As String, ByVal Description As String, ByVal LoginAttempts As Long, ByVal LastAttempt As Long, ByVal LastSuccessfulLogin As Long, ByVal Rights As String) As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim i As Integer = oRows.FindIndex(Function(r) SameText(Col(r, 0), UserName))
            If i < 0 Then Return Outcome(0, ERROR_NOT_FOUND)
            oRows(i) = New String() {UserName, Account, Password, Rights, CStr(Status), Description, CStr(LoginAttempts), CStr(LastAttempt), CStr(LastSuccessfulLogin)}
            Save(Kind, oRows)
            Return Outcome(1, 0)
        End Function

        ''' <summary>Removes the login named UserName: 1, or 0 when there is none.</summary>
        Public Function RemoveLogin() As Integer
            Return Outcome(If(RemoveRows(Kind, Function(r) SameText(Col(r, 0), UserName)) > 0, 1, 0), ERROR_NOT_FOUND)
        End Function

        ''' <summary>False when the password holds a control character.</summary>
        Public Shared Function IsValidPassword(ByVal Password As String, ByVal Charset As String) As Boolean
            Return Password Is Nothing OrElse Not Password.Any(Function(c) Char.IsControl(c))
        End Function
    End Class

    ''' <summary>File lists.tsv: AccountName, ListName, ListStatus, ListType.</summary>
    Public Class List
        Inherits Record

        Public AccountName As String
        Public ListName As String
        Public ListStatus As Long = 1
        Public ListType As Long

        Public Sub New()
            MyBase.New("lists", 2)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {AccountName, ListName, CStr(ListStatus), CStr(ListType)}
            End Get
            Set(ByVal r As String())
                AccountName = Col(r, 0) : ListName = Col(r, 1) : ListStatus = CLng(Val(Col(r, 2))) : ListType = CLng(Val(Col(r, 3)))
            End Set
        End Property

        Public Function FindFirstList() As Integer
            Return Find(True)
        End Function

        Public Function FindNextList() As Integer
            Return Find(False)
        End Function
    End Class

    ''' <summary>
    ''' File mailboxes.tsv: Postoffice, MailboxName, Size, Limit, Status, RedirectStatus,
    ''' RedirectAddress, then the name and value of each string value set.
    ''' </summary>
    Public Class Mailbox
        Inherits Record

        Private Const ADDRESS_BAD_MAILBOX_CHARS As String = "<>*?&#[]'=""% @"

        Public Postoffice As String
        Public MailboxName As String
        Public Size As Long
        Public Limit As Long
        Public Status As Long = 1
        Public RedirectStatus As Long
        Public RedirectAddress As String
        Private oValues As New List(Of String)

        Public Sub New()
            MyBase.New("mailboxes", 2)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {Postoffice, MailboxName, CStr(Size), CStr(Limit), CStr(Status), CStr(RedirectStatus), RedirectAddress}.Concat(oValues).ToArray()
            End Get
            Set(ByVal r As String())
                Postoffice = Col(r, 0) : MailboxName = Col(r, 1) : Size = CLng(Val(Col(r, 2))) : Limit = CLng(Val(Col(r, 3)))
                Status = CLng(Val(Col(r, 4))) : RedirectStatus = CLng(Val(Col(r, 5))) : RedirectAddress = Col(r, 6)
                oValues = r.Skip(7).ToList()
            End Set
        End Property

        Public Sub SetMailboxStringValue(ByVal Name As String, ByVal Value As String)
            oValues.Add(Name)
            oValues.Add(Value)
        End Sub

        Public Function AddMailbox() As Integer
            Return AddRecord()
        End Function

        Public Shared Function ValidMailboxName(ByVal Name As String) As Boolean
            Return Not String.IsNullOrEmpty(Name) AndAlso Name.IndexOfAny(ADDRESS_BAD_MAILBOX_CHARS.ToCharArray()) < 0
        End Function

        Public Shared Function FullyQualifiedLoginID(ByVal MailboxName As String, ByVal Postoffice As String) As String
            Return MailboxName & "@" & Postoffice
        End Function
    End Class

    ''' <summary>
    ''' File addressmaps.tsv: Account, Scope, SourceAddress, DestinationAddress, Host, Status.
    ''' </summary>
    Public Class AddressMap
        Inherits Record

        Public Account As String
        Public Scope As String
        Public SourceAddress As String
        Public DestinationAddress As String
        Public Host As String
        Public Status As Long = 1

        Public Sub New()
            MyBase.New("addressmaps", 3)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {Account, Scope, SourceAddress, DestinationAddress, Host, CStr(Status)}
            End Get
            Set(ByVal r As String())
                Account = Col(r, 0) : Scope = Col(r, 1) : SourceAddress = Col(r, 2) : DestinationAddress = Col(r, 3)
                Host = Col(r, 4) : Status = CLng(Val(Col(r, 5)))
            End Set
        End Property

        ''' <summary>There is one host here, so nothing changes.</summary>
        Public Sub SetHost()
        End Sub

        Public Function GetAddressMap() As Integer
            Return Find(True)
        End Function

        Public Function FindFirstAddressMap() As Integer
            Return Find(True)
        End Function

        Public Function FindNextAddressMap() As Integer
            Return Find(False)
        End Function

        Public Function AddAddressMap() As Integer
            Return AddRecord()
        End Function

        ''' <summary>Status -1 keeps the status that the map has.</summary>
        Public Function EditAddressMap(ByVal NewAccount As String, ByVal NewSource As String, ByVal NewDestination As String, ByVal NewScope As String, ByVal NewStatus As Long) As Integer
            Return ReplaceMatch(Function(r) New String() {NewAccount, NewScope, NewSource, NewDestination, Col(r, 4), If(NewStatus = -1, Col(r, 5), CStr(NewStatus))})
        End Function

        Public Function RemoveAddressMap(ByVal RemoveAll As Boolean) As Integer
            Return ReplaceMatch(Function(r) Nothing)
        End Function
    End Class

    ''' <summary>
    ''' File domains.tsv: DomainName, AccountName, Status, DomainRedirectionHosts,
    ''' DomainRedirectionStatus, Host.
    ''' </summary>
    Public Class Domain
        Inherits Record

        Public DomainName As String
        Public AccountName As String
        Public Status As Long = 1
        Public DomainRedirectionHosts As String
        Public DomainRedirectionStatus As Long
        Public Host As String

        Public Sub New()
            MyBase.New("domains", 1)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {DomainName, AccountName, CStr(Status), DomainRedirectionHosts, CStr(DomainRedirectionStatus), Host}
            End Get
            Set(ByVal r As String())
                DomainName = Col(r, 0) : AccountName = Col(r, 1) : Status = CLng(Val(Col(r, 2)))
                DomainRedirectionHosts = Col(r, 3) : DomainRedirectionStatus = CLng(Val(Col(r, 4))) : Host = Col(r, 5)
            End Set
        End Property

        Public Function GetDomain() As Integer
            Return Find(True)
        End Function

        Public Function FindFirstDomain() As Integer
            Return Find(True)
        End Function

        Public Function FindNextDomain() As Integer
            Return Find(False)
        End Function
    End Class

    ''' <summary>
    ''' File systemoptions.tsv: Scope, Query, ValueName, Value. An option is found by its exact
    ''' Scope, Query and ValueName (names ignoring case).
    ''' </summary>
    Public Class SystemOption
        Inherits Record

        Public Scope As Integer
        Public Query As String
        Public ValueName As String
        Public Value As String = ""

        Public Sub New()
            MyBase.New("systemoptions", 3)
        End Sub

        Friend Overrides Property Fields As String()
            Get
                Return New String() {CStr(Scope), Query, ValueName, Value}
            End Get
            Set(ByVal r As String())
                Scope = CInt(Val(Col(r, 0))) : Query = Col(r, 1) : ValueName = Col(r, 2) : Value = Col(r, 3)
            End Set
        End Property

        ''' <summary>1 with Value set, or 0 with Value "".</summary>
        Public Function GetOption() As Integer
            Dim oKey As String() = Fields
            Dim oRow As String() = Load(Kind).Find(Function(r) SameKey(r, oKey))
            Value = If(oRow Is Nothing, "", Col(oRow, 3))
            Return If(oRow Is Nothing, 0, 1)
        End Function

        Public Function SetOption() As Integer
            Dim oRows As List(Of String()) = Load(Kind)
            Dim oNew As String() = Fields
            oRows.RemoveAll(Function(r) SameKey(r, oNew))
            oRows.Add(oNew)
            Save(Kind, oRows)
            Return 1
        End Function
    End Class

End Namespace
