''' <summary>Job 21: string, path, date and address-list helpers.</summary>
Public Class StringHelpersTests
    Inherits TestEnvironment

    <Fact>
    Public Sub SplitsPathsListsAndText()
        Dim u As New Utilities
        ' Returns the text after the last backslash, or the whole string when there is none.
        Assert.Equal("c.txt", u.File_GetFilename("C:\a\b\c.txt"))
        Assert.Equal("c.txt", u.File_GetFilename("c.txt"))
        ' The path keeps its trailing backslash, down to "C:\".
        Assert.Equal("C:\a\b\", u.File_GetFilePathOnly("C:\a\b\c.txt"))
        Assert.Equal("C:\", u.File_GetFilePathOnly("C:\c.txt"))
        Assert.Equal("b>", Utilities.SafeWebString("<b>"))
        ' EscapeJS backslash-escapes the single quote, where EncodeJSSafeString uses an entity.
        Assert.Equal("it\'s", u.EscapeJS("it's"))
        Assert.Equal(3, u.GetFieldCount("a;b;c", ";"))
        Assert.Equal("b", u.GetListItem("a;b;c", ";", 2))
        Assert.Null(u.GetListItem("a;b;c", ";", 4))
        Assert.Equal("SELECTED", u.SelectListItem(1, "1"))
        Assert.Equal("", u.SelectListItem(1, "2"))
        ' The start marker is matched without regard to case. The result runs up to the end
        ' marker, or is "" when the markers are not found.
        Assert.Equal("X", u.GetSubString("Subject: [X] hi", "subject: [", "]"))
        Assert.Equal("", u.GetSubString("Subject", "[", "]"))
        ' Each level gives three non-breaking spaces, so level 2 gives 6.
        Assert.Equal(New String(ChrW(160), 6), u.GetIndentSpaces(2))
        ' Hour and minute are split at the colon; "0930" has none and gives empty parts.
        Assert.Equal({"09", "30", "", ""}, {u.Time_GetHour("09:30"), u.Time_GetMinute("09:30"), u.Time_GetHour("0930"), u.Time_GetMinute("0930")})
        Assert.Equal(2L, u.InstrCount("a,b,c", ","))
        ' An empty search string counts 0.
        Assert.Equal(0L, u.InstrCount("a,b,c", ""))
        Assert.False(u.FileExists(ConfigDir & "/x"))
        IO.File.WriteAllText(ConfigDir & "/x", "")
        Assert.True(u.FileExists(ConfigDir & "/x"))
        ' Only the last extension counts, compared without regard to case.
        Assert.True(Utilities.HasImageFileExtension("a.JPEG"))
        Assert.False(Utilities.HasImageFileExtension("a.jpg.txt"))
    End Sub

    <Fact>
    Public Sub FormatsDatesAndAddresses()
        Dim u As New Utilities
        ' The culture is saved here and restored in Finally so that later tests keep the thread's
        ' culture.
        Dim oCulture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-GB the week starts on Monday.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")
        Try
            ' The expected day name, abbreviated month and "+0000" offset all come from
            ' Date_FormatMailTime under en-GB.
            Assert.Equal("Tue, 15 Dec 2026 09:05:07 +0000", u.Date_FormatMailTime(#12/15/2026 9:05:07 AM#))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
        ' Each address becomes an A element whose TITLE is the address. The quotes become &quot;,
        ' and the space after the comma stays in both the title and the text.
        Assert.Equal("<A TITLE=""jane@acme.com"">&quot;Jane Doe&quot;</A>, <A TITLE="" john@acme.com""> john@acme.com</A>", u.FormatAddressListToHTML("""Jane Doe"" <jane@acme.com>, john@acme.com"))
        ' Both conversions leave input that is already in the target form unchanged.
        Assert.Equal("jane@acme.com", Utilities.ConvertFromMESMTPAddress("[SMTP:jane@acme.com]"))
        Assert.Equal("jane@acme.com", Utilities.ConvertFromMESMTPAddress("jane@acme.com"))
        Assert.Equal("[SMTP:jane@acme.com]", Utilities.ConvertToMESMTPAddress("jane@acme.com"))
        Assert.Equal("[SMTP:jane@acme.com]", Utilities.ConvertToMESMTPAddress("[SMTP:jane@acme.com]"))
        Assert.Equal("a@x.com;b@y.com", Utilities.ConvertFromMESMTPAddressList("[SMTP:a@x.com];b@y.com"))
        ' The space after ';' is dropped and each item is converted on its own.
        Assert.Equal("[SMTP:a@x.com];[SMTP:b@y.com]", Utilities.ConvertToMESMTPAddressList("a@x.com; [SMTP:b@y.com]"))
        Assert.Equal(3, Utilities.GetAddressCount("a;b;c", ";"))
        Assert.Equal("c", Utilities.GetAddressItem("a;b;c", ";", 3))
        Assert.Equal("", Utilities.GetAddressItem("a;b;c", ";", 4))
    End Sub

    <Fact>
    Public Sub GuardsParentPathsAndResolvesHosts()
        Dim oOutput As New IO.StringWriter
        Assert.False(Utilities.IllegalParentPath("a\b"))
        Assert.True(Utilities.IllegalParentPath("..\b"))
        ' Given a response, IllegalParentPath also writes "Invalid Path Supplied" to it.
        Assert.True(Utilities.IllegalParentPath("..\b", New HttpResponse(oOutput)))
        Assert.Equal("Invalid Path Supplied", oOutput.ToString())

        Dim u As New Utilities
        Clients.WebAdmin.Account.Create("acme", "acme.com", "Admin#2026")
        ' By default the first label is dropped, so mail.acme.com gives acme.com.
        Assert.Equal("acme.com", u.GetAccountFromHostName("mail.acme.com"))
        SetValue("SOFTWARE\CylaTia\CylaTia\Services\Webmail", "Host Resolution Mode", 1)
        ' With mode 1, a domain owned by a postoffice resolves to its name "acme", and an unknown
        ' domain falls back to "other.com".
        Assert.Equal("acme", u.GetAccountFromHostName("mail.acme.com"))
        Assert.Equal("other.com", u.GetAccountFromHostName("mail.other.com"))
    End Sub

End Class

''' <summary>Job 22: password policy check.</summary>
Public Class PasswordPolicyTests
    Inherits TestEnvironment

    Public Sub New()
        ' Every rule is on, with a minimum length of 8.
        SetValue(AUTH_KEY, "Minimum Password Length", 8)
        SetValue(AUTH_KEY, "Password Policy Mixed Case", 1)
        SetValue(AUTH_KEY, "Password Policy Contains Numeric", 1)
        SetValue(AUTH_KEY, "Password Policy Contains Letter", 1)
        SetValue(AUTH_KEY, "Password Policy Contains Symbol", 1)
    End Sub

    <Fact>
    Public Sub MessagesComeFromTheEnglishMapByDefault()
        WriteLines(AppDir & "/Webmail-Mondo.net-tokens-en.map", "[ME_TXT-Beatleast]" & vbTab & "Be at least", "[ME_TXT-Characterslong]" & vbTab & "characters long", "[ME_TXT-Haveatleastonenumber]" & vbTab & "Have at least one number")
        ' "short" fails length, mixed case, number and symbol, but not the letter rule. Each
        ' failure becomes an <li> in rule order.
        Assert.Equal("<li>Be at least 8 characters long</li><li>[ME_TXT-Havemixedcase]</li><li>Have at least one number</li><li>[ME_TXT-Haveatleastonesymbol]</li>", Utilities.PasswordPassesPolicy("short", "acme", "jane", Nothing))
        Assert.Equal("", Utilities.PasswordPassesPolicy("Mosaic#2026", "acme", "jane", Nothing))
        Assert.Equal("<li>[ME_TXT-Beatleast] 8 [ME_TXT-Characterslong]</li>", Utilities.PasswordPassesPolicy("Ab1#", "acme", "jane", "fr"))
    End Sub

    <Fact>
    Public Sub TheLastFailedRuleDecides()
        ' ValidatePasswordPolicy returns one code: the last rule that fails. For example, "Ab1#"
        ' fails only the length rule.
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Success), Utilities.ValidatePasswordPolicy("Mosaic#2026", "acme", "jane"))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_MinimumLength), Utilities.ValidatePasswordPolicy("Ab1#", "acme", "jane"))
        ' The mailbox name "JANE" is found in "Jane#2026x" regardless of case, with the postoffice
        ' left empty.
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_CannotIncludeMailboxName), Utilities.ValidatePasswordPolicy("Jane#2026x", "", "JANE"))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_CannotIncludePostoffice), Utilities.ValidatePasswordPolicy("Acme#2026x", "acme", "jane"))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_MustHaveMixedCase), Utilities.ValidatePasswordPolicy("mosaic#2026", "", ""))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_MustContainLetter), Utilities.ValidatePasswordPolicy("12345678#", "", ""))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_MustContainSymbol), Utilities.ValidatePasswordPolicy("Mosaic2026", "", ""))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_MustContainNumber), Utilities.ValidatePasswordPolicy("Mosaic#abc", "", ""))
        SetValue(AUTH_KEY, "Password Policy Mixed Case", 0)
        SetValue(AUTH_KEY, "Password Policy Contains Numeric", 0)
        SetValue(AUTH_KEY, "Password Policy Contains Symbol", 0)
        ' "test" and "pass" are shorter than 8, yet the word result is reported, so the word
        ' checks run after the length check. "PassWord" matches regardless of case.
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_CannotBePassword), Utilities.ValidatePasswordPolicy("PassWord", "", ""))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_CannotBeTest), Utilities.ValidatePasswordPolicy("test", "", ""))
        Assert.Equal(CLng(Utilities.PasswordPolicyResult.Failed_CannotBePass), Utilities.ValidatePasswordPolicy("pass", "", ""))
    End Sub

