''' <summary>Job 25: MIME header, charset and folder-name encoding.</summary>
Public Class EncodingTests
    Inherits TestEnvironment

    <Fact>
    Public Sub EncodesAndDecodesHeaders()
        ' Only text needing encoding becomes a Q encoded word, with the space written as '_'.
        ' Plain ASCII is returned unchanged.
        Assert.Equal("=?UTF-8?Q?Caf=C3=A9_au_lait?=", modEncoding.EncodeMIMEHeader("Café au lait", "UTF-8"))
        Assert.Equal("plain text", modEncoding.EncodeMIMEHeader("plain text", "UTF-8"))
        ' Input that already holds an encoded word is returned as is, even though it also contains
        ' é.
        Assert.Equal("=?x?Q?y?= é", modEncoding.EncodeMIMEHeader("=?x?Q?y?= é", "UTF-8"))
        Assert.Equal("", modEncoding.EncodeMIMEHeader(Nothing, "UTF-8"))
        Dim sCharset As String = ""
        Assert.Equal("Re: Café au lait", modEncoding.DecodeMIMEHeader("Re: =?UTF-8?Q?Caf=C3=A9_au_lait?=", sCharset))
        Assert.Equal("utf-8", sCharset)
        Assert.Equal("Café", modEncoding.DecodeMIMEHeader("=?iso-8859-1?Q?Caf=E9?=", sCharset))
        ' With no encoded words, leading and trailing spaces are trimmed.
        Assert.Equal("no words", modEncoding.DecodeMIMEHeader("  no words ", sCharset))
        Assert.Equal("Entwürfe", modEncoding.DecodeMIMEHeader("=?UTF-8?B?RW50d8O8cmZl?=", sCharset))
        Assert.Equal("Grüße", modEncoding.DecodeMIMEHeader("=?ISO-8859-1?B?R3L832U=?=", sCharset))
        ' A '?' in the plain text before the word does not disturb the parsing.
        Assert.Equal("Why? Café", modEncoding.DecodeMIMEHeader("Why? =?UTF-8?Q?Caf=C3=A9?=", sCharset))
        Assert.Equal("utf-8", sCharset)
        ' '_' becomes a space only inside a Q word, and =5F there gives a literal underscore, so
        ' "file_name" outside the word is untouched.
        Assert.Equal("file_name: a b_c", modEncoding.DecodeMIMEHeader("file_name: =?UTF-8?Q?a_b=5Fc?=", sCharset))
        ' Raw non-ASCII inside a Q word passes through unchanged.
        Assert.Equal("Café", modEncoding.DecodeMIMEHeader("=?UTF-8?Q?Café?=", sCharset))
        Assert.Equal("Cé€", modEncoding.LocalizeStringToUTFString("iso-8859-1", New Byte() {&H43, &HE9, &H80}))
        ' An unknown charset returns the input bytes unchanged instead of failing.
        Assert.Equal(New Byte() {1, 2}, modEncoding.LocalizeStringToByteArray("no-such-charset", New Byte() {1, 2}))
    End Sub

    <Fact>
    Public Sub DecodesQuotedPrintableAndUuencodedText()
        ' A trailing escape with only one hex digit is kept as written.
        Assert.Equal("ab=4", Text.Encoding.UTF8.GetString(AdminErrors.QuotedPrintable.DecodeToBytes("ab=4")))
        ' An '=' followed by two non-hex characters is dropped, and the characters are kept.
        Assert.Equal("aZZbYYc", Text.Encoding.UTF8.GetString(AdminErrors.QuotedPrintable.DecodeToBytes("a=ZZb=YYc")))
        ' "=3D" gives '=' and the raw é passes through.
        Assert.Equal("a=é", Text.Encoding.UTF8.GetString(AdminErrors.QuotedPrintable.DecodeToBytes("a=3Dé")))
        Assert.Equal("Cat", AdminErrors.UuDecoder.DecodeChunk("0V%T", 3))
        ' By uuencoding, the first character's code minus 32 is the byte count ('$' is 4), and '`'
        ' stands for zero bits.
        Assert.Equal("Cats", AdminErrors.UuDecoder.DecodeLine("$0V%T<P``"))
    End Sub

    <Fact>
    Public Sub ChecksAndEscapesText()
        ' '+' is in the base64 alphabet, but the '=' padding does not count.
        Assert.True(modEncoding.IsB64Char(Asc("+")))
        Assert.False(modEncoding.IsB64Char(Asc("=")))
        ' Single and double quotes become numeric entities, a backslash is doubled, and CR LF
        ' becomes \r\n.
        Assert.Equal("it&#39;s", modEncoding.EncodeJSSafeString("it's"))
        Assert.Equal("a\\b&#34;c\r\nd", modEncoding.EncodeJSSafeString("a\b""c" & vbCrLf & "d"))
        Assert.Equal("a;amp;b;at;c;lt;d;gt;", modEncoding.EncodeXMLString("a&b@c<d>"))
        Assert.Equal("a&b@c<d>", modEncoding.UnEncodeXMLString("a;amp;b;at;c;lt;d;gt;"))
        Assert.Equal("mailto;colon;x;at;y", modEncoding.EncodeXMLString("mailto:x@y"))
        Assert.Equal("mailto:x@y", modEncoding.UnEncodeXMLString("mailto;colon;x;at;y"))
        ' Pads to the width but never truncates a longer string.
        Assert.Equal("00042", modEncoding.ZeroPrefixString("42", 5))
        Assert.Equal("123456", modEncoding.ZeroPrefixString("123456", 5))
        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml("<a>x<b>y</b></a>")
        ' Concatenates the text of all descendants in document order; Nothing gives Nothing.
        Assert.Equal("xy", modEncoding.GetXMLNodeText(oDoc.DocumentElement))
        Assert.Null(modEncoding.GetXMLNodeText(Nothing))
        ' CR LF alone needs no encoding, but a tab or any non-ASCII character does.
        ' HasExtendedChars flags only characters beyond ASCII, so '~' passes.
        Assert.False(modEncoding.StringNeedsEncoding("line" & vbCrLf))
        Assert.True(modEncoding.StringNeedsEncoding("tab" & vbTab))
        Assert.True(modEncoding.StringNeedsEncoding("é"))
        Assert.True(modEncoding.HasExtendedChars("aé"))
        Assert.False(modEncoding.HasExtendedChars("a~"))
    End Sub

    <Fact>
    Public Sub FolderNamesFollowTheEncodingMode()
        modEncoding.iFolderEncodingMode = -1
        Assert.False(modEncoding.UseFolderEncoding())
        Assert.Equal("Café & Co", modEncoding.RFC3501_EncodeMailbox("Café & Co"))
        SetValue(WEBMAIL_KEY, "Folder Encoding Mode", 1)
        Assert.False(modEncoding.UseFolderEncoding())
        modEncoding.iFolderEncodingMode = -1
        Try
            Assert.True(modEncoding.UseFolderEncoding())
            ' This is RFC 3501 modified UTF-7: each non-ASCII run becomes &...- and a literal '&'
            ' becomes "&-".
            Assert.Equal("Caf&AOk- &- Co", modEncoding.RFC3501_EncodeMailbox("Café & Co"))
            Assert.Equal("&AOk-t&AOk-", modEncoding.RFC3501_EncodeMailbox("été"))
            Assert.Equal("Caf&AOk-&-Co", modEncoding.RFC3501_EncodeMailbox("Café&Co"))
            Assert.Equal("Café&Co", modEncoding.RFC3501_DecodeMailbox("Caf&AOk-&-Co"))
            Assert.Equal("Café & Co", modEncoding.RFC3501_DecodeMailbox("Caf&AOk- &- Co"))
            Assert.Equal("été", modEncoding.RFC3501_DecodeMailbox("&AOk-t&AOk-"))
            ' An unterminated run, or one with a character outside the alphabet, is returned
            ' unchanged.
            Assert.Equal("&AOk", modEncoding.RFC3501_DecodeMailbox("&AOk"))
            Assert.Equal("&A!k-", modEncoding.RFC3501_DecodeMailbox("&A!k-"))
        Finally
            ' Resets the cache so later tests read the mode from their own registry values.
            modEncoding.iFolderEncodingMode = -1
        End Try
    End Sub

End Class

''' <summary>Job 26: mail store folders.</summary>
Public Class MailStoreTests
    Inherits TestEnvironment

    Private ReadOnly Inbox As String = MailRoot & "/acme/MAILROOT/jane/Inbox"

    <Fact>
    Public Sub MarksAndChecksDirtyFolders()
        Account.Create("acme", "acme.com", "Admin#2026")
        Assert.Equal(0L, User.Create(New UserObject("jane", "acme", "Jane#2026", "USER", 1, False, "", False, 0, True, True)))
        ' Returns the "Mail Root" value that TestEnvironment points at MailRoot.
        Assert.Equal(MailRoot, Common.GetMailRoot())
        Assert.Equal(0, Common.IndexFilesEnabled())
        ' With index files off, no _CHANGE.DTY marker is written, and the folder reads as dirty
        ' (1) even with an _INDEX.XML present.
        Common.MakeFolderDirty("acme", "jane", "", "\Inbox")
        Assert.False(IO.File.Exists(Inbox & "/_CHANGE.DTY"))
        IO.File.WriteAllText(Inbox & "/_INDEX.XML", "<index/>")
        Assert.Equal(1, Common.FolderIsDirty("acme", "jane", "", "\Inbox"))

        SetValue(WEBMAIL_KEY, "Index Files Enabled", 1)
        Assert.Equal(1, Common.IndexFilesEnabled())
        ' Once index files are on, an index with no marker reads as clean. MakeFolderDirty then
        ' writes the marker, and the folder becomes dirty.
        Assert.Equal(0, Common.FolderIsDirty("acme", "jane", "", "\Inbox"))
        Common.MakeFolderDirty("acme", "jane", "", "\Inbox")
        Assert.True(IO.File.Exists(Inbox & "/_CHANGE.DTY"))
        Assert.Equal(1, Common.FolderIsDirty("acme", "jane", "", "\Inbox"))
    End Sub

    <Fact>
    Public Sub StaysUnderTheMailRootAndFallsBack()
        SetValue(WEBMAIL_KEY, "Index Files Enabled", 1)
        IO.File.WriteAllText(Root & "/_INDEX.XML", "<index/>")
        ' Under the layout MailRoot/<postoffice>/MAILROOT/<mailbox>, '..' for both resolves to
        ' Root itself, where _INDEX.XML was just written. No marker is written there, and the
        ' folder reads as dirty, so the index at Root is not used.
        Common.MakeFolderDirty("..", "..", "", "")
        Assert.False(IO.File.Exists(Root & "/_CHANGE.DTY"))
        Assert.Equal(1, Common.FolderIsDirty("..", "..", "", ""))
        ' A folder with no index file reads as dirty.
        Assert.Equal(1, Common.FolderIsDirty("acme", "jane", "", "\Drafts"))

        Common.MakeDir(Root & "/made")
        Assert.True(IO.Directory.Exists(Root & "/made"))

        ' Without "Mail Root", the value is "Data Directory" plus "\POSTOFFICES". With neither
        ' value set, only "\POSTOFFICES" remains.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey(PRODUCT_KEY, True).DeleteValue("Mail Root")
        Assert.Equal("\POSTOFFICES", Common.GetMailRoot())
        SetValue(PRODUCT_KEY, "Data Directory", Root)
        Assert.Equal(Root & "\POSTOFFICES", Common.GetMailRoot())
    End Sub

