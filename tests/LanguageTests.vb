''' <summary>Job 14: localized error messages.</summary>
Public Class ErrorsTests
    Inherits TestEnvironment

    <Fact>
    Public Sub MessagesComeFromTheDefaultMap()
        ' Each map line is a token and its text separated by a tab.
        WriteLines(AppDir & "/WebAdmin-default.net-tokens-en.map", "[ME_TXT-Error]" & vbTab & "Error", "[ME_TXT-YouMustEnterAPassword.]" & vbTab & "You must enter a password.")
        Dim e As New Errors("en")
        ' GetError builds its text from the Error token, the numeric code in parentheses and the
        ' message token. A message token missing from the map is shown as is.
        Assert.Equal("Error (7001): You must enter a password.", e.GetError(Errors.ERROR_NOPASSWORD))
        Assert.Equal("Error (7008): [ME_TXT-YouMustEnterAMailboxSizeIfLimitingIt.]", e.GetError(Errors.ERROR_INVALIDMAILBOXQUOTA))
        ' This constant and an unknown number both give code 7000 with the Unspecified Error text.
        Assert.Equal("Error (7000): Unspecified Error.", e.GetError(Errors.ERROR_PASSWORDHASINVALIDCHARACTERS))
        Assert.Equal("Error (7000): Unspecified Error.", e.GetError(99))
    End Sub

    <Fact>
    Public Sub FallsBackToTheEnterpriseMapOrTheTokens()
        ' With no map for the default base, fr falls back to the enterprise map. When a base name
        ' is given, its own map is used.
        WriteLines(AppDir & "/WebAdmin-enterprise.net-tokens-fr.map", "[ME_TXT-Error]" & vbTab & "Erreur")
        WriteLines(AppDir & "/WebAdmin-acme.net-tokens-fr.map", "[ME_TXT-Error]" & vbTab & "Oups")
        Assert.StartsWith("Erreur (7004): ", New Errors("fr").GetError(Errors.ERROR_USEREXISTS))
        Assert.StartsWith("Oups (7018): ", New Errors("fr", "acme").GetError(Errors.ERROR_MAILBOXCREATE))
        ' With no map at all for de, both the Error token and the message token are printed raw,
        ' and the text outside the token stays literal.
        Assert.Equal("[ME_TXT-Error] (7002): [ME_TXT-YouMustEnterAValidUsername.UsernamesCannotBeBlankOrContain ] '<','>','*','?','&' or '#'.", New Errors("de").GetError(Errors.ERROR_NOUSERNAME))
    End Sub

End Class

''' <summary>Job 15: language tokens.</summary>
Public Class LanguageTokensTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ReadsTheMapOfAnApplicationAndLanguage()
        ' A line without a tab is skipped. The value keeps everything after the first tab, and of
        ' two lines with the same token the first wins, which leaves two tokens.
        WriteLines(AppDir & "/WebAdmin-default.net-tokens-EN.map", "[ME_TXT-Error]" & vbTab & "Error", "no tab here", "[ME_TXT-Save]" & vbTab & "Save" & vbTab & "now", "[ME_TXT-Error]" & vbTab & "Later")
        Dim t As New Localization.LanguageTokens("WebAdmin", "EN")
        Assert.Equal("Error", t.GetTokenValue("[ME_TXT-Error]"))
        Assert.Equal("Save" & vbTab & "now", t.GetTokenValue("[ME_TXT-Save]"))
        ' A missing token returns itself, unless the second argument is False, in which case it
        ' gives an empty string.
        Assert.Equal("[ME_TXT-Missing]", t.GetTokenValue("[ME_TXT-Missing]"))
        Assert.Equal(2, t.GetAllTokens().Count)
        ' A map path may be given instead of an application and language. No path, or a missing
        ' file, yields an empty token list.
        Assert.Equal("Error", New Localization.LanguageTokens(AppDir & "/WebAdmin-default.net-tokens-EN.map").GetTokenValue("[ME_TXT-Error]"))
        Assert.Empty(New Localization.LanguageTokens().GetAllTokens())
        Assert.Empty(New Localization.LanguageTokens(AppDir & "/nosuch.map").GetAllTokens())
        Assert.Equal("", New LanguageTokens().GetTokenValue("[ME_TXT-Error]", False))
    End Sub

    <Fact>
    Public Sub InitializeSetsTheBaseName()
        WriteLines(AppDir & "/Webmail-mondo.net-tokens-FR.map", "[ME_TXT-Error]" & vbTab & "Erreur")
        Try
            ' Initialize changes the base name used by every later LanguageTokens, so the Finally
            ' puts default back for other tests. Afterwards the mondo map is no longer found.
            Localization.LanguageTokens.Initialize("mondo")
            Assert.Equal("Erreur", New Localization.LanguageTokens("Webmail", "FR").GetTokenValue("[ME_TXT-Error]"))
        Finally
            Localization.LanguageTokens.Initialize("default")
        End Try
        Assert.Empty(New Localization.LanguageTokens("Webmail", "FR").GetAllTokens())
    End Sub

    <Fact>
    Public Sub TheDictionaryKeepsAMapOnceLoaded()
        Dim sFile As String = AppDir & "/WebAdmin-cached.net-tokens-EN.map"
        WriteLines(sFile, "[ME_TXT-Error]" & vbTab & "First")
        ' With True, a map once loaded is taken from the shared dictionary, so rewriting the file
        ' does not change the result. With False, the file is read again.
        Assert.Equal("First", New Localization.LanguageTokens(sFile, True).GetTokenValue("[ME_TXT-Error]"))
        WriteLines(sFile, "[ME_TXT-Error]" & vbTab & "Second")
        Assert.Equal("First", New Localization.LanguageTokens(sFile, True).GetTokenValue("[ME_TXT-Error]"))
        Assert.Equal("Second", New Localization.LanguageTokens(sFile, False).GetTokenValue("[ME_TXT-Error]"))
    End Sub

