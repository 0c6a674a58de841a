' Turns numeric error codes into localized message strings. The constructor reads the application
' directory from the registry, picks a language token map file in it, and loads that file into a
' LanguageTokens object. GetError then looks up a shared "Error" label and a message for each code
' in that object, and joins them around a display number. The constructor must run before
' GetError, since every localized branch reads oLanguageTokens.
Namespace CylaTia
Public Class Errors
    'Purpose : To returns errors

    Private Prompt As Object

    ''' <summary>
    ''' Callers pass these as plain Long values. GetError has a Case for 1 through 18 and for 20
    ''' only, so ERROR_SUCCESS (0) and ERROR_PASSWORDHASINVALIDCHARACTERS (21) get the fixed
    ''' fallback text, and 19 is not assigned.
    ''' </summary>
    Public Const ERROR_SUCCESS As Long = 0
    Public Const ERROR_NOPASSWORD As Long = 1
    Public Const ERROR_NOUSERNAME As Long = 2
    Public Const ERROR_NOMAILBOXSIZE As Long = 3
    Public Const ERROR_USEREXISTS As Long = 4

    Public Const ERROR_NOREDIRECTADDRESS As Long = 5
    ''' <summary>
    ''' For this code GetError looks up the token about a system error stopping mailbox creation,
    ''' not the wording quoted here.
    ''' </summary>
    Public Const ERROR_LOGINNOTCREATED As Long = 6 ' "There was a problem creating your account. Please contact your administrator for help."

    Public Const ERROR_INVALIDSMTPADDRESS As Long = 7
    Public Const ERROR_INVALIDMAILBOXQUOTA As Long = 8
    Public Const ERROR_NOASSOCIATEDMAILBOX As Long = 9
    Public Const ERROR_INVALIDLISTNAME As Long = 10
    Public Const ERROR_INVALIDDOMAINNAME As Long = 11
    Public Const ERROR_INVALIDGROUPNAME As Long = 12
    Public Const ERROR_INVALIDMAILBOXNAME As Long = 13
    Public Const ERROR_INVALIDMAILBOXSIZE As Long = 14
    Public Const ERROR_DUPLICATEDOMAIN As Long = 15
    Public Const ERROR_INVALIDEXTERNAL As Long = 16
    Public Const ERROR_INVALIDMODERATOR As Long = 17
    Public Const ERROR_MAILBOXCREATE As Long = 18
    Public Const ERROR_PASSWORDDOESNOTSATISFYPOLICY As Long = 20
    Public Const ERROR_PASSWORDHASINVALIDCHARACTERS As Long = 21

    ''' <summary>
    ''' Set in the constructor and read by every localized branch of GetError. Because it is public,
    ''' a caller that replaces it changes the language of all later messages.
    ''' </summary>
    Public oLanguageTokens As LanguageTokens

    ''' <summary>
    ''' sProductName must not be Nothing, because its Length is read directly. The Optional default
    ''' of "" takes the branch that searches for a fallback file.
    ''' </summary>
    Public Sub New(ByVal sLanguageCode As String, Optional ByVal sProductName As String = "")
        Dim sLanguageFile As String
        Dim Registry As RegistryAccess = New RegistryAccess
        If sProductName.Length > 0 Then

            ' The file name follows the pattern "<Application
            ' Directory>\WebAdmin-<product>.net-tokens-<language>.map", so product "x" and
            ' language "en" give "...\WebAdmin-x.net-tokens-en.map". With a product name the path
            ' is used without checking that the file exists.
            sLanguageFile = Registry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\WebAdmin-" + sProductName + ".net-tokens-" + sLanguageCode + ".map"
        Else
            sLanguageFile = Registry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\WebAdmin-default.net-tokens-" + sLanguageCode + ".map"
            ' Without a product name the default map is tried first, then the enterprise map. If
            ' neither exists, the enterprise path is kept.
            If Not IO.File.Exists(sLanguageFile) Then
                sLanguageFile = Registry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\WebAdmin-enterprise.net-tokens-" + sLanguageCode + ".map"
                If Not IO.File.Exists(sLanguageFile) Then
                    'Problem! can't load language file!

                End If
            End If
        End If
        ' Receives the last path chosen above, even when no candidate file was found.
        oLanguageTokens = New LanguageTokens(sLanguageFile, False)

    End Sub

    ''' <summary>
    ''' Each localized result has the form "&lt;Error token&gt; (&lt;7000 + code&gt;): &lt;message
    ''' token&gt;". For example, ERROR_USEREXISTS (4) gives "... (7004): ..." with both parts taken
    ''' from oLanguageTokens.
    ''' </summary>
    Function GetError(ByVal Error_Number As Long) As String
        '////////////////////////////////////////////////////////////////////////
        'Purpose : The routine process the error information and returns a prompt string.
        '
        'Inputs:
        '    Error_Number : the erroe code.
        '
        'Outputs: string for errors.
        '////////////////////////////////////////////////////////////////////////

        Select Case Error_Number
            Case ERROR_NOPASSWORD
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAPassword.]", True)
            Case ERROR_NOUSERNAME
                ' Only the message token is localized. The list of forbidden characters is
                ' appended as a literal, so it reads the same in every language.
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidUsername.UsernamesCannotBeBlankOrContain ]", True) + " '<','>','*','?','&' or '#'."
            Case ERROR_NOMAILBOXSIZE
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAMailboxSizeIfLimitingIt.]", True)
            Case ERROR_USEREXISTS
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-LoginNameAlreadyExists.PleaseUseAnotherLoginName.]", True)
            Case ERROR_NOREDIRECTADDRESS
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-IfRedirectingYouNeedToSupplyAnEmailAddressToRedirectTo.]", True)

            Case ERROR_LOGINNOTCREATED
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-ASystemErrorOccurredAndTheMailboxWasUnableToBeCreated.PleaseContactYourSystemAdministrator.]", True)

            Case ERROR_PASSWORDDOESNOTSATISFYPOLICY
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-PasswordDoesNotSatisfyPolicy]", True)


            Case ERROR_INVALIDSMTPADDRESS
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-TheSMTPAddressYouSpecifiedWasInvalid.SMTPAddressesMustBeInTheFomatOfAlias@domain.]", True)
            ' Uses the same message token as ERROR_NOMAILBOXSIZE, so codes 3 and 8 differ only in
            ' the displayed number (7003 against 7008).
            Case ERROR_INVALIDMAILBOXQUOTA
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAMailboxSizeIfLimitingIt.]", True)
            Case ERROR_NOASSOCIATEDMAILBOX
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-ThisLoginHasNoAttachedMailbox.]", True)
            Case ERROR_INVALIDLISTNAME
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidNameForTheList.]", True)
            Case ERROR_INVALIDDOMAINNAME
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidDomainName.]", True)
            Case ERROR_INVALIDGROUPNAME
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidGroupName.]", True)

            Case ERROR_INVALIDMAILBOXNAME
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidMailboxName.]", True)

            Case ERROR_INVALIDMAILBOXSIZE
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAMailboxSizeWhichIsLessThanTheQuotaSpecifiedByYourAdministrator.]", True)
            Case ERROR_DUPLICATEDOMAIN
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-TheDomainYouSpecifiedIsAlreadyAvailableOnTheSystem.]", True)

            Case ERROR_INVALIDEXTERNAL
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidEmailAddressForTheDefaultExternalAddress.]", True)
            Case ERROR_INVALIDMODERATOR
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-YouMustEnterAValidModeratorForThisList.]", True)

            Case ERROR_MAILBOXCREATE
                GetError = oLanguageTokens.GetTokenValue("[ME_TXT-Error]", True) + " (" + CStr(7000 + Error_Number) + "): " + oLanguageTokens.GetTokenValue("[ME_TXT-FailedToCreateTheMailbox.]", True)

            Case Else
                ' Any code without a Case gets this fixed English text, including 0, 21 and values
                ' outside the constants. It bypasses oLanguageTokens and always shows 7000 rather
                ' than 7000 plus the code.
                GetError = "Error (7000): Unspecified Error."
        End Select
    End Function
End Class
End Namespace
