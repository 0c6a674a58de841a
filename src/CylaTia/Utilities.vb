Imports CylaTia
Imports CylaTia.Administration
Imports CylaTia.Provision
Imports System.IO
Imports ARPDev.Core.Helper

Namespace CylaTia

    ''' <summary>
    ''' Groups shared and instance helpers for the web pages: form token checks, popup scripting,
    ''' path and date text, address-list formatting, validation of names and passwords, and zip
    ''' downloads. Instance members need a Utilities object, while shared members are called on the
    ''' type.
    ''' </summary>
    Public Class Utilities

        ''' <summary>
        ''' ValidMailDisplayName rejects any of these characters. ValidMailEmailAddress adds further
        ''' punctuation to the same set.
        ''' </summary>
        Const BAD_CHARS = "<>""" 'An invalid mail account name

        ''' <summary>
        ''' ValidatePasswordPolicy returns these codes. Each failing check overwrites the result, so
        ''' a password that breaks several rules reports only the code of the last failed check, in
        ''' the order the checks run.
        ''' </summary>
        Public Enum PasswordPolicyResult
            Failure = 0
            Success = 1
            Failed_MinimumLength = 2
            Failed_CannotBePassword = 3
            Failed_CannotBeTest = 4
            Failed_CannotBePass = 5
            Failed_CannotIncludeMailboxName = 6
            Failed_CannotIncludePostoffice = 7
            Failed_MustHaveMixedCase = 8
            Failed_MustContainNumber = 9
            Failed_MustContainLetter = 10
            Failed_MustContainSymbol = 11
        End Enum

        ''' <summary>
        ''' Writes the required field to forms in ME
        ''' </summary>
        ''' <param name="Response"></param>
        ''' <param name="ValidationToken"></param>
        ''' <remarks>Should be used in every form</remarks>
        Public Shared Sub WriteFormValidationField(ByRef Response As System.Web.HttpResponse, ByVal SessionId As String, ByVal ValidationToken As String)
            ' Writes the session id and validation token as the hidden fields ME_SID and
            ' ME_VALIDATIONTOKEN. FormValidationFailed and SessionTokenCheck read them back from
            ' the posted form or the query string.
            Response.Write("<input name=""ME_SID"" type=""hidden"" value=""" & SessionId & """/><input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""" & ValidationToken & """/>")
        End Sub

        Private Function _IsRequestValid(ByRef Request As System.Web.HttpRequest, ByVal SessionValidationToken As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' If Session Token check fails, this function kills the interface.
        ''' </summary>
        ''' <param name="Response"></param>
        ''' <param name="Request"></param>
        ''' <param name="SessionValidationToken"></param>
        ''' <remarks></remarks>
        Public Shared Sub SessionTokenCheck(ByRef Response As System.Web.HttpResponse, ByRef Request As System.Web.HttpRequest, ByVal SessionValidationToken As String)
            ' The form field is tried first. If it is missing or empty, Request(...) searches the
            ' combined collections, including the query string, so a GET link that carries the
            ' token in its URL can also pass.
            Dim sFormToken As String = Request.Form("ME_VALIDATIONTOKEN")
            If String.IsNullOrEmpty(sFormToken) Then sFormToken = Request("ME_VALIDATIONTOKEN")

            'Look for ME_VALIDATIONTOKEN in Form variables
            'If set then check against SESSION Validation token
            'If not set, then check against Request -- for the case of GET requests.

            If Not String.IsNullOrEmpty(sFormToken) AndAlso sFormToken = SessionValidationToken Then Exit Sub

            Response.Write("Invalid request. Please log in.")
            ' Response.End aborts the request, so code after this call in the calling page does
            ' not run.
            Response.End()
        End Sub

        ''' <summary>
        ''' Returns true if the request is not valid.
        ''' </summary>
        ''' <param name="Request"></param>
        ''' <param name="SessionID"></param>
        ''' <param name="SessionValidationToken"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FormValidationFailed(ByRef Request As System.Web.HttpRequest, ByVal SessionID As String, ByVal SessionValidationToken As String) As Boolean

            ' The result starts as failed. It becomes False only when a non-empty ME_SID equals
            ' SessionID; the token is then checked. A missing ME_SID leaves the result True
            ' without any comparison of the token.
            FormValidationFailed = True
            Dim sFormTokenSID As String = Request.Form("ME_SID")
            ' Uses the same fallback as SessionTokenCheck: the form value first, then any request
            ' collection.
            If String.IsNullOrEmpty(sFormTokenSID) Then sFormTokenSID = Request("ME_SID")

            If Not String.IsNullOrEmpty(sFormTokenSID) Then FormValidationFailed = sFormTokenSID <> SessionID

            Dim sFormToken As String = Request.Form("ME_VALIDATIONTOKEN")
            If String.IsNullOrEmpty(sFormToken) Then sFormToken = Request("ME_VALIDATIONTOKEN")

            If FormValidationFailed = False Then
                'The SID stored in sFormTokenSID is correct, 
                'Now we need to validate the SessionValidationToken
                'Look for ME_VALIDATIONTOKEN in Form variables
                'If set then check against SESSION Validation token
                'If not set, then check against Request -- for the case of GET requests.

                If Not String.IsNullOrEmpty(sFormToken) Then
                    FormValidationFailed = sFormToken <> SessionValidationToken
                Else
                    'The ME_VALIDATIONTOKEN is not available, so the request fails.
                    FormValidationFailed = True
                End If

            End If

            ' Only failures are logged. The raw URL is included so the rejected page and its query
            ' can be traced.
            If FormValidationFailed Then

                LogErrorString("FormValidationFailed (WebAdmin): " & Request.RawUrl, "CylaTia")

            End If

        End Function

        Public Shared Function IsInternetExplorer(ByRef Request As System.Web.HttpRequest) As Boolean
            ' Both sides are upper-cased, so the case of the browser name does not matter. The
            ' short name "IE" and any name containing "INTERNETEXPLORER" both count.
            Return UCase(Request.Browser.Browser) = "IE" Or UCase(Request.Browser.Browser).Contains("INTERNETEXPLORER")
        End Function

        ''' <summary>
        ''' Emits a script that closes the current popup. For Internet Explorer it first sets
        ''' window.returnValue to true, the value a modal dialog hands back to its caller. Other
        ''' browsers call the opener's RefreshList function if that function exists.
        ''' </summary>
        Public Shared Sub RefreshAndClose(ByRef Response As System.Web.HttpResponse, ByRef Request As System.Web.HttpRequest)
            Response.Write("<script>")

            If IsInternetExplorer(Request) Then
                Response.Write("window.returnValue = true;")
            Else
                Response.Write("if (window.opener.RefreshList) window.opener.RefreshList();")
            End If

            Response.Write("window.close();")
            Response.Write("</script>")
        End Sub

        Public Function File_GetFilename(ByRef FullPath As String) As String
            Dim pos As Short

            ' An empty path or Nothing returns "", because Len of Nothing is 0.
            If Len(FullPath) = 0 Then
                File_GetFilename = ""
                Exit Function
            End If

            Dim Parts() As String
            ' Takes the text after the last backslash, so "C:\mail\in\a.txt" yields "a.txt". A
            ' path ending in a backslash yields "". A path with no backslash is returned whole,
            ' and forward slashes are not treated as separators.
            Parts = Split(FullPath, "\")

            'Find the last element in the split array
            pos = UBound(Parts)

            File_GetFilename = Parts(pos)
        End Function

        Public Function GetAccountFromHostName(ByVal sHostName As String) As String
            'This function returns the webmail account corresponding to the supplied host name

            Dim l As Long
            ' A registry value of 0 returns the trimmed host name directly. Any other value looks
            ' the name up as a domain first.
            Dim lHostResolutionMode As Long = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail", "Host Resolution Mode", 0, "")
            ' Drops everything up to and including the first dot, so "mail.example.com" becomes
            ' "example.com". A name without a dot is kept whole.
            l = InStr(1, sHostName, ".", vbTextCompare)
            If l > 0 Then
                sHostName = Mid(sHostName, l + 1)
            End If

            If lHostResolutionMode = 0 Then 'Don't use DNS host resolution
                Return sHostName
            Else
                'Use DNS Host resolution; check to see if this is a known domain; if not, use the hostname.
                Dim oDomain As New Administration.Domain
                ' The Domain object gets blank fields, status 1 and redirection status -1 before
                ' GetDomain. When GetDomain succeeds, its AccountName is returned; otherwise the
                ' trimmed host name is.
                oDomain.AccountName = ""
                oDomain.DomainName = sHostName
                oDomain.DomainRedirectionStatus = -1
                oDomain.DomainRedirectionHosts = ""
                oDomain.Host = ""
                oDomain.Status = 1
                If oDomain.GetDomain Then
                    Return oDomain.AccountName
                Else
                    Return sHostName
                End If
            End If

        End Function

        Public Function File_GetFilePathOnly(ByRef FullPath As String) As String
            Dim Lo, Hi, idx As Short
            Dim Out As String = ""

            Dim Parts() As String
            Parts = Split(FullPath, "\")

            'Find the limits of the array
            Lo = LBound(Parts)
            ' Every part except the last is rejoined with a trailing backslash, so "C:\mail\a.txt"
            ' gives "C:\mail\". With no backslash, Hi is -1, which is below LBound, so the result
            ' is "".
            Hi = UBound(Parts) - 1

            If Hi >= LBound(Parts) Then
                For idx = Lo To Hi
                    Out &= Parts(idx) & "\"
                Next
            End If

            File_GetFilePathOnly = Out

        End Function

        Public Function Date_GetWeekday(ByVal InDate As Date) As String
            ' The weekday is numbered from Sunday both by Weekday and here, so a Monday (2) gives
            ' the abbreviated name "Mon". Names follow the current culture.
            Date_GetWeekday = WeekdayName(Weekday(InDate), True, FirstDayOfWeek.Sunday)
        End Function

        Public Function Date_GetMonth(ByVal InDate As Date) As String
            Date_GetMonth = MonthName(Month(InDate), True)
        End Function

        Public Function Date_FormatMailTime(ByRef CurrentDateTime As Date) As String
            ' Produces text shaped like "Ddd, D Mmm YYYY HH:mm:ss +0000". The day has no leading
            ' zero. The offset is fixed at +0000 and the value is not converted, so the time given
            ' is presented as UTC.
            Return Date_GetWeekday(CurrentDateTime) & ", " & _
                Day(CurrentDateTime) & " " & Date_GetMonth(CurrentDateTime) & " " & _
                Year(CurrentDateTime) & " " & Format(CurrentDateTime, "HH:mm:ss") & " +0000"
        End Function

        ''' <summary>
        ''' Removes every less-than character; quotes, ampersands and other characters pass through
        ''' unchanged. A Nothing input throws, because Replace is called on the instance.
        ''' </summary>
        Public Shared Function SafeWebString(ByVal sIn As String) As String
            'Checking for script start in HTML to avoid scripting attacks
            SafeWebString = sIn.Replace("<", "")
        End Function

        Public Function EscapeJS(ByRef InString As String) As String
            ' Prefixes only single quotes with a backslash, for text placed inside single-quoted
            ' JavaScript strings. Backslashes and double quotes are left as they are.
            EscapeJS = Replace(InString, "'", "\'")
        End Function

        Public Function GetFieldCount(ByRef InString As String, ByRef FieldDelimiter As String) As Integer
            Dim Fields, pos As Integer

            pos = 0
            Do
                ' Counts delimiter occurrences plus one, capped at 50. "a;b;c" gives 3, an empty
                ' string gives 1, and a string with 60 delimiters still gives 50.
                pos = InStr(pos + 1, InString, FieldDelimiter)
                Fields = Fields + 1
            Loop While pos > 0 And Fields < 50
            GetFieldCount = Fields
        End Function

        Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Double) As String
            Dim List() As String
            On Error Resume Next
            List = Split(ItemList, Delimiter)
            ' ItemNumber is 1-based. Because of On Error Resume Next, an out-of-range index ends
            ' the function returning Nothing instead of raising an error.
            Return List(ItemNumber - 1)
        End Function

        Public Function SelectListItem(ByVal CurrentItem As Object, ByVal ListItem As Object) As String
            ' Returns the attribute word SELECTED when both values convert to the same string,
            ' which marks the current option in a drop-down. CStr of Nothing is "".
            If CStr(CurrentItem) = CStr(ListItem) Then
                SelectListItem = "SELECTED"
            Else
                SelectListItem = ""
            End If
        End Function

        Public Function FormatAddressListToHTML(ByRef AddressList As String) As String
            Dim lCount As Integer
            Dim AddressItem, AddressName, AddressEmail As String
            Dim AddressListHTML As String
            Dim sDelim As String

            AddressListHTML = ""

            ' A comma that follows a closing angle bracket becomes a semicolon, so comma-separated
            ' bracketed addresses split like semicolon-separated ones. Other commas, such as those
            ' inside quoted names, stay. AddressList is ByRef, so the caller's string is changed
            ' too.
            AddressList = Replace(AddressList, ">,", ">;")

            ' The bound comes from GetFieldCount, so at most 50 entries are rendered.
            For lCount = 1 To GetFieldCount(AddressList, ";")

                sDelim = ";"
                AddressItem = GetListItem(AddressList, sDelim, lCount)
                ' An item that contains a double quote is read as a quoted name followed by "
                ' <address>". For example, '"Ann" <a@b>' gives the name '"Ann"' with its quotes
                ' kept, and the address 'a@b' once the last character is dropped. Any other item
                ' has its angle brackets removed and serves as both name and address.
                If InStr(1, AddressItem, Chr(34)) Then
                    sDelim = " <"
                    AddressName = GetListItem(AddressItem, sDelim, 1)
                    sDelim = " <"
                    AddressEmail = GetListItem(AddressItem, sDelim, 2)
                    If Len(AddressEmail) > 0 Then
                        AddressEmail = Left(AddressEmail, Len(AddressEmail) - 1)
                    End If
                Else
                    AddressName = Replace(Replace(AddressItem, "<", ""), ">", "")
                    AddressEmail = Replace(Replace(AddressItem, "<", ""), ">", "")
                End If
                ' Both parts are HTML-encoded before going into the A element's title and text.
                ' Entries are joined with ", ".
                AddressEmail = System.Web.HttpUtility.HtmlEncode(AddressEmail)
                AddressName = System.Web.HttpUtility.HtmlEncode(AddressName)
                If Len(AddressListHTML) = 0 Then
                    AddressListHTML = "<A TITLE=""" & AddressEmail & """>" & AddressName & "</A>"
                Else
                    AddressListHTML = AddressListHTML & ", <A TITLE=""" & AddressEmail & """>" & AddressName & "</A>"
                End If
            Next
            FormatAddressListToHTML = AddressListHTML

        End Function

        Public Function GetSubString(ByVal SourceString As String, ByVal StartString As String, ByVal EndString As String) As String
            Dim nStart, nEnd As Integer

            ' The start marker is matched case-insensitively. The end marker is searched only
            ' after the start marker, using the default comparison.
            nStart = InStr(1, SourceString, StartString, vbTextCompare)
            nEnd = InStr(nStart + Len(StartString), SourceString, EndString)

            If nStart > 0 And nEnd > 0 Then
                ' Returns the text between the two markers. ("id=5&x", "id=", "&") gives nStart 1,
                ' so the body starts at 4; nEnd is 5, so Mid takes 1 character, "5". If either
                ' marker is missing, the result is "".
                Return Mid(SourceString, nStart + Len(StartString), nEnd - (nStart + Len(StartString)))
            Else
                Return ""
            End If
        End Function

        Public Sub CloseDialog(ByRef oResponse As System.Web.HttpResponse)
            oResponse.Write("<html><body onload='self.close();'></body></html>")
            ' Ending the response right after the closing page means nothing else the caller
            ' writes reaches the browser.
            oResponse.End()
        End Sub

        Public Sub Control_SetFocus(ByRef oPage As System.Web.UI.Page, ByRef oControl As System.Web.UI.Control)
            Dim oHTML As New System.Text.StringBuilder

            oHTML.Append("<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf)
            oHTML.Append("<!--" & vbCrLf)
            oHTML.Append("function SetFocus()" & vbCrLf)
            oHTML.Append("{" & vbCrLf)
            ' The script looks the control up by its rendered ClientID. It runs half a second
            ' after startup, and its try/catch ignores controls that cannot take focus.
            oHTML.Append("" & vbTab & "var control = document.getElementById('" & oControl.ClientID & "');" & vbCrLf)
            oHTML.Append("" & vbTab & "if ( control != null )" & vbCrLf)
            oHTML.Append("" & vbTab & "{" & vbCrLf)
            oHTML.Append("" & vbTab & vbTab & "try {" & vbCrLf)
            oHTML.Append("" & vbTab & vbTab & vbTab & "control.focus();" & vbCrLf)
            oHTML.Append("" & vbTab & vbTab & "}" & vbCrLf)
            oHTML.Append("" & vbTab & vbTab & "catch (e) {}" & vbCrLf)
            oHTML.Append("" & vbTab & "}" & vbCrLf)
            oHTML.Append("}" & vbCrLf)
            oHTML.Append("setTimeout(SetFocus,500);" & vbCrLf)
            oHTML.Append("// -->" & vbCrLf)
            oHTML.Append("</script>")

            ' Registers the script under the fixed key "SetFocus". A second call on the same page
            ' with the same key does not replace the first script, so only the first control gets
            ' focus.
            oPage.RegisterStartupScript("SetFocus", oHTML.ToString)

            oHTML = Nothing
        End Sub

        Public Function GetIndentSpaces(ByVal IndentationLevel As Integer) As String
            Dim l As Integer

            GetIndentSpaces = ""
            For l = 1 To IndentationLevel
                GetIndentSpaces = GetIndentSpaces & "&nbsp;&nbsp;&nbsp;"
            Next
            ' Builds three &nbsp; entities per level, then decodes them into real non-breaking
            ' space characters. Level 2 gives six; zero or a negative level gives "".
            Return System.Web.HttpUtility.HtmlDecode(GetIndentSpaces)
        End Function

        Public Function ValidMailEmailAddress(ByVal EMailAddress As String) As Boolean
            Dim cLoop As Long

            If Len(EMailAddress) = 0 Then
                ' An empty address counts as valid here, so callers that need a value must test
                ' for emptiness themselves.
                ValidMailEmailAddress = True
                Exit Function
            End If

            'Being a valid E-Mail address, both the account name and the domain name 
            'must be at least one character long.

            'Check for overly long addresses. Try and be fairly liberal about the length.
            'MAX_PATH being 128 chars seems a little short for such an important field.
            If (Len(EMailAddress) > 200) Then
                ValidMailEmailAddress = False
                Exit Function
            End If

            If Len(EMailAddress) > 0 Then
                ' Requires an @ at position 2 or later, so at least one character comes before it,
                ' and rejects a trailing @. A second @ is not rejected by this test.
                If InStr(2, EMailAddress, "@") = 0 Or Right(EMailAddress, 1) = "@" Then
                    ValidMailEmailAddress = False
                    Exit Function
                End If

                For cLoop = 1 To Len(EMailAddress)
                    ' Each character is checked against BAD_CHARS plus ; : [ ] , % / \ | { } and
                    ' space. For example, "a b@c" fails on the space.
                    If InStr(1, BAD_CHARS & ";:[],%/\|{} ", Mid(EMailAddress, cLoop, 1)) > 0 Then
                        ValidMailEmailAddress = False
                        Exit Function
                    End If
                Next
            End If
            ValidMailEmailAddress = True
        End Function

        Public Function ValidMailDisplayName(ByVal AliasName As String) As Boolean
            Dim cLoop As Long

            'Check for overly long names. Try and be fairly liberal about the length.
            'MAX_PATH being 128 chars seems a little short for such an important field.
            If Len(AliasName) <= 0 Or Len(AliasName) > 200 Then
                ValidMailDisplayName = False
                Exit Function
            End If

            For cLoop = 1 To Len(AliasName)
                If InStr(1, BAD_CHARS, Mid(AliasName, cLoop, 1)) > 0 Then
                    ValidMailDisplayName = False
                    Exit Function
                End If
            Next
            ValidMailDisplayName = True
        End Function

        Public Function Time_GetHour(ByVal sTime As String) As String
            Dim s() As String = Split(sTime, ":")
            ' Returns the text before the first colon only when a colon exists: "09:30" gives "09"
            ' and "0930" gives "". The part is not checked to be numeric.
            If s.Length > 1 Then Return s(0)
            Return ""
        End Function

        Public Function Time_GetMinute(ByVal sTime As String) As String
            Dim s() As String = Split(sTime, ":")
            ' For "09:30:15" this returns "30"; any seconds are ignored.
            If s.Length > 1 Then Return s(1)
            Return ""
        End Function

        Public Function FileExists(ByVal sFullPath As String) As Boolean
            Dim oFile As New FileInfo(sFullPath)
            ' Exists is False for a directory or an inaccessible path rather than throwing. The
            ' FileInfo constructor can still throw for an empty path or one with invalid
            ' characters.
            Return oFile.Exists
        End Function

        Public Function InstrCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long
            ' An empty search string exits with the default 0. Otherwise the split count minus one
            ' gives the non-overlapping occurrences: "a,b,,c" with "," gives 3.
            If Len(StringToFind) = 0 Then Exit Function

            Return UBound(Split(StringToSearch, StringToFind))
        End Function

        ''' <summary>
        ''' Every check runs whatever the earlier results. Each failure appends a localised list
        ''' item to sProblem when sProblem is not Nothing, and overwrites the return value with its
        ''' own code. The result is Success only if every check passes.
        ''' </summary>
        Public Shared Function ValidatePasswordPolicy(ByVal sPassword As String, ByVal sPostoffice As String, ByVal sMailbox As String, Optional ByRef sProblem As String = Nothing, Optional ByVal sLang As String = Nothing) As Long
            Dim iMixedCase As Integer
            Dim bLower, bUpper As Boolean
            Dim l, c, foundsymbol, iMiminumLength As Integer
            Dim hasletter, hasnumber, hassymbol, foundletter, foundnumber As Integer

            ValidatePasswordPolicy = PasswordPolicyResult.Success

            ' The length check applies only when the minimum is positive. The mixed-case, number,
            ' letter and symbol checks each apply only when their setting equals 1.
            iMiminumLength = AdminOptions.GetPasswordPolicy_MiminumLength()
            iMixedCase = AdminOptions.GetPasswordPolicy_MixedCase()
            hasnumber = AdminOptions.GetPasswordPolicy_HasNumeric()
            hasletter = AdminOptions.GetPasswordPolicy_HasLetter()
            hassymbol = AdminOptions.GetPasswordPolicy_HasSymbol()

            Dim sLanguage As String = "en"
            If Not String.IsNullOrEmpty(sLang) Then sLanguage = sLang
            ' Messages come from a token map file in the registry's application directory, chosen
            ' by language code, with "en" used when sLang is empty. A new LanguageTokens is built
            ' on every call.
            Dim tm As New LanguageTokens(RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") & "\Webmail-Mondo.net-tokens-" & sLanguage & ".map", False)

            'Confirm this password is strong enough
            If iMiminumLength > 0 Then
                If Len(sPassword) < iMiminumLength Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Beatleast]", True) & " " & iMiminumLength & " " & tm.GetTokenValue("[ME_TXT-Characterslong]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_MinimumLength
                End If
            End If

            'Confirm this password is not password and other checks.
            If LCase(sPassword) = "password" Then
                If sProblem IsNot Nothing Then
                    sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Notbetheword'password']", True) & "</li>"
                End If
                ValidatePasswordPolicy = PasswordPolicyResult.Failed_CannotBePassword
            End If
            If LCase(sPassword) = "test" Then
                If sProblem IsNot Nothing Then
                    sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Notbetheword'test']", True) & "</li>"
                End If
                ValidatePasswordPolicy = PasswordPolicyResult.Failed_CannotBeTest
            End If
            If LCase(sPassword) = "pass" Then
                If sProblem IsNot Nothing Then
                    sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Notbetheword'pass']", True) & "</li>"
                End If
                ValidatePasswordPolicy = PasswordPolicyResult.Failed_CannotBePass
            End If

            If Len(sMailbox) > 0 Then
                'Only one of an Mailbox OR Postoffice need to be provided
                If InStr(1, sPassword, sMailbox, vbTextCompare) >= 1 Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Notincludeyourmailboxname]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_CannotIncludeMailboxName
                End If
            End If

            If Len(sPostoffice) > 0 Then
                'Only one of an Mailbox OR Postoffice need to be provided
                If InStr(1, sPassword, sPostoffice, vbTextCompare) >= 1 Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Notincludeyourpostofficename]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_CannotIncludePostoffice
                End If
            End If

            'Mixed Case Check
            For l = 1 To Len(sPassword)
                ' Sorts each character by its Asc code: 97–122 lowercase, 65–90 uppercase, 48–57
                ' digit, and 33–47, 58–64, 91–96, 123–126 symbol. A code outside these ranges,
                ' such as a space, counts as none of them.
                c = Asc(Mid(sPassword, l, 1))
                If c >= 97 And c <= 122 Then
                    bLower = True
                    foundletter = 1
                ElseIf c >= 65 And c <= 90 Then
                    bUpper = True
                    foundletter = 1
                ElseIf c >= 48 And c <= 57 Then
                    foundnumber = 1
                ElseIf (c >= 33 And c <= 47) Or (c >= 58 And c <= 64) Or (c >= 91 And c <= 96) Or (c >= 123 And c <= 126) Then
                    foundsymbol = 1
                End If
            Next

            If iMixedCase = 1 Then
                ' Fails unless at least one lowercase and one uppercase letter were found.
                If Not bLower Or Not bUpper Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Havemixedcase]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_MustHaveMixedCase
                End If
            End If

            If hasnumber = 1 Then
                If foundnumber = 0 Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Haveatleastonenumber]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_MustContainNumber
                End If
            End If

            If hasletter = 1 Then
                If foundletter = 0 Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Haveatleastoneletter]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_MustContainLetter
                End If
            End If

            If hassymbol = 1 Then
                If foundsymbol = 0 Then
                    If sProblem IsNot Nothing Then
                        sProblem &= "<li>" & tm.GetTokenValue("[ME_TXT-Haveatleastonesymbol]", True) & "</li>"
                    End If
                    ValidatePasswordPolicy = PasswordPolicyResult.Failed_MustContainSymbol
                End If
            End If

        End Function

        Public Shared Function PasswordPassesPolicy(ByVal sPassword As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sLang As String) As String

            Dim sProblem As String = ""
            ' Starting sProblem at "" instead of Nothing is what makes ValidatePasswordPolicy
            ' append its messages. The result code is discarded, so an empty return means the
            ' password passed every check.
            ValidatePasswordPolicy(sPassword, sPostoffice, sMailbox, sProblem, sLang)
            Return sProblem

        End Function

        Public Shared Function ConvertFromMESMTPAddress(ByVal sMEAddress As String) As String

            'Converts a string like [SMTP:address] to the bare address

            Dim l As Integer

            If InStr(1, sMEAddress, "[SMTP:") > 0 Then
                l = InStr(1, sMEAddress, ":")
                ' Takes the text after the first colon and drops the final character, the closing
                ' bracket. "[SMTP:a@b]" gives l = 6 and Mid(s, 7, 3) = "a@b". The first colon
                ' anywhere in the string is used, even one that comes before the marker.
                ConvertFromMESMTPAddress = Mid(sMEAddress, l + 1, Len(sMEAddress) - (l + 1))
            Else
                ConvertFromMESMTPAddress = sMEAddress
            End If

        End Function

        Public Shared Function ConvertToMESMTPAddress(ByVal sMEAddress As String) As String

            ' Wraps the address unless it already starts with the marker. An empty input becomes
            ' "[SMTP:]".
            If Left(sMEAddress, 6) <> "[SMTP:" Then
                Return "[SMTP:" & sMEAddress & "]"
            Else
                Return sMEAddress
            End If


        End Function

        Public Shared Function GetAddressItem(ByVal ItemList As String, ByVal Delimiter As String, ByVal ItemNumber As Integer) As String

            'Returns an item from an address list.
            Try
                Dim List() As String
                List = Split(ItemList, Delimiter)
                ' This is the same 1-based split lookup as GetListItem, but an out-of-range index
                ' is caught and returns "".
                Return List(ItemNumber - 1)
            Catch ex As Exception
                Return ""
            End Try

        End Function

        Public Shared Function GetAddressCount(ByVal InString As String, ByVal FieldDelimiter As String) As Integer
            Dim i, pos As Integer

            pos = 0
            Do
                pos = InStr(pos + 1, InString, FieldDelimiter)
                ' Counts like GetFieldCount, occurrences plus one capped at 50, so both list
                ' conversions handle at most 50 addresses.
                i = i + 1
            Loop While pos > 0 And i < 50
            GetAddressCount = i
        End Function

        Public Shared Function ConvertFromMESMTPAddressList(ByVal MEAddress As String) As String

            Dim l As Integer
            Dim s As String = ""
            Dim c As Integer = Utilities.GetAddressCount(MEAddress, ";")

            For i = 1 To c
                Dim sCurrentAddress As String = Utilities.GetAddressItem(MEAddress, ";", i)
                If InStr(1, sCurrentAddress, "[SMTP:") > 0 Then
                    l = InStr(1, sCurrentAddress, ":")
                    If Len(s) = 0 Then
                        ' Unwraps each marked item exactly as ConvertFromMESMTPAddress does and
                        ' rejoins the results with ";". Items without the marker are copied
                        ' unchanged.
                        s = Mid(sCurrentAddress, l + 1, Len(sCurrentAddress) - (l + 1))
                    Else
                        s = s & ";" & Mid(sCurrentAddress, l + 1, Len(sCurrentAddress) - (l + 1))
                    End If
                Else
                    If Len(s) = 0 Then
                        s = sCurrentAddress
                    Else
                        s = s & ";" & sCurrentAddress
                    End If
                End If
            Next
            ConvertFromMESMTPAddressList = s

        End Function

        Public Shared Function ConvertToMESMTPAddressList(ByVal MEAddress As String) As String

            Dim s As String = ""

            'For legacy support only.
            MEAddress = MEAddress.Replace("; ", ";")

            For i = 1 To Utilities.GetAddressCount(MEAddress, ";")
                Dim sCurrentAddress As String = Utilities.GetAddressItem(MEAddress, ";", i)
                ' Items that already start with the marker are kept; all others are wrapped.
                ' "a@b;[SMTP:c@d]" gives "[SMTP:a@b];[SMTP:c@d]". An empty input still yields one
                ' item, "[SMTP:]".
                If Left(sCurrentAddress, 6) <> "[SMTP:" Then
                    If Len(s) = 0 Then
                        s = "[SMTP:" & sCurrentAddress & "]"
                    Else
                        s = s & ";[SMTP:" & sCurrentAddress & "]"
                    End If
                Else
                    If Len(s) = 0 Then
                        s = sCurrentAddress
                    Else
                        s = s & ";" & sCurrentAddress
                    End If
                End If
            Next
            Return s

        End Function

        Public Shared Function IllegalParentPath(ByVal sPathElement As String, Optional ByRef Response As System.Web.HttpResponse = Nothing) As Boolean
            Dim bIllegalParentPath As Boolean = False
            ' An empty value or Nothing returns False. Any "..", even inside a name like "a..b",
            ' marks the element illegal. When a Response is given, an illegal element also writes
            ' a message and ends the request.
            If String.IsNullOrEmpty(sPathElement) Then Exit Function

            If sPathElement.Contains("..") Then
                bIllegalParentPath = True
                If Not Response Is Nothing Then
                    Response.Write("Invalid Path Supplied")
                    Response.End()
                End If
            End If

            Return bIllegalParentPath

        End Function

        Public Shared Function HasImageFileExtension(ByVal FileName As String) As Boolean

            Dim s As String = FileName.ToLower
            ' The name is lower-cased first, so "photo.JPG" matches. Only the extension is tested
            ' here; IsValidImage examines the file's content.
            HasImageFileExtension = s.EndsWith(".gif") Or s.EndsWith(".png") Or s.EndsWith(".jpg") Or s.EndsWith(".jpeg") Or s.EndsWith(".bmp")

        End Function

        Public Shared Function IsValidImage(ByVal filename As String) As Boolean
            Try
                ' Backslashes become the platform's directory separator before loading. Only
                ' OutOfMemoryException, which Image.FromFile raises for unreadable formats, is
                ' turned into False; other exceptions, such as a missing file, propagate.
                Dim img As System.Drawing.Image = Drawing.Image.FromFile(filename.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Catch ex As System.OutOfMemoryException
                'Image.FromFile throws an OutOfMemoryException
                'if the file does not have a valid image format or
                'GDI+ does not support the pixel format of the file.
                Return False
            End Try
            Return True
        End Function

        Public Shared Function WriteBufferAsZip(ByRef oResponse As System.Web.HttpResponse, ByVal sFileName As String, ByVal bBuffer() As Byte) As Boolean

            'Applicable for directory downloads.  Zip bin.zip, extract to bin as folder stucture is in the bin.zip.
            'Can also be used as a very small footprint to obfuscate the content.

            oResponse.ContentType = "application/zip"

            WriteBufferAsZip = False
            ' The content type is set before this test, so an empty buffer returns False with the
            ' response still marked as zip and no body. Otherwise DotNetZip stores the buffer as
            ' one entry named sFileName and streams the archive to the output. Any exception
            ' returns False, possibly after part of the archive was sent.
            If bBuffer.Length > 0 Then
                Try
                    Using zipFile As New Ionic.Zip.ZipFile
                        zipFile.AddEntry(sFileName, bBuffer)
                        zipFile.Save(oResponse.OutputStream)
                    End Using
                    WriteBufferAsZip = True
                Catch ex As Exception
                    WriteBufferAsZip = False
                End Try
            End If

        End Function

        Public Shared Function WriteFileAsZip(ByRef oResponse As System.Web.HttpResponse, ByVal sFileName As String) As Boolean

            'Applicable for directory downloads.  Zip bin.zip, extract to bin as folder stucture is in the bin.zip.
            'Can also be used as a very small footprint to obfuscate the content.

            oResponse.ContentType = "application/zip"
            WriteFileAsZip = False

            If System.IO.File.Exists(sFileName) Then
                Try
                    Using zipFile As New Ionic.Zip.ZipFile
                        ' An empty directory-in-archive argument places the file at the archive
                        ' root without its folder path. A missing file returns False without
                        ' writing a body.
                        zipFile.AddFile(sFileName, "")
                        zipFile.Save(oResponse.OutputStream)
                    End Using
                    WriteFileAsZip = True
                Catch ex As Exception
                    WriteFileAsZip = False
                End Try
            End If

        End Function

    End Class
End Namespace
