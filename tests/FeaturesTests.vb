''' <summary>Job 1: feature switches and site settings.</summary>
Public Class SiteSettingsTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ReadsSwitchesAndSiteFiles()
        Dim f As New Features
        SetValue(OPTIONS_KEY, "Spelling", 1)
        SetValue(OPTIONS_KEY, "Themes", 2)
        ' Only a switch value of 1 reads as enabled; a value of 2 and an absent switch both read
        ' as off.
        Assert.True(f.Enabled("Spelling", "", ""))
        Assert.False(f.Enabled("Themes", "", ""))
        Assert.False(f.Enabled("Missing", "", ""))

        ' The option holds spaces around the 1 and still reads as on, so the value is trimmed
        ' before the comparison. Another postoffice with no option reads off.
        SetOption("acme", "Calendar", " 1 ")
        Assert.True(f.GetAccountFeatureStatus("acme", "Calendar"))
        Assert.False(f.GetAccountFeatureStatus("other", "Calendar"))

        ' Each site TAB file holds one tab-separated pair per line, a host name and its value. The
        ' host passed to each getter picks the row.
        WriteLines(ConfigDir & "/SITE-SKINS.TAB", "mail.acme.com" & vbTab & "Blue")
        WriteLines(ConfigDir & "/SITE-LANGUAGE.TAB", "default" & vbTab & "DE", "mail.acme.com" & vbTab & "FR")
        WriteLines(ConfigDir & "/SITE-BASES.TAB", "mail.acme.com" & vbTab & "enterprise")
        WriteLines(ConfigDir & "/BRANDING.TAB", "Title" & vbTab & "Acme Mail")
        Assert.Equal("Blue", f.GetSiteSkinName("mail.acme.com"))
        Assert.Equal("FR", f.GetSiteLanguage("mail.acme.com"))
        ' There is no row for this host, so the language comes from the row keyed default.
        Assert.Equal("DE", f.GetSiteLanguage("mail.other.com"))
        Assert.Equal("enterprise", f.GetSiteBaseName("mail.acme.com"))
        Assert.Equal("Acme Mail", f.GetDataElement("BRANDING", "Title"))
        ' A key missing from the named TAB file gives an empty string, not an error.
        Assert.Equal("", f.GetDataElement("BRANDING", "Logo"))
    End Sub

    <Fact>
    Public Sub MissingFilesGiveTheDefaults()
        Dim f As New Features
        ' With no site files the getters fall back to an empty skin, EN for the language and
        ' default for the base.
        Assert.Equal("", f.GetSiteSkinName("mail.acme.com"))
        Assert.Equal("EN", f.GetSiteLanguage("mail.acme.com"))
        Assert.Equal("default", f.GetSiteBaseName("mail.acme.com"))
        ' When no SITE-BASES row matches, the DefaultBase server value replaces the built-in
        ' default base.
        SetValue(OPTIONS_KEY, "DefaultBase", "mondo")
        Assert.Equal("mondo", f.GetSiteBaseName("mail.acme.com"))
        Assert.Equal("", f.GetDataElement("NOSUCH", "Title"))
        Assert.Equal("", f.AvailableLanguages("", ConfigDir))
        Assert.Null(f.GetAvailableLangData(AppDir, "default"))
    End Sub

    <Fact>
    Public Sub ListsLanguagesAndSkins()
        Dim f As New Features
        WriteLines(AppDir & "/LANGUAGES.TAB", "EN" & vbTab & "English", "FR" & vbTab & "Francais", "en" & vbTab & "Again")
        ' Each LANGUAGES.TAB row becomes an OPTION in file order. With an empty selection the EN
        ' row is marked SELECTED, and the lower-case en row stays a separate option.
        Assert.Equal("<OPTION SELECTED VALUE='EN'>English</OPTION><OPTION VALUE='FR'>Francais</OPTION><OPTION VALUE='en'>Again</OPTION>", f.AvailableLanguages("", AppDir))

        ' Only languages with a token map for the base name, keyed in lower case, first one kept.
        WriteLines(AppDir & "/WebAdmin-default.net-tokens-EN.map", "[ME_TXT-Error]" & vbTab & "Error")
        ' With a base name, a language is listed only when AppDir holds a token map named for that
        ' base and language, so FR, which has no map, is left out.
        Dim oLanguages As SortedList = f.GetAvailableLangData(AppDir, "default")
        Assert.Equal(1, oLanguages.Count)
        Assert.Equal("English", oLanguages("en"))
        ' Without a base name a language needs its own folder under the root.
        IO.Directory.CreateDirectory(AppDir & "/FR")
        ' Here only FR has a folder, so only fr is returned. Called with no arguments, the list is
        ' empty in this environment.
        Assert.Equal(New Object() {"fr"}, f.GetAvailableLangData(AppDir).Keys.Cast(Of Object).ToArray())
        Assert.Equal(0, f.GetAvailableLangData().Count)

        IO.Directory.CreateDirectory(AppDir & "/skins/Blue")
        ' Without SKINS.TAB the skin list is the folder names under the skins directory.
        Assert.Equal("Blue", f.AvailableSkins("", AppDir & "/skins"))
        WriteLines(AppDir & "/skins/SKINS.TAB", "Mondo", "Blue")
        ' Once SKINS.TAB exists, its lines are returned in file order joined by tabs, including a
        ' skin that has no folder. A missing directory gives an empty string.
        Assert.Equal("Mondo" & vbTab & "Blue", f.AvailableSkins("", AppDir & "/skins"))
        Assert.Equal("", f.AvailableSkins("", AppDir & "/nosuch"))
    End Sub

End Class

''' <summary>Job 2: service status and web-admin access of a postoffice.</summary>
Public Class ServiceStatusTests
    Inherits TestEnvironment

    <Fact>
    Public Sub StatusFollowsPostofficeAndWebMailOptions()
        Dim f As New Features
        Assert.Equal(1L, Account.Create("acme", "acme.com", "Admin#2026"))
        ' A mailbox with no options of its own gets status 1 in a newly created postoffice.
        Assert.Equal(1, f.GetServiceStatus("acme", "jane"))
        ' A WebMail value of 0 set for acme/jane turns the service off for jane alone, while john
        ' keeps 1. The same option on the postoffice then turns it off for john too, and an
        ' unknown postoffice gives 0.
        Call New AdminOptions().SetSystemOption("2", "acme/jane", "WebMail", "0")
        Assert.Equal(0, f.GetServiceStatus("acme", "jane"))
        Assert.Equal(1, f.GetServiceStatus("acme", "john"))
        SetOption("acme", "WebMail", "0")
        Assert.Equal(0, f.GetServiceStatus("acme", "john"))
        Assert.Equal(0, f.GetServiceStatus("nosuch", "john"))
    End Sub

    <Fact>
    Public Sub WebAdminNeedsAnOpenPostofficeAndTheOption()
        Dim f As New Features
        Account.Create("acme", "acme.com", "Admin#2026")
        Assert.False(f.WebAdminEnabled("acme"))
        SetOption("acme", "WebAdmin-Enabled", "1")
        ' The postoffice name is matched without regard to case.
        Assert.True(f.WebAdminEnabled("ACME"))
        Assert.False(f.WebAdminEnabled("nosuch"))

        ' A postoffice whose status is not 1 reports that status and has no web admin.
        IO.File.AppendAllText(ConfigDir & "/postoffices.tsv", "closed" & vbTab & "closed" & vbTab & "2" & vbTab & vbLf)
        ' The row appended above gives this postoffice the status 2 in its third column. Even with
        ' WebAdmin-Enabled set to 1, that status is returned as is and web admin stays refused.
        SetOption("closed", "WebAdmin-Enabled", "1")
        Assert.Equal(2, f.GetServiceStatus("closed", "jane"))
        Assert.False(f.WebAdminEnabled("closed"))
    End Sub

