''' <summary>Job 7: admin options and password policy settings.</summary>
Public Class AdminOptionsTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ReadsRegistryOptionsAndKeepsSystemOptions()
        Dim o As New AdminOptions
        SetValue(OPTIONS_KEY, "Session Timeout", 30)
        SetValue(OPTIONS_KEY, "Login Banner", "Welcome")
        SetValue("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Bad Mail Notification Sender Address", "postmaster@acme.com")
        ' Options set in the registry come back by name, and an option never set reads as 0 when
        ' asked for as a number and "" as a string.
        Assert.Equal(30, o.GetOptionValue("Session Timeout", "acme", "jane"))
        Assert.Equal(0, o.GetOptionValue("Unset", "acme", "jane"))
        Assert.Equal("Welcome", o.GetOptionString("Login Banner", "", ""))
        Assert.Equal("", o.GetOptionString("Unset", "", ""))
        ' The bad-mail sender is read from the SMTP connector key, not from OPTIONS_KEY.
        Assert.Equal("postmaster@acme.com", o.GetSMTPBadMailAddress())

        ' System options are keyed by scope, query and value name: nothing stored yet gives "", a
        ' second set replaces the first rather than adding a row, the query matches ignoring case,
        ' and scope 2 finds nothing.
        Assert.Equal("", o.GetSystemOption("1", "acme", "WebAdmin-MaxLists"))
        Assert.True(o.SetSystemOption("1", "acme", "WebAdmin-MaxLists", "4"))
        Assert.True(o.SetSystemOption("1", "acme", "WebAdmin-MaxLists", "6"))
        Assert.Equal("6", o.GetSystemOption("1", "ACME", "WebAdmin-MaxLists"))
        Assert.Equal("", o.GetSystemOption("2", "acme", "WebAdmin-MaxLists"))
    End Sub

    <Fact>
    Public Sub PolicySettingsAreRawNumbers()
        ' With no status set the policy is off, and status 2 also counts as off; only 1 turns it
        ' on here.
        Assert.False(AdminOptions.PasswordPolicyStatus())
        SetValue(AUTH_KEY, "Auth Policy Status", 2)
        Assert.False(AdminOptions.PasswordPolicyStatus())
        SetValue(AUTH_KEY, "Auth Policy Status", 1)
        SetValue(AUTH_KEY, "Minimum Password Length", 8)
        SetValue(AUTH_KEY, "Password Policy Mixed Case", 1)
        SetValue(AUTH_KEY, "Password Policy Contains Numeric", 2)
        SetValue(AUTH_KEY, "Password Policy Contains Letter", 3)
        SetValue(AUTH_KEY, "Password Policy Contains Symbol", 4)
        Assert.True(AdminOptions.PasswordPolicyStatus())
        ' Each setting comes back as the number stored, so 2, 3 and 4 are not reduced to on or
        ' off.
        Assert.Equal(8, AdminOptions.GetPasswordPolicy_MiminumLength())
        Assert.Equal(1, AdminOptions.GetPasswordPolicy_MixedCase())
        Assert.Equal(2, AdminOptions.GetPasswordPolicy_HasNumeric())
        Assert.Equal(3, AdminOptions.GetPasswordPolicy_HasLetter())
        Assert.Equal(4, AdminOptions.GetPasswordPolicy_HasSymbol())
    End Sub

End Class
