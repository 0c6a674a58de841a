' Turns a numeric error code into a message for the user that starts with "Error (N)", where N is
' 7000 plus the code. GetErrorMessage converts the incoming Object with CLng and matches it
' against the private constants 1 through 17. Any other value falls back to a generic 7000
' message. The module is Friend, so only code in the same assembly can call it.
Imports CylaTia.Administration

Namespace AdminErrors
Friend Module ErrorText
    Private Prompt As Object
    ''' <summary>
    ''' The codes run from 1 to 17 with no gaps. Each value must stay distinct, because Select Case
    ''' takes the first Case that matches and a duplicate value would never reach its own message.
    ''' </summary>
    Private Const ERROR_NOPASSWORD As Long = 1
    Private Const ERROR_NOUSERNAME As Long = 2
    Private Const ERROR_NOMAILBOXSIZE As Long = 3
    Private Const ERROR_USEREXISTS As Long = 4
    Private Const ERROR_NOREDIRECTADDRESS As Long = 5
    Private Const ERROR_LOGINNOTCREATED As Long = 6
    Private Const ERROR_INVALIDSMTPADDRESS As Long = 7
    Private Const ERROR_INVALIDMAILBOXQUOTA As Long = 8
    Private Const ERROR_NOASSOCIATEDMAILBOX As Long = 9
    Private Const ERROR_INVALIDLISTNAME As Long = 10
    Private Const ERROR_INVALIDDOMAINNAME As Long = 11
    Private Const ERROR_INVALIDGROUPNAME As Long = 12
    Private Const ERROR_INVALIDMAILBOXNAME As Long = 13
    Private Const ERROR_INVALIDMAILBOXSIZE As Long = 14
    Private Const ERROR_DUPLICATEDOMAIN As Long = 15
    Private Const ERROR_INVALIDEXTERNAL As Long = 16
    Private Const ERROR_INVALIDMODERATOR As Long = 17

    ''' <summary>
    ''' errorCode is an Object, so CLng must be able to convert it. A value it cannot convert raises
    ''' an error from CLng and never reaches Case Else.
    ''' </summary>
    Public Function GetErrorMessage(ByVal errorCode As Object) As String
        Select Case CLng(errorCode)
            Case ERROR_NOPASSWORD
                ' Because + binds tighter than &, the code is added to 7000 before the text is
                ' joined. For a numeric code of 4, the message begins "Error (7004)". Every branch
                ' builds its number this same way from the original errorCode.
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a password."
            Case ERROR_NOUSERNAME
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid username. Usernames cannot be blank or contain '<','>','*','?','&' or '#'."
            Case ERROR_NOMAILBOXSIZE
                GetErrorMessage = "Error (" & 7000 + errorCode & "): If selecting by mailbox size, you need to enter a limit."
            Case ERROR_USEREXISTS
                GetErrorMessage = "Error (" & 7000 + errorCode & "): Login name already exists. Use another login name."
            Case ERROR_NOREDIRECTADDRESS
                GetErrorMessage = "Error (" & 7000 + errorCode & "): If redirecting you need to supply an email address to redirect to."
            Case ERROR_LOGINNOTCREATED
                GetErrorMessage = "Error (" & 7000 + errorCode & "): A system error occurred and the mailbox was unable to be created. Please contact your system administrator."
            Case ERROR_INVALIDSMTPADDRESS
                GetErrorMessage = "Error (" & 7000 + errorCode & "): The SMTP Address you specified was invalid. SMTP Addresses must be in the fomat of Alias@domain."
            Case ERROR_INVALIDMAILBOXQUOTA
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a mailbox size if limiting it."
            Case ERROR_NOASSOCIATEDMAILBOX
                GetErrorMessage = "Error (" & 7000 + errorCode & "): This login has no attached mailbox."
            Case ERROR_INVALIDLISTNAME
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid name for the list."
            Case ERROR_INVALIDDOMAINNAME
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid domain name."
            Case ERROR_INVALIDGROUPNAME
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid group name."
            Case ERROR_INVALIDMAILBOXNAME
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid mailbox name."
            Case ERROR_INVALIDMAILBOXSIZE
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter enter a mailbox size which is less than the quota specified by your administrator."
            Case ERROR_DUPLICATEDOMAIN
                GetErrorMessage = "Error (" & 7000 + errorCode & "): The domain you specified is already available on the system."
            Case ERROR_INVALIDEXTERNAL
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid email address for the default external address."
            Case ERROR_INVALIDMODERATOR
                GetErrorMessage = "Error (" & 7000 + errorCode & "): You must enter a valid moderator for this list."
            ' Case Else catches 0, negative values and anything above 17. Its text carries a fixed
            ' 7000 rather than 7000 plus the code, so the code that was passed in does not appear
            ' in the message.
            Case Else
                GetErrorMessage = "Error (7000): Unspecified Error."
        End Select
    End Function

End Module
End Namespace
