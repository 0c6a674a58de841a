''' <summary>Job 28: registry access through the project's wrapper.</summary>
Public Class RegistryAccessTests
    Inherits TestEnvironment

    <Fact>
    Public Sub ReadsWritesAndDefaults()
        Dim r As New RegistryAccess
        ' &H80000002 is the Win32 HKEY_LOCAL_MACHINE handle. Type 1 writes REG_SZ and type 4
        ' writes REG_DWORD, which is why "42" reads back as a number.
        Assert.True(r.UpdateKey(&H80000002, "SOFTWARE\CylaTia\CylaTia\Test", "Name", "value", 1))
        Assert.True(r.UpdateKey(&H80000002, "SOFTWARE\CylaTia\CylaTia\Test", "Count", "42", 4))
        ' The key path and value name are matched without regard to case.
        Assert.Equal("value", r.GetRegistryString("SOFTWARE\cylatia\cylatia\test", "name"))
        Assert.Equal(42, RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Test", "Count"))
        Assert.Equal("", r.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Test", "Missing"))
        ' A missing value gives "" from GetRegistryString, or the supplied default from
        ' GetRegistryLong.
        Assert.Equal(7, RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Test", "Missing", 7))
        Assert.Equal(ConfigDir, RegistryAccess.GetRegistryString(PRODUCT_KEY, "Configuration Directory", "", ""))
    End Sub

End Class