End Class

''' <summary>Job 3: limits.</summary>
Public Class LimitsTests
    Inherits TestEnvironment

    <Fact>
    Public Sub LimitsComeFromOptions()
        ' Each limit is read from its own WebAdmin option of the postoffice and returned as a
        ' Long.
        SetOption("acme", "WebAdmin-DefaultMailboxSize", "250")
        SetOption("acme", "WebAdmin-MaxMailboxes", "10")
        SetOption("acme", "WebAdmin-MaxLists", "3")
        SetOption("acme", "WebAdmin-MaxListMembers", "50")
        Assert.Equal(250L, Features.MaxMailboxSize("acme"))
        Assert.Equal(10L, Features.MaxMailboxes("acme"))
        Assert.Equal(3L, Features.MaxLists("acme"))
        Assert.Equal(50L, Features.MaxListMembers("acme"))
    End Sub

    <Fact>
    Public Sub UnsetOrBadValuesFallBack()
        ' With nothing configured the default quota is -1, and MaxMailboxSize passes that through;
        ' once the product value is 300, both give 300.
        Assert.Equal(-1, Features.GetDefaultMailboxQuota())
        Assert.Equal(-1L, Features.MaxMailboxSize("acme"))
        SetValue(PRODUCT_KEY, "Default Mailbox Quota", 300)
        Assert.Equal(300, Features.GetDefaultMailboxQuota())
        Assert.Equal(300L, Features.MaxMailboxSize("acme"))
        ' A value that is not a number gives 0 rather than the fallback. An unset MaxMailboxes
        ' also gives 0, unlike the size.
        SetOption("acme", "WebAdmin-DefaultMailboxSize", "lots")
        Assert.Equal(0L, Features.MaxMailboxSize("acme"))
        Assert.Equal(0L, Features.MaxMailboxes("acme"))
        SetOption("acme", "WebAdmin-MaxLists", "many")
        Assert.Equal(0L, Features.MaxLists("acme"))
    End Sub

End Class

''' <summary>Job 4: add and edit permissions.</summary>
Public Class PermissionsTests
    Inherits TestEnvironment

    Private Shared Function NewUser(ByVal Mailbox As String) As UserObject
        ' Builds a USER mailbox in the acme postoffice from fixed test values.
        Return New UserObject(Mailbox, "acme", "Secret#2026", "USER", 1, False, "", False, 0, True, False)
    End Function

    <Fact>
    Public Sub MailboxesNeedTheEditOptionAndRoomUnderTheLimit()
        Account.Create("acme", "acme.com", "Admin#2026")
        ' Room under the limit is not enough on its own: CanAddMailbox stays false until
        ' CanEditMailboxes is 1.
        SetOption("acme", "WebAdmin-MaxMailboxes", "2")
        Assert.False(Features.CanAddMailbox("acme"))
        SetOption("acme", "WebAdmin-CanEditMailboxes", "1")
        Assert.True(Features.CanEditMailboxes("acme"))
        ' The administrator login counts: one login of two.
        Assert.True(Features.CanAddMailbox("acme"))
        ' Adding jane makes two logins of two, so the limit is reached. A postoffice without the
        ' options is refused as well.
        Assert.Equal(0L, User.Create(NewUser("jane")))
        Assert.False(Features.CanAddMailbox("acme"))
        Assert.False(Features.CanAddMailbox("other"))
    End Sub

    <Fact>
    Public Sub SysadminPassesOnlyWithTheEdition()
        Dim f As New Features
        Account.Create("acme", "acme.com", "Admin#2026")
        ' SYSADMIN rights pass over the missing postoffice option only under the Enterprise
        ' edition, and the rights string matches in either case.
        Assert.False(f.CanAddMailbox("acme", "sysadmin"))
        Assert.False(Features.CanEditMailboxes("acme", "SYSADMIN"))
        SetEdition(ProductEdition.Enterprise)
        Assert.True(f.CanAddMailbox("acme", "sysadmin"))
        Assert.True(Features.CanEditMailboxes("acme", "SYSADMIN"))
        ' ADMIN rights gain nothing from the edition. CanAddMailbox stays false without the
        ' option, and CanEditMailboxes turns true only once the option is set.
        Assert.False(f.CanAddMailbox("acme", "ADMIN"))
        SetOption("acme", "WebAdmin-CanEditMailboxes", "1")
        Assert.True(Features.CanEditMailboxes("acme", "ADMIN"))
    End Sub

    <Fact>
    Public Sub ListsCountAgainstMaxLists()
        SetOption("acme", "WebAdmin-MaxLists", "2")
        ' The rows of lists.tsv start with the postoffice, so only the acme row counts. One list
        ' of two allows another once CanEditLists is 1, and a second acme row fills the limit.
        WriteLines(ConfigDir & "/lists.tsv", "acme" & vbTab & "sales" & vbTab & "1" & vbTab & "0", "other" & vbTab & "news" & vbTab & "1" & vbTab & "0")
        Assert.False(Features.CanAddList("acme"))
        SetOption("acme", "WebAdmin-CanEditLists", "1")
        Assert.True(Features.CanEditLists("acme"))
        Assert.True(Features.CanAddList("acme"))
        IO.File.AppendAllText(ConfigDir & "/lists.tsv", "acme" & vbTab & "support" & vbTab & "1" & vbTab & "0" & vbLf)
        Assert.False(Features.CanAddList("acme"))
    End Sub

    <Fact>
    Public Sub OtherSwitchesNeedATrimmedOne()
        ' Group editing and adding are allowed with no option set, while the mailbox size, domain
        ' and campaign switches start off.
        Assert.True(Features.CanEditGroups("acme"))
        Assert.True(Features.CanAddGroups("acme"))
        Assert.False(Features.CanEditMailboxeSize("acme"))
        Assert.False(Features.CanEditDomains("acme"))
        Assert.False(Features.CanEditCampaigns("acme"))
        Assert.False(Features.CanAddCampaign("acme"))
        ' Spaces before or after the 1 are ignored, but another word such as yes reads as off.
        ' CanAddCampaign follows the campaign switch.
        SetOption("acme", "WebAdmin-CanEditMailboxSize", " 1")
        SetOption("acme", "WebAdmin-CanEditDomains", "1")
        SetOption("acme", "WebAdmin-CanEditCampaigns", "1 ")
        Assert.True(Features.CanEditMailboxeSize("acme"))
        Assert.True(Features.CanEditDomains("acme"))
        Assert.True(Features.CanEditCampaigns("acme"))
        Assert.True(Features.CanAddCampaign("acme"))
        SetOption("acme", "WebAdmin-CanEditDomains", "yes")
        Assert.False(Features.CanEditDomains("acme"))
    End Sub

    <Fact>
    Public Sub DirectoryEntriesArePermittedUnlessRestricted()
        ' Unset means allowed; 0, or a value that trims to empty, means refused.
        Assert.True(Features.CanEditDirectoryEntries("acme"))
        SetOption("acme", "WebAdmin-CanEditDirectoryEntries", "1")
        Assert.True(Features.CanEditDirectoryEntries("acme"))
        SetOption("acme", "WebAdmin-CanEditDirectoryEntries", "0")
        Assert.False(Features.CanEditDirectoryEntries("acme"))
        SetOption("acme", "WebAdmin-CanEditDirectoryEntries", " ")
        Assert.False(Features.CanEditDirectoryEntries("acme"))
    End Sub

