''' <summary>Job 10: postoffice provisioning.</summary>
Public Class AccountTests
    Inherits TestEnvironment

    ''' <summary>
    ''' The two domains are passed as one space-separated string, and each one later yields its own
    ''' default SMTP address, in the order given.
    ''' </summary>
    <Fact>
    Public Sub CreatesAndRemovesAPostoffice()
        Dim f As New Features
        ' Create returns 1 when the postoffice is made; the refused cases in the next test return
        ' 0 instead of throwing.
        Assert.Equal(1L, Account.Create("acme", "acme.com acme.org", "Admin#2026"))
        ' GetServiceStatus reads 1 while the postoffice exists and 0 after Remove. The empty
        ' second argument is passed the same way in every call in these tests.
        Assert.Equal(1, f.GetServiceStatus("acme", ""))
        ' The default set is built from the postoffice's domains alone, and no mailbox "jane"
        ' exists yet: the name is joined to each domain and wrapped as [SMTP:...].
        Assert.Equal({"[SMTP:jane@acme.com]", "[SMTP:jane@acme.org]"}, User.GetDefaultEmailAddressSet("jane", "acme"))
        Assert.True(Account.Remove("acme"))
        Assert.Equal(0, f.GetServiceStatus("acme", ""))
        ' With the postoffice gone there are no domains to build from, so the set comes back empty
        ' rather than failing.
        Assert.Empty(User.GetDefaultEmailAddressSet("jane", "acme"))
        Assert.False(Account.Remove("acme"))
    End Sub

    ''' <summary>
    ''' Every refused name gives 0 from Create rather than an exception. The cases are a path
    ''' separator, a parent-directory name, a reserved name, and a case-only duplicate.
    ''' </summary>
    <Fact>
    Public Sub SkipsInvalidReservedAndExistingNames()
        ' "a/b" and ".." would resolve outside a postoffice's own directory if used as a path
        ' component.
        Assert.Equal(0L, Account.Create("a/b", "acme.com", "Admin#2026"))
        Assert.Equal(0L, Account.Create("..", "acme.com", "Admin#2026"))
        Assert.Equal(0L, Account.Create("System", "acme.com", "Admin#2026"))
        ' The refused "System" leaves no service status behind.
        Assert.Equal(0, New Features().GetServiceStatus("System", ""))
        Assert.Equal(1L, Account.Create("acme", "acme.com", "Admin#2026"))
        Assert.Equal(0L, Account.Create("ACME", "acme.net", "Admin#2026"))
        Assert.Equal({"[SMTP:x@acme.com]"}, User.GetDefaultEmailAddressSet("x", "acme"))
    End Sub

End Class

''' <summary>Job 11: mailboxes.</summary>
Public Class UserTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Each test in this class starts from postoffice "acme" with two domains and a default mailbox
    ''' size of "500". That value is the upper bound that the size and quota checks below test
    ''' against.
    ''' </summary>
    Public Sub New()
        Account.Create("acme", "acme.com acme.org", "Admin#2026")
        SetOption("acme", "WebAdmin-DefaultMailboxSize", "500")
    End Sub

    ''' <summary>
    ''' Builds the same mailbox each time, varying only the password and the size. The arguments
    ''' follow the UserObject constructor's order, ending with the display name.
    ''' </summary>
    Private Shared Function Jane(Optional ByVal Password As String = "Jane#2026", Optional ByVal Size As Long = 100) As UserObject
        Return New UserObject("jane", "acme", Password, "USER", 1, False, "", True, Size, False, True, "Jane Doe")
    End Function

    <Fact>
    Public Sub CreatesAMailboxWithAddressesAndFolders()
        Dim oJane As UserObject = Jane()
        ' AddressMaps is filled when the object is constructed, one [SMTP:...] entry per
        ' postoffice domain, before anything is created.
        Assert.Equal({"[SMTP:jane@acme.com]", "[SMTP:jane@acme.org]"}, oJane.AddressMaps.ToArray())
        ' 0 means created. The loop then expects the five standard folders under
        ' MailRoot/acme/MAILROOT/jane.
        Assert.Equal(0L, User.Create(oJane))
        For Each sFolder As String In {"Inbox", "Sent Items", "Drafts", "Deleted Items", "Junk E-mail"}
            Assert.True(IO.Directory.Exists(MailRoot & "/acme/MAILROOT/jane/" & sFolder), sFolder)
        Next
        ' The addresses now deliver to the mailbox, so the same address is not mapped again.
        Dim oSms As New SMSAddress
        Assert.True(oSms.SMSAddressExists("acme", "", "jane@acme.org"))
        ' Creating a mailbox that already exists returns 4.
        Assert.Equal(4L, User.Create(Jane()))

        ' A wrong old password reports LoginNotFound; there is no separate wrong-password result.
        Assert.Equal(User.LoginResult.LoginNotFound, User.ChangePassword("jane", "acme", "Wrong#2026", "New#2026"))
        Assert.Equal(User.LoginResult.Success, User.ChangePassword("jane", "acme", "Jane#2026", "New#2026"))
        ' After the change the original password no longer matches, so it is reported the same
        ' way.
        Assert.Equal(User.LoginResult.LoginNotFound, User.ChangePassword("jane", "acme", "Jane#2026", "Next#2026"))
        Assert.Equal(User.LoginResult.Success, User.ChangePassword("jane", "acme", "", "New#2026"))
        Assert.Equal(1L, User.Remove("jane", "acme"))
        Assert.False(oSms.SMSAddressExists("acme", "", "jane@acme.org"))
        Assert.Equal(User.LoginResult.LoginNotFound, User.ChangePassword("jane", "acme", "", "New#2026"))
        Assert.Equal(0L, User.Remove("jane", "acme"))
    End Sub

    <Fact>
    Public Sub RefusesBadDetailsInOrder()
        Assert.Equal(2L, User.Create(New UserObject("ja ne", "acme", "", "USER", 1, False, "", True, 0, False, False)))
        Assert.Equal(1L, User.Create(Jane("")))
        Assert.Equal(8L, User.Create(Jane(Size:=0)))
        ' 501 is one above the 500 set in the constructor.
        Assert.Equal(14L, User.Create(Jane(Size:=501)))
        ' The sixth argument set to True with "not-an-address" as the seventh gives 7, while the
        ' other fields are valid.
        Assert.Equal(7L, User.Create(New UserObject("jane", "acme", "Jane#2026", "USER", 1, True, "not-an-address", True, 100, False, False)))
        ' A tab in the password gives 21, distinct from the blank-password 1.
        Assert.Equal(21L, User.Create(Jane("Jane" & vbTab & "2026")))
        ' An unlimited mailbox skips the quota checks.
        Assert.Equal(0L, User.Create(New UserObject("john", "acme", "John#2026", "USER", 1, True, "john@example.com; j@example.com", False, 0, True, False)))
    End Sub

    <Fact>
    Public Sub AFailedMailboxLeavesNoLogin()
        ' Makes the mailbox through the administration API alone, so the later User.Create meets
        ' an existing mailbox partway through.
        Using oMailbox As New CylaTia.Administration.Mailbox With {.Postoffice = "acme", .MailboxName = "jane"}
            oMailbox.AddMailbox()
        End Using
        Assert.Equal(18L, User.Create(Jane()))
        Assert.False(New CylaTia.Administration.Login().Exists("jane@acme"))
    End Sub

    <Fact>
    Public Sub PasswordPolicyRefusesWeakPasswords()
        ' Enables the policy with a minimum length of 8. "acme2026!" contains the postoffice name,
        ' and that rule's message token is written into sProblem.
        SetValue(AUTH_KEY, "Auth Policy Status", 1)
        SetValue(AUTH_KEY, "Minimum Password Length", 8)
        Dim sProblem As String = ""
        Assert.Equal(20L, User.Create(Jane("acme2026!"), sProblem))
        Assert.Contains("[ME_TXT-Notincludeyourpostofficename]", sProblem)
        ' "Jane1" is shorter than 8, and the same code 20 is returned when the problem text is not
        ' requested.
        Assert.Equal(20L, User.Create(Jane("Jane1")))
        Assert.Equal(0L, User.Create(Jane("Mosaic#2026")))
        ' ChangePassword applies the same policy and reports it as PasswordDoesNotSatisfyPolicy.
        Assert.Equal(User.LoginResult.PasswordDoesNotSatisfyPolicy, User.ChangePassword("jane", "acme", "", "short"))
        Assert.Equal(User.LoginResult.Success, User.ChangePassword("jane", "acme", "", "Longer#2026"))
    End Sub

    <Fact>
    Public Sub ChangePasswordReportsTheLastFailedCheck()
        Assert.Equal(User.LoginResult.PasswordContainsInvalidCharacters, User.ChangePassword("jane", "acme", "", "a" & vbCr & "b"))
        Assert.Equal(User.LoginResult.PasswordCannotBeBlank, User.ChangePassword("jane", "acme", "", ""))
        Assert.Equal(User.LoginResult.InvalidLoginName, User.ChangePassword("", "acme", "", ""))
        Assert.Equal(User.LoginResult.InvalidPostoffice, User.ChangePassword("", "", "", ""))
    End Sub

    <Fact>
    Public Sub QuotaMustFitTheMaximum()
        ' The bound is inclusive at the postoffice's 500, and a quota of 0 is refused.
        Assert.True(User.ValidMailBoxQuota(500, "acme"))
        Assert.False(User.ValidMailBoxQuota(501, "acme"))
        Assert.False(User.ValidMailBoxQuota(0, "acme"))
        ' No maximum anywhere reads as -1: any size passes.
        Assert.True(User.ValidMailBoxQuota(100000, "other"))
    End Sub

End Class

''' <summary>Job 12: address and name validation.</summary>
Public Class AddressValidationTests

    <Fact>
    Public Sub ChecksNamesAndAddresses()
        ' Mailbox names refuse '@' and the empty string, but allow '.'.
        Assert.True(MailAddress.ValidMailBoxName("jane.doe"))
        Assert.False(MailAddress.ValidMailBoxName("jane@acme"))
        Assert.False(MailAddress.ValidMailBoxName(""))
        ' Aliases refuse spaces and a length of 201 characters.
        Assert.True(MailAddress.ValidMailAlias("Jane.Doe"))
        Assert.False(MailAddress.ValidMailAlias("Jane Doe"))
        Assert.False(MailAddress.ValidMailAlias(New String("a"c, 201)))
        ' An SMTP address needs an '@' and is refused when wrapped in angle brackets.
        Assert.True(MailAddress.ValidSMTPAddress("jane@acme.com"))
        Assert.False(MailAddress.ValidSMTPAddress("jane.acme.com"))
        Assert.False(MailAddress.ValidSMTPAddress("<jane@acme.com>"))
        ' Lists separate addresses with ';' and allow a following space. Commas and empty items
        ' are refused.
        Assert.True(MailAddress.ValidSMTPAddressList("jane@acme.com; john@acme.com"))
        Assert.False(MailAddress.ValidSMTPAddressList("jane@acme.com, john@acme.com"))
        Assert.False(MailAddress.ValidSMTPAddressList("jane@acme.com;;"))

        Dim u As New Utilities
        ' ValidMailEmailAddress treats an empty string as valid but refuses a missing '@', a
        ' space, or a 200-character domain.
        Assert.True(u.ValidMailEmailAddress(""))
        Assert.True(u.ValidMailEmailAddress("jane@acme.com"))
        Assert.False(u.ValidMailEmailAddress("jane"))
        Assert.False(u.ValidMailEmailAddress("jane doe@acme.com"))
        Assert.False(u.ValidMailEmailAddress("jane@" & New String("a"c, 200)))
        ' Display names refuse angle brackets and the empty string.
        Assert.True(u.ValidMailDisplayName("Jane Doe"))
        Assert.False(u.ValidMailDisplayName("Jane <Doe>"))
        Assert.False(u.ValidMailDisplayName(""))
    End Sub

