<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own configuration, application and mail root directories, with the
''' registry values under SOFTWARE\CylaTia\CylaTia pointed at them, and the stand-in's edition
''' back at Unknown.
''' </summary>
Public MustInherit Class TestEnvironment
    Implements IDisposable

    ''' <summary>
    ''' SetValue writes under LocalMachine, so these keys are all HKEY_LOCAL_MACHINE paths.
    ''' </summary>
    Protected Const PRODUCT_KEY As String = "SOFTWARE\CylaTia\CylaTia"
    Protected Const OPTIONS_KEY As String = "SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options"
    Protected Const WEBMAIL_KEY As String = "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options"
    Protected Const AUTH_KEY As String = "SOFTWARE\CylaTia\CylaTia\Providers\Authentication"
    ''' <summary>
    ''' The GUID makes Root unique. xUnit builds a new class instance per test, so each test gets
    ''' fresh directories.
    ''' </summary>
    Protected ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly ConfigDir As String = Root & "/config"
    Protected ReadOnly AppDir As String = Root & "/app"
    Protected ReadOnly MailRoot As String = Root & "/mail"

    Protected Sub New()
        ' Clears the whole tree first so values from an earlier test do not leak in; False means
        ' an absent key is not an error. Tests share this one key, which is why parallel runs are
        ' disabled for the assembly.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CylaTia", False)
        For Each sDir As String In {ConfigDir, AppDir, MailRoot}
            IO.Directory.CreateDirectory(sDir)
        Next
        ' These three values point the code under test at this test's own directories.
        SetValue(PRODUCT_KEY, "Configuration Directory", ConfigDir)
        SetValue(PRODUCT_KEY, "Application Directory", AppDir)
        SetValue(PRODUCT_KEY, "Mail Root", MailRoot)
        ' Edition is shared state, so it is reset for every test.
        CylaTia.Administration.Licensing.Edition = CylaTia.Administration.Licensing.ProductEdition.Unknown
    End Sub

    Protected Shared Sub SetValue(ByVal Key As String, ByVal Name As String, ByVal Value As Object)
        ' CreateSubKey opens the key writable, creating any missing part of the path.
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(Key)
            oKey.SetValue(Name, Value)
        End Using
    End Sub

    ''' <summary>A session as the login page leaves it: AUTH_RIGHTS and AUTH_ACCOUNT, each unless Nothing.</summary>
    Protected Shared Function NewSession(ByVal Rights As String, ByVal Account As String) As HttpSessionState
        Dim oContext As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(oContext, New HttpSessionStateContainer("session", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Passing Nothing leaves the session key absent rather than storing an empty value.
        If Rights IsNot Nothing Then oContext.Session("AUTH_RIGHTS") = Rights
        If Account IsNot Nothing Then oContext.Session("AUTH_ACCOUNT") = Account
        Return oContext.Session
    End Function

    Protected Shared Sub SetOption(ByVal Account As String, ByVal Name As String, ByVal Value As String)
        ' The first argument "1" is passed as is for every option.
        Call New AdminOptions().SetSystemOption("1", Account, Name, Value)
    End Sub

    Protected Shared Sub SetEdition(ByVal Edition As CylaTia.Administration.Licensing.ProductEdition)
        CylaTia.Administration.Licensing.Edition = Edition
    End Sub

    Protected Shared Sub WriteLines(ByVal Path As String, ParamArray Lines() As String)
        IO.File.WriteAllLines(Path, Lines)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the registry tree and deletes Root recursively, with everything the test wrote
        ' beneath it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CylaTia", False)
        IO.Directory.Delete(Root, True)
    End Sub

End Class