End Class

''' <summary>Job 16: tab bar HTML.</summary>
Public Class TabBarTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ShowsTabsWithTheSelectedOneOn()
        ' The tab labels resolve from the map written under this name, and a token with no entry
        ' stays raw.
        WriteLines(AppDir & "/WebAdmin-hoodoo.net-tokens-EN.map", "[ME_TXT-General]" & vbTab & "General", "[ME_TXT-Mail]" & vbTab & "Mail")
        ' SelectedIndex counts from 1, so 2 makes Mail the selected tab.
        Dim t As New TabBar With {.Language = "EN", .SelectedIndex = 2, .TabOnBGGraphic = "on.gif", .TabOffBGGraphic = "off.gif", .TabOnEndGraphic = "onend.gif"}
        t.AddNode("[ME_TXT-General]", "general.aspx")
        t.AddNode("[ME_TXT-Mail]", "mail.aspx")
        t.AddNode("[ME_TXT-Other]", "other.aspx")
        Dim sHtml As String = t.Show()
        Assert.StartsWith("<TABLE NOWRAP background=", sHtml)
        Assert.Contains("class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a class=ME_Nolink href=""general.aspx"">General</a>", sHtml)
        ' The selected tab carries a # link and a bold label, so its own page does not appear in
        ' the HTML.
        Assert.Contains("class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>Mail</B></a>", sHtml)
        Assert.Contains("<a class=ME_Nolink href=""other.aspx"">[ME_TXT-Other]</a>", sHtml)
        Assert.DoesNotContain("mail.aspx", sHtml)
        ' The end graphic follows the last tab: it is the off graphic while another tab is
        ' selected, and onend.gif once the third tab is.
        Assert.Contains("background='" & t.TabOffEndGraphic & "' width=10", sHtml)

        t.SelectedIndex = 3
        ' Show(True) renders the unselected tabs with an onclick that submits to their page.
        Assert.Contains("onclick=""SubmitToPage('mail.aspx');return false;"">Mail</a>", t.Show(True))
        Assert.Contains("background='onend.gif' width=10", t.Show(True))

        ' Two tabs may lead to the same page.
        Dim u As New TabBar With {.Language = "EN"}
        u.AddNode("[ME_TXT-Mail]", "mail.aspx")
        ' A second tab pointing at the same page still gets its own label.
        u.AddNode("[ME_TXT-General]", "mail.aspx")
        Assert.Contains(">General</a>", u.Show())
    End Sub

End Class