End Class

''' <summary>Job 5: session rights and menus.</summary>
Public Class SessionRightsTests
    Inherits TestEnvironment

    <Fact>
    Public Sub RightsComeFromTheSession()
        ' NewSession takes a user name and a postoffice. Both are given in mixed case to show the
        ' checks ignore case.
        Dim oAdmin = NewSession("admin", "Acme")
        Dim oSysadmin = NewSession("SysAdmin", Nothing)
        ' Rights come back upper-cased, and a session without a user gives an empty string.
        Assert.Equal("ADMIN", Features.GetLoggedInUserRights(oAdmin))
        Assert.Equal("", Features.GetLoggedInUserRights(NewSession(Nothing, "acme")))
        Assert.True(Features.UserIsADMIN(oAdmin))
        Assert.False(Features.UserIsSYSADMIN(oAdmin))
        Assert.True(Features.UserIsSYSADMIN(oSysadmin))
        ' An ADMIN reaches only its own postoffice and not an empty name, while SYSADMIN reaches
        ' another postoffice too.
        Assert.True(Features.HasAccessToPostoffice(oAdmin, "acme"))
        Assert.False(Features.HasAccessToPostoffice(oAdmin, "other"))
        Assert.False(Features.HasAccessToPostoffice(oAdmin, ""))
        Assert.True(Features.HasAccessToPostoffice(oSysadmin, "other"))
        Assert.Equal(1L, Features.GetCampaignManagementEnabled(oSysadmin))
        Assert.Equal(0L, Features.GetCampaignManagementEnabled(oAdmin))
    End Sub

    <Fact>
    Public Sub PostofficeUsersSeeWhatTheirSwitchesAllow()
        Dim oAdmin = NewSession("ADMIN", "acme")
        ' Mailboxes is shown to a postoffice admin by default. Campaigns, Branding, the server
        ' menus and an unknown feature are not.
        Assert.True(Features.FeatureIsAdvertised("Mailboxes", oAdmin))
        Assert.False(Features.FeatureIsAdvertised("Campaigns", oAdmin))
        Assert.False(Features.FeatureIsPermitted("Branding", oAdmin, False))
        Assert.False(Features.FeatureIsPermitted("ServerAdminMenu", oAdmin, False))
        Assert.False(Features.FeatureIsPermitted("nosuch", oAdmin, False))
        ' Campaigns needs the server-wide subscription switch, and Branding is permitted once its
        ' postoffice option holds 2.
        SetValue(OPTIONS_KEY, "Campaign Subscription Enabled", 1)
        SetOption("acme", "WebAdmin-Branding", "2")
        Assert.Equal(1L, Features.GetCampaignSubscriptionEnabled(oAdmin))
        Assert.True(Features.FeatureIsAdvertised("Campaigns", oAdmin))
        Assert.True(Features.FeatureIsPermitted("CampaignSubscription", oAdmin, False))
        Assert.True(Features.FeatureIsPermitted("Branding", oAdmin, False))

        ' DKIM management needs both the server switch and the postoffice's domain editing option.
        Assert.False(Features.FeatureIsPermitted("DKIMManagement", oAdmin, False))
        SetValue(OPTIONS_KEY, "DKIM Management Enabled", 1)
        SetOption("acme", "WebAdmin-CanEditDomains", "1")
        Assert.True(Features.FeatureIsPermitted("DKIMManagement", oAdmin, False))
        ' The directory feature needs both the option and the Enterprise edition; the option alone
        ' is not enough.
        SetOption("acme", "WebAdmin-CanEditDirectoryEntries", "1")
        Assert.False(Features.FeatureIsPermitted("Directory", oAdmin, False))
        SetEdition(ProductEdition.Enterprise)
        Assert.True(Features.FeatureIsPermitted("Directory", oAdmin, False))
    End Sub

    <Fact>
    Public Sub SysadminMenusNeedVersionEditionAndSwitch()
        Dim oSysadmin = NewSession("SYSADMIN", Nothing)
        ' The server menus need the System Admin switch and this product version, and then the
        ' edition decides.
        SetValue(OPTIONS_KEY, "System Admin Enabled", 1)
        SetValue(PRODUCT_KEY, "Version", "8.2")
        Assert.False(Features.FeatureIsAdvertised("Campaigns", oSysadmin))
        Assert.True(Features.FeatureIsAdvertised("Mailboxes", oSysadmin))
        Assert.False(Features.ServerAdminMenuEnabled(oSysadmin))
        Assert.False(Features.ServerUsageMenuEnabled(oSysadmin))
        ' Under Standard only the usage menu is permitted. Enterprise also opens the admin menu
        ' and Campaigns to the sysadmin.
        SetEdition(ProductEdition.Standard)
        Assert.False(Features.ServerAdminMenuEnabled(oSysadmin))
        Assert.True(Features.FeatureIsPermitted("ServerUsageMenu", oSysadmin, True))
        SetEdition(ProductEdition.Enterprise)
        Assert.True(Features.FeatureIsAdvertised("Campaigns", oSysadmin))
        Assert.True(Features.FeatureIsPermitted("ServerAdminMenu", oSysadmin, True))
        ' An ADMIN session does not get the admin menu. With version 7.5 the sysadmin loses both
        ' menus again.
        Assert.False(Features.ServerAdminMenuEnabled(NewSession("ADMIN", "acme")))
        SetValue(PRODUCT_KEY, "Version", "7.5")
        Assert.False(Features.ServerAdminMenuEnabled(oSysadmin))
        Assert.False(Features.ServerUsageMenuEnabled(oSysadmin))
    End Sub

End Class

''' <summary>Job 6: edition and server switches, with the stand-in's default edition and one set by the test.</summary>
Public Class EditionTests
    Inherits TestEnvironment

    <Fact>
    Public Sub SwitchesFollowTheEdition()
        ' The two switches are set from the start but read as 0 until the edition allows them.
        SetValue(OPTIONS_KEY, "Distributions Enabled", 1)
        SetValue(OPTIONS_KEY, "SMS List Enabled", 1)
        ' With the environment's default edition, neither edition check passes.
        Assert.False(Features.IsEnterpriseInstalled())
        Assert.False(Features.IsProfessionalOrGreaterInstalled())
        Assert.Equal(0L, Features.GetDistributionsEnabled())
        Assert.Equal(0L, Features.SMSAddressListEnabled())
        ' Traced per value: Standard passes IsProfessionalOrGreaterInstalled only. Professional
        ' passes IsEnterpriseInstalled and releases both switches. Service passes neither check.
        SetEdition(ProductEdition.Standard)
        Assert.False(Features.IsEnterpriseInstalled())
        Assert.True(Features.IsProfessionalOrGreaterInstalled())
        SetEdition(ProductEdition.Professional)
        Assert.True(Features.IsEnterpriseInstalled())
        Assert.Equal(1L, Features.GetDistributionsEnabled())
        Assert.Equal(1L, Features.SMSAddressListEnabled())
        SetEdition(ProductEdition.Service)
        Assert.False(Features.IsEnterpriseInstalled())
        Assert.False(Features.IsProfessionalOrGreaterInstalled())
    End Sub

    <Fact>
    Public Sub ReadsServerSwitchesAndOptionValues()
        ' The DKIM switch reads 0 when unset and 1 once set.
        Assert.Equal(0L, Features.GetDKIMManagementEnabled())
        SetValue(OPTIONS_KEY, "DKIM Management Enabled", 1)
        Assert.Equal(1L, Features.GetDKIMManagementEnabled())
        SetOption("acme", "WebAdmin-MaxLists", "5")
        ' With a first argument of 1 the postoffice option comes back as the number 5. An unset
        ' key gives 0, and so does the same key with a first argument of 2.
        Assert.Equal(5L, Features.GetOptionValue(1, "acme", "WebAdmin-MaxLists"))
        Assert.Equal(0L, Features.GetOptionValue(1, "acme", "Unset"))
        Assert.Equal(0L, Features.GetOptionValue(2, "acme", "WebAdmin-MaxLists"))
    End Sub

End Class
