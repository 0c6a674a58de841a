' Creates and removes mailboxes, changes login passwords, checks a quota against the post office
' maximum and lists default SMTP addresses for a mailbox. Create validates the details and adds
' the login, then the mailbox record, and removes the login again if the mailbox cannot be added.
' After that it applies provisioning defaults, optional address maps with directory entries, and
' the standard folders on disk. Create calls ValidMailBoxQuota for the license check. Create and
' ChangePassword share the same character check, policy check and mapping of error code 32769 to a
' policy failure.
Imports CylaTia.Utility
Imports CylaTia.Administration
Imports CylaTia.Enterprise.Administration
Imports CylaTia.Provision

Namespace CylaTia.Clients.WebAdmin

    Public Class User

        ''' <summary>
        ''' Values above 1 are specific failure reasons; ChangePassword also casts EditLogin's
        ''' numeric result straight into this enum, so 0 and 1 from that call become Failure and
        ''' Success.
        ''' </summary>
        Public Enum LoginResult
            Failure = 0
            Success = 1
            PasswordDoesNotSatisfyPolicy = 100
            LoginNotFound = 101
            PasswordContainsInvalidCharacters = 102
            PasswordCannotBeBlank = 103
            InvalidLoginName = 104
            InvalidPostoffice = 105
        End Enum

        ''' <summary>
        ''' Creates a mailbox using the specified properties
        ''' </summary>
        ''' <param name="Details">Details of the Mailbox</param>
        ''' <param name="sErrorInfo">If an error is encountered, this may contain additional information</param>
        Public Shared Function Create(ByVal Details As UserObject, Optional ByRef sErrorInfo As String = Nothing, Optional ByVal sLanguage As String = "") As Long

            Dim ERRCODE As Long
            ERRCODE = 0

            ' Checks run in a fixed order and each failure returns at once, before any login or
            ' mailbox is written, so the first failing check decides the error code.
            If MailAddress.ValidMailBoxName(Details.sMailbox) = False Then
                'Invalid Mailbox Name
                Return Errors.ERROR_NOUSERNAME
            End If

            If String.IsNullOrEmpty(Details.sPassword) Then
                'Invalid Password
                Return Errors.ERROR_NOPASSWORD
            End If

            If (String.IsNullOrEmpty(Details.DisplayName)) Then
                'If the display name hasn't been set, default the display name to the mailbox name
                Details.DisplayName = Details.sMailbox
            End If

            ' An unlimited quota is stored as -1, which skips the positive-size and license
            ' checks; otherwise the size must be positive and within the post office maximum
            ' checked by ValidMailBoxQuota.
            If Details.QuotaUnlimited = True Then
                Details.MailboxSize = -1
            Else
                If Details.MailboxSize <= 0 Then
                    'Invalid quota specified
                    Return Errors.ERROR_INVALIDMAILBOXQUOTA
                End If

                'Check this size against our license
                If User.ValidMailBoxQuota(Details.MailboxSize, Details.sAccount) = False Then
                    'quota exceeded
                    Return Errors.ERROR_INVALIDMAILBOXSIZE
                End If
            End If

            If Details.RedirectEnabled = True Then
                ' The redirect list is validated only when redirection is on; when it is off, the
                ' address string is not checked but is still converted and stored on the mailbox
                ' below.
                If MailAddress.ValidSMTPAddressList(Details.sRedirectAddress) = False Then
                    'Invalid Redirect Address
                    Return Errors.ERROR_INVALIDSMTPADDRESS
                End If
            End If

            If Details.EnforceQuota = True And Details.MailboxSize = 0 Then
                'Invalid quota specified
                Return Errors.ERROR_NOMAILBOXSIZE
            End If

            Using oLogin As New Administration.Login
                ' The login name is mailbox@account, e.g. "jane@acme"; an existing login with that
                ' name stops creation with ERROR_USEREXISTS before anything is changed.
                If oLogin.Exists(Details.sMailbox & "@" & Details.sAccount) = False Then
                    oLogin.Account = Details.sAccount
                    ' New logins start with zeroed attempt counters and timestamps.
                    oLogin.LastAttempt = 0
                    oLogin.LastSuccessfulLogin = 0
                    oLogin.LoginAttempts = 0
                    oLogin.Password = Details.sPassword
                    oLogin.Rights = Details.sRights
                    oLogin.Status = Details.lStatus
                    oLogin.UserName = Details.sMailbox & "@" & Details.sAccount

                    If Len(oLogin.UserName) > 0 Then
                        ' The character check comes before the policy check, so a password with
                        ' invalid characters reports that error even if it would also fail the
                        ' policy.
                        If Not Administration.Login.IsValidPassword(Details.sPassword, "UTF8") Then
                            'Password contains invalid characters
                            ERRCODE = Errors.ERROR_PASSWORDHASINVALIDCHARACTERS

                        ElseIf AdminOptions.PasswordPolicyStatus() Then
                            Dim passwordpolicyfailure As String = Utilities.PasswordPassesPolicy(Details.sPassword, Details.sAccount, Details.sMailbox, sLanguage)
                            If Not String.IsNullOrEmpty(passwordpolicyfailure) Then
                                'Password policy fail
                                If sErrorInfo IsNot Nothing Then sErrorInfo = passwordpolicyfailure
                                ERRCODE = Errors.ERROR_PASSWORDDOESNOTSATISFYPOLICY
                            End If
                        End If

                        ' The login is added only when both password checks left ERRCODE at 0.
                        If ERRCODE = 0 Then
                            If oLogin.AddLogin = 0 Then
                                'Failed to add mailbox login information
                                ERRCODE = Errors.ERROR_LOGINNOTCREATED
                                ' A last error code of 32769 from the login store is reported as a
                                ' policy failure instead of the generic ERROR_LOGINNOTCREATED.
                                If oLogin.GetLastErrorCode() = 32769 Then
                                    'password does not satisfy the configured policy
                                    ERRCODE = Errors.ERROR_PASSWORDDOESNOTSATISFYPOLICY
                                End If
                            Else
                                ERRCODE = 0
                                Using oMailbox As New Administration.Mailbox
                                    oMailbox.Postoffice = Details.sAccount
                                    oMailbox.MailboxName = Details.sMailbox

                                    ' Size gets the quota only when it is enforced, while Limit
                                    ' below always gets MailboxSize; with QuotaUnlimited both end
                                    ' up as -1.
                                    If Details.EnforceQuota Then
                                        oMailbox.Size = Details.MailboxSize
                                    Else
                                        oMailbox.Size = -1
                                    End If

                                    oMailbox.SetMailboxStringValue("DisplayName", Details.DisplayName)

                                    oMailbox.RedirectStatus = CLng(IIf(Details.RedirectEnabled, 1, 0))
                                    oMailbox.Limit = Details.MailboxSize
                                    oMailbox.Status = 1
                                    ' The redirect list is converted to the stored address-list
                                    ' format whether or not redirection is enabled.
                                    oMailbox.RedirectAddress = Utilities.ConvertToMESMTPAddressList(Details.sRedirectAddress)

                                    'Need to add this to the directory
                                    If oMailbox.AddMailbox() = 0 Then
                                        'Failed to add mailbox; the login added above goes with it
                                        ERRCODE = Errors.ERROR_MAILBOXCREATE
                                        oLogin.RemoveLogin()
                                    Else
                                        'Apply mailbox defaults
                                        Dim oProvision As New ProvisionCylaTia
                                        ' Defaults are applied only after both the login and the
                                        ' mailbox record exist.
                                        oProvision.ApplyMailboxDefaults(Details.sAccount, Details.sMailbox)

                                        'Add Address Maps
                                        If (Details.AddressMaps IsNot Nothing) Then
                                            ' Each new address map delivers to this target, e.g.
                                            ' "[SF:acme/jane]" for account acme and mailbox jane.
                                            Dim sDestInbox As String = "[SF:" & Details.sAccount & "/" & Details.sMailbox & "]"
                                            Using oAddress As New Administration.AddressMap
                                                For Each sMap As String In Details.AddressMaps
                                                    ' The same map object is reused on every iteration,
                                                    ' so all fields are reset before each lookup and no
                                                    ' value from the previous map carries over into it.
                                                    oAddress.Host = ""
                                                    oAddress.SetHost()
                                                    oAddress.Account = Details.sAccount
                                                    oAddress.DestinationAddress = ""
                                                    oAddress.Scope = ""
                                                    oAddress.SourceAddress = Utilities.ConvertToMESMTPAddress(sMap)
                                                    oAddress.Status = -1
                                                    ' A map is added only when GetAddressMap returns 0
                                                    ' for this source address; any other result skips
                                                    ' the address without changing ERRCODE.
                                                    If oAddress.GetAddressMap() = 0 Then
                                                        oAddress.Account = Details.sAccount
                                                        oAddress.DestinationAddress = sDestInbox
                                                        oAddress.Status = 1
                                                        ' One directory entry is created for each
                                                        ' successfully added map when AddToDirectory is set,
                                                        ' so a mailbox with two new maps gets two entries,
                                                        ' each with its own address.
                                                        If oAddress.AddAddressMap() = 1 Then
                                                            'Add To Address Book
                                                            If Details.AddToDirectory Then
                                                                Dim oDirectory As New Directory

                                                                oDirectory.Account = Details.sAccount
                                                                oDirectory.DisplayName = Details.DisplayName
                                                                oDirectory.DirectoryEntryID = ""
                                                                oDirectory.DirectoryLocatorID = ""
                                                                oDirectory.EntryType = 1

                                                                oDirectory.MailAddress = oAddress.SourceAddress
                                                                oDirectory.AddDirectory()
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End Using
                                        End If

                                        'Mailbox added successfully - now add the physical directories
                                        Dim FolderBase As String = Common.GetMailRoot() & "\" & oMailbox.Postoffice & "\MAILROOT\" & Details.sMailbox

                                        ' An error while creating folders is caught and not
                                        ' reported. The login and mailbox remain, and the function
                                        ' still returns 0. For "acme" and "jane" the folders go
                                        ' under the mail root at acme\MAILROOT\jane.
                                        Try
                                            'Add directories
                                            System.IO.Directory.CreateDirectory(FolderBase & "\Sent Items")

                                            System.IO.Directory.CreateDirectory(FolderBase & "\Drafts")

                                            System.IO.Directory.CreateDirectory(FolderBase & "\Deleted Items")

                                            System.IO.Directory.CreateDirectory(FolderBase & "\Junk E-mail")

                                            System.IO.Directory.CreateDirectory(FolderBase & "\Inbox")


                                        Catch ex As Exception
                                        End Try

                                    End If
                                End Using

                            End If

                        End If
                    Else
                        'Invalid Mailbox name
                        Return 20

                    End If
                Else
                    'A login by this name already exists
                    ERRCODE = Errors.ERROR_USEREXISTS
                    Return ERRCODE
                End If
            End Using

            ' Reaching here returns 0 on full success, or the code set by a password, login or
            ' mailbox failure.
            Return ERRCODE

        End Function

        ''' <summary>
        ''' Removes the specified mailbox from an account.
        ''' </summary>
        Public Shared Function Remove(ByVal sMailboxLogin As String, ByVal sAccount As String) As Long
            ' Delegates entirely to ProvisionCylaTia.RemoveMailbox and returns its code unchanged.
            Return ProvisionCylaTia.RemoveMailbox(sMailboxLogin, sAccount)
        End Function


        ''' <summary>
        ''' Validates the new password and the names, then looks up the login and rewrites it
        ''' through EditLogin with the new password, passing the other login fields as they stand
        ''' after the lookup.
        ''' </summary>
        Public Shared Function ChangePassword(ByVal sMailbox As String, ByVal sAccount As String, _
                                              ByVal sOldPassword As String, ByVal sNewPassword As String, _
                                              Optional sConfirmPassword As String = Nothing) As LoginResult

            Dim FuncReturn As LoginResult = LoginResult.Success

            ' The character and policy checks run before the blank check; if the new password is
            ' blank, PasswordCannotBeBlank replaces whatever they set.
            If Not Administration.Login.IsValidPassword(sNewPassword, "UTF8") Then
                'Password contains invalid characters
                FuncReturn = LoginResult.PasswordContainsInvalidCharacters

            ElseIf AdminOptions.PasswordPolicyStatus() Then
                'Check to see if this password satisfies the policy
                Dim resultcode As Long = Utilities.ValidatePasswordPolicy(sNewPassword, sAccount, sMailbox, Nothing, Nothing)
                ' Any policy result other than Success maps to the single
                ' PasswordDoesNotSatisfyPolicy value, and the specific reason is dropped.
                If resultcode <> Utilities.PasswordPolicyResult.Success Then
                    FuncReturn = LoginResult.PasswordDoesNotSatisfyPolicy
                End If

            End If

            If String.IsNullOrEmpty(sNewPassword) Then
                FuncReturn = LoginResult.PasswordCannotBeBlank
            End If

            ' Each of these checks overwrites FuncReturn, so the last failing one wins: an empty
            ' mailbox and an empty account together return InvalidPostoffice.
            If String.IsNullOrEmpty(sMailbox) Then
                FuncReturn = LoginResult.InvalidLoginName
            End If

            If String.IsNullOrEmpty(sAccount) Then
                FuncReturn = LoginResult.InvalidPostoffice
            End If

            If FuncReturn = LoginResult.Success Then
                Dim oLogin As New Administration.Login

                oLogin.Account = sAccount
                oLogin.Password = sOldPassword
                ' The -1 and empty values form the lookup pattern for GetLogin; after the lookup,
                ' the fields as they then stand are passed back to EditLogin, with only the
                ' password replaced by sNewPassword.
                oLogin.LastAttempt = -1
                oLogin.LastSuccessfulLogin = -1
                oLogin.LoginAttempts = -1
                oLogin.Rights = ""
                oLogin.Status = -1
                oLogin.UserName = Administration.Mailbox.FullyQualifiedLoginID(sMailbox, sAccount)

                ' A GetLogin result other than 1 is reported as LoginNotFound.
                If oLogin.GetLogin = 1 Then
                    FuncReturn = CType(oLogin.EditLogin(oLogin.UserName, _
                                             oLogin.Status, _
                                             sNewPassword, _
                                             oLogin.Account, _
                                             oLogin.Description, _
                                             oLogin.LoginAttempts, _
                                             oLogin.LastAttempt, _
                                             oLogin.LastSuccessfulLogin, _
                                             oLogin.Rights), LoginResult)

                    ' As in Create, a last error code of 32769 after a failed edit is reported as
                    ' a policy failure.
                    If FuncReturn = LoginResult.Failure Then
                        If oLogin.GetLastErrorCode = 32769 Then
                            FuncReturn = LoginResult.PasswordDoesNotSatisfyPolicy
                        End If
                    End If
                Else
                    FuncReturn = LoginResult.LoginNotFound
                End If

            End If

            Return FuncReturn

        End Function


        ''' <summary>
        ''' A negative maximum from Features.MaxMailboxSize means no limit is checked and the result
        ''' is True. Otherwise the size must be above 0 and at most the maximum: with a maximum of
        ''' 500, a size of 500 passes, while 0 and 501 fail.
        ''' </summary>
        Public Shared Function ValidMailBoxQuota(ByVal MailBoxSize As Long, ByVal sPostoffice As String) As Boolean

            Dim FuncResult As Boolean = True
            'Integers are Signed in VB
            Dim iMaxQuota As Long
            Dim iQuotaValue As Long

            iMaxQuota = Features.MaxMailboxSize(sPostoffice)
            If iMaxQuota >= 0 Then
                Try
                    iQuotaValue = MailBoxSize
                Catch ex As Exception
                    iQuotaValue = 0
                End Try

                If iQuotaValue > 0 And iQuotaValue <= iMaxQuota Then
                    FuncResult = True
                Else
                    FuncResult = False
                End If

            End If

            Return FuncResult

        End Function

        ''' <summary>
        ''' Builds one "[SMTP:mailbox@domain]" string for every domain of the post office. For
        ''' example, "jane" with domains acme.test and acme.example gives two entries, and a post
        ''' office with no domains gives an empty array.
        ''' </summary>
        Public Shared Function GetDefaultEmailAddressSet(ByVal sDomainMailboxName As String, ByVal sPostoffice As String) As String()

            Dim ditems As New List(Of String)
            Dim docmd As New CylaTia.Administration.Domain

            docmd.AccountName = sPostoffice
            docmd.DomainName = ""
            docmd.Status = -1
            docmd.DomainRedirectionHosts = ""
            docmd.DomainRedirectionStatus = -1

            ' FindFirstDomain fills DomainName with a match; the loop then walks the rest with
            ' FindNextDomain until it returns something other than 1.
            If docmd.FindFirstDomain = 1 Then
                Do

                    ditems.Add("[SMTP:" & sDomainMailboxName & "@" & docmd.DomainName & "]")

                    ' The search fields are reset to the first call's values before each
                    ' FindNextDomain, because the previous match is left in DomainName.
                    docmd.AccountName = sPostoffice
                    docmd.DomainName = ""
                    docmd.Status = -1
                    docmd.DomainRedirectionHosts = ""
                    docmd.DomainRedirectionStatus = -1
                Loop Until docmd.FindNextDomain() <> 1

                docmd = Nothing
            End If

            Return ditems.ToArray

        End Function


    End Class

End Namespace