End Class

''' <summary>Job 23: images and zip downloads.</summary>
Public Class ImageAndZipTests
    Inherits TestEnvironment

    ''' <summary>A request whose response body is kept, as the web server would send it.</summary>
    Private Class CapturingRequest
        Inherits Web.Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' Collects every byte the response sends, so the zip can be read back.
        ''' </summary>
        Public ReadOnly Body As New IO.MemoryStream

        Public Sub New()
            MyBase.New("/", IO.Path.GetTempPath(), "download.aspx", "", New IO.StringWriter())
        End Sub

        ''' <summary>
        ''' HttpResponse delivers binary output through this method, so overriding it captures the
        ''' body.
        ''' </summary>
        Public Overrides Sub SendResponseFromMemory(ByVal Data As Byte(), ByVal Length As Integer)
            Body.Write(Data, 0, Length)
        End Sub
    End Class

    Private Shared Function ZipEntries(ByVal Request As CapturingRequest, ByVal Response As Web.HttpResponse) As String
        ' Flush pushes the buffered output into Body before it is read.
        Response.Flush()
        Using oZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New IO.MemoryStream(Request.Body.ToArray()))
            ' Each entry is listed as name=uncompressed size.
            Return String.Join(",", oZip.Entries.Select(Function(e) e.FileName & "=" & e.UncompressedSize))
        End Using
    End Function

    <Fact>
    Public Sub ChecksImagesAndZipsDownloads()
        ' A real 2x2 PNG. The .gif holds plain text and is refused, so validity depends on the
        ' content rather than the extension.
        Using oBitmap As New Drawing.Bitmap(2, 2)
            oBitmap.Save(Root & "/logo.png", Drawing.Imaging.ImageFormat.Png)
        End Using
        IO.File.WriteAllText(Root & "/logo.gif", "not an image")
        Assert.True(Utilities.IsValidImage(Root & "\logo.png"))
        Assert.False(Utilities.IsValidImage(Root & "\logo.gif"))

        Dim oRequest As New CapturingRequest
        Dim oResponse As Web.HttpResponse = New Web.HttpContext(oRequest).Response
        ' Sets ContentType to application/zip and stores one entry under the given name.
        Assert.True(Utilities.WriteBufferAsZip(oResponse, "hello.txt", Text.Encoding.ASCII.GetBytes("hello")))
        Assert.Equal("application/zip", oResponse.ContentType)
        Assert.Equal("hello.txt=5", ZipEntries(oRequest, oResponse))
    End Sub

    <Fact>
    Public Sub ZipsAFileAndSkipsWhatIsMissing()
        IO.File.WriteAllText(Root & "/report.csv", "a,b")
        Dim oRequest As New CapturingRequest
        Dim oResponse As Web.HttpResponse = New Web.HttpContext(oRequest).Response
        ' The empty buffer and the missing file both return False. The archive read at the end
        ' holds only report.csv, so neither failed call added an entry.
        Assert.False(Utilities.WriteBufferAsZip(oResponse, "empty.txt", New Byte() {}))
        Assert.False(Utilities.WriteFileAsZip(oResponse, Root & "/nosuch.csv"))
        Assert.True(Utilities.WriteFileAsZip(oResponse, Root & "/report.csv"))
        Assert.Equal("report.csv=3", ZipEntries(oRequest, oResponse))
    End Sub

End Class