End Class

''' <summary>Job 27: system messages.</summary>
Public Class SystemMessagesTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ListsTheStoredMessagesWithTypedColumns()
        ' The tab-separated fields are id, postoffice, mailbox, message, severity and a UTC time.
        ' The second row leaves the postoffice and mailbox empty.
        WriteLines(ConfigDir & "/systemmessages.tsv", "12" & vbTab & "acme" & vbTab & "jane" & vbTab & "Mailbox nearly full" & vbTab & "2" & vbTab & "2026-12-01T08:30:00Z",
                   "3" & vbTab & "" & vbTab & "" & vbTab & "Service restarted" & vbTab & "1" & vbTab & "2026-11-30T23:00:00Z")
        Dim t As Data.DataTable = modSystem.GetSystemMessages()
        Assert.Equal(2, t.Rows.Count)
        ' Id is typed Integer, so sorting and comparisons are numeric.
        Assert.Equal(GetType(Integer), t.Columns("Id").DataType)
        Assert.Equal({12, 3}, t.Rows.Cast(Of Data.DataRow).Select(Function(r) CInt(r("Id"))).ToArray())
        Assert.Equal("Mailbox nearly full", t.Rows(0)("Message"))
        Assert.Equal("acme/jane", t.Rows(0)("Postoffice").ToString() & "/" & t.Rows(0)("Mailbox").ToString())
        ' UtcTime holds the parsed UTC value, and Time holds its local conversion.
        Assert.Equal(New DateTime(2026, 12, 1, 8, 30, 0), CDate(t.Rows(0)("UtcTime")))
        Assert.Equal(New DateTime(2026, 12, 1, 8, 30, 0, DateTimeKind.Utc).ToLocalTime(), CDate(t.Rows(0)("Time")))
        Dim oByTime As New Data.DataView(t, "", "UtcTime", Data.DataViewRowState.CurrentRows)
        ' Sorting by UtcTime puts Id 3 first, although it is the second line in the file.
        Assert.Equal(3, CInt(oByTime(0)("Id")))
        ' Severity is typed so that "Severity >= 2" compares numbers; only Id 12 matches.
        Assert.Equal(1, New Data.DataView(t, "Severity >= 2", "", Data.DataViewRowState.CurrentRows).Count)
        IO.File.Delete(ConfigDir & "/systemmessages.tsv")
        ' A missing file gives an empty table rather than an exception.
        Assert.Equal(0, modSystem.GetSystemMessages().Rows.Count)
    End Sub

End Class

''' <summary>Job 28 is RegistryAccessTests. Job 29: licensing.</summary>
Public Class LicensingTests
    Inherits TestEnvironment

    <Fact>
    Public Sub EditionComesFromTheProductCodeAndNoLicenceIsGranted()
        ' After TestEnvironment resets Edition to Unknown and with no product code set, the
        ' edition reads 1. Product codes 300 and 20 then give 3 and 1.
        Assert.Equal(1, Licensing.GetProductEdition())
        SetValue("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 300)
        Assert.Equal(3, Licensing.GetProductEdition())
        SetValue("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 20)
        Assert.Equal(1, Licensing.GetProductEdition())
        ' GrantedLicense reaches a native library, and the test expects a DllNotFoundException
        ' from that call.
        Assert.Throws(Of DllNotFoundException)(Function() New Licensing().GrantedLicense(Licensing.gcMME_SERVICE_WEBADMIN))
    End Sub

End Class