End Class

''' <summary>Job 13: directory entries, the part before the native directory calls.</summary>
Public Class DirectoryTests
    Inherits TestEnvironment

    <Fact>
    Public Sub FilterTableKeepsMatchingRows()
        ' Rows as a page adds them, and rows accepted as a data adapter leaves them.
        For Each bAccepted As Boolean In {False, True}
            Dim DT As New Data.DataTable
            DT.Columns.Add("FullName")
            For Each sName As String In {"Smith", "Jones", "Smythe", "Brown", Nothing}
                DT.Rows.Add(sName)
            Next
            ' AcceptChanges turns the rows from Added into Unchanged. In ADO.NET, Rows.Count still
            ' counts Unchanged rows that are marked Deleted, so the same counts must hold for both
            ' row states.
            If bAccepted Then DT.AcceptChanges()
            Dim d As New Directory
            ' An empty pattern keeps all five rows, including the one added as Nothing.
            d.FilterTable(DT, "")
            Assert.Equal(5, DT.Rows.Count)
            d.FilterTable(DT, "Sm*")
            ' "Sm*" keeps the names starting with "Sm", and the null row, stored as DBNull, stays
            ' as well.
            Assert.Equal({"Smith", "Smythe", ""}, DT.Rows.Cast(Of Data.DataRow).Select(Function(r) If(TypeOf r(0) Is DBNull, "", CStr(r(0)))).ToArray())
            d.FilterTable(DT, "X*")
            ' With "X*" only the null row survives, so a null FullName is never filtered out.
            Assert.Equal(1, DT.Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub DirSizeAddsEveryFileBelow()
        IO.Directory.CreateDirectory(Root & "/size/sub/deeper")
        IO.File.WriteAllBytes(Root & "/size/a.bin", New Byte(99) {})
        IO.File.WriteAllBytes(Root & "/size/sub/b.bin", New Byte(19) {})
        IO.File.WriteAllBytes(Root & "/size/sub/deeper/c.bin", New Byte(2) {})
        ' The arrays hold 100, 20 and 3 bytes, and the nested files are summed to 123. A directory
        ' that does not exist gives 0 rather than an exception.
        Assert.Equal(123L, modDirectory.DirSize(New IO.DirectoryInfo(Root & "/size")))
        Assert.Equal(0L, modDirectory.DirSize(New IO.DirectoryInfo(Root & "/nosuch")))
    End Sub

End Class
