''' <summary>Job 19: form validation and page scripts.</summary>
Public Class PageScriptsTests
    Inherits TestEnvironment

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with empty output.
    ''' </summary>
    Private ReadOnly Output As New IO.StringWriter
    Private ReadOnly Response As New HttpResponse(Output)

    ''' <summary>
    ''' The browser name goes into the capabilities table, which is what the browser checks read.
    ''' </summary>
    Private Shared Function NewRequest(ByVal Query As String, Optional ByVal Browser As String = "Firefox") As HttpRequest
        Dim oRequest As New HttpRequest("", "http://localhost/meadmin/Forms/edit.aspx", Query)
        oRequest.Browser = New HttpBrowserCapabilities With {.Capabilities = New Hashtable From {{"browser", Browser}}}
        Return oRequest
    End Function

    <Fact>
    Public Sub ChecksTheFormTokens()
        Utilities.WriteFormValidationField(Response, "S1", "T1")
        ' Writes the session id and the validation token as two hidden inputs.
        Assert.Equal("<input name=""ME_SID"" type=""hidden"" value=""S1""/><input name=""ME_VALIDATIONTOKEN"" type=""hidden"" value=""T1""/>", Output.ToString())
        Dim oErrors As New IO.StringWriter
        ' Console.Error is redirected so the failures' log lines can be counted, and restored in
        ' Finally even when an assertion fails.
        Dim oOldError As IO.TextWriter = Console.Error
        Console.SetError(oErrors)
        Try
            ' A matching pair passes and logs nothing; a wrong or missing value in either field
            ' fails.
            Assert.False(Utilities.FormValidationFailed(NewRequest("ME_SID=S1&ME_VALIDATIONTOKEN=T1"), "S1", "T1"))
            Assert.Equal("", oErrors.ToString())
            Assert.True(Utilities.FormValidationFailed(NewRequest("ME_SID=S2&ME_VALIDATIONTOKEN=T1"), "S1", "T1"))
            Assert.True(Utilities.FormValidationFailed(NewRequest("ME_SID=S1&ME_VALIDATIONTOKEN=T2"), "S1", "T1"))
            Assert.True(Utilities.FormValidationFailed(NewRequest("ME_SID=S1"), "S1", "T1"))
            Assert.True(Utilities.FormValidationFailed(NewRequest("ME_VALIDATIONTOKEN=T1"), "S1", "T1"))
        Finally
            Console.SetError(oOldError)
        End Try
        ' Each of the four failures logs one line, and the first starts with the application and
        ' the request path and query.
        Assert.Equal(4, oErrors.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.StartsWith("CylaTia: FormValidationFailed (WebAdmin): /meadmin/Forms/edit.aspx?ME_SID=S2", oErrors.ToString())

        Output.GetStringBuilder().Clear()
        ' A matching token writes nothing, while a mismatch writes the login message to the
        ' response.
        Utilities.SessionTokenCheck(Response, NewRequest("ME_VALIDATIONTOKEN=T1"), "T1")
        Assert.Equal("", Output.ToString())
        Utilities.SessionTokenCheck(Response, NewRequest("ME_VALIDATIONTOKEN=T2"), "T1")
        Assert.Equal("Invalid request. Please log in.", Output.ToString())
    End Sub

    <Fact>
    Public Sub WritesScriptsForTheBrowser()
        ' Both IE and InternetExplorer count for IsInternetExplorer; the default browser name does
        ' not.
        Assert.True(Utilities.IsInternetExplorer(NewRequest("", "IE")))
        Assert.True(Utilities.IsInternetExplorer(NewRequest("", "InternetExplorer")))
        Assert.False(Utilities.IsInternetExplorer(NewRequest("")))
        ' For that browser, the dialog returns true to its caller. Otherwise it asks the opener to
        ' refresh its list, if the opener has RefreshList, and then closes.
        Utilities.RefreshAndClose(Response, NewRequest("", "IE"))
        Assert.Equal("<script>window.returnValue = true;window.close();</script>", Output.ToString())
        Output.GetStringBuilder().Clear()
        Utilities.RefreshAndClose(Response, NewRequest(""))
        Assert.Equal("<script>if (window.opener.RefreshList) window.opener.RefreshList();window.close();</script>", Output.ToString())
        Output.GetStringBuilder().Clear()
        Call New Utilities().CloseDialog(Response)
        Assert.Equal("<html><body onload='self.close();'></body></html>", Output.ToString())

        ' The control sits in a naming container, as in a user control; the page renders its form.
        Dim oPage As New UI.Page With {.EnableEventValidation = False}
        Dim oForm As New UI.HtmlControls.HtmlForm With {.ID = "Edit"}
        Dim oDetails As New UI.UserControl With {.ID = "Details"}
        Dim oControl As UI.Control = New UI.WebControls.TextBox With {.ID = "Mailbox"}
        oPage.Controls.Add(oForm)
        oForm.Controls.Add(oDetails)
        oDetails.Controls.Add(oControl)
        ' The focus script must use the client ID, which includes the naming container. The
        ' rendered form is therefore checked for Details_Mailbox in both the input and the script.
        Call New Utilities().Control_SetFocus(oPage, oControl)
        Dim oHtml As New IO.StringWriter
        oForm.RenderControl(New UI.HtmlTextWriter(oHtml))
        Assert.Contains("id=""Details_Mailbox""", oHtml.ToString())
        Assert.Contains("document.getElementById('Details_Mailbox')", oHtml.ToString())
    End Sub

End Class

''' <summary>Job 24: web paths and client detection.</summary>
Public Class WebPathTests

    <Fact>
    Public Sub WorksOutPathsFromTheRequest()
        Dim w As New WebPath
        ' The Forms path is the folder of the requested page when it lies under Forms, and Nothing
        ' otherwise.
        Assert.Equal("/meadmin/Forms/", w.GetFormsWebPath(New HttpRequest("", "http://localhost/meadmin/Forms/edit.aspx", "")))
        Assert.Null(w.GetFormsWebPath(New HttpRequest("", "http://localhost/meadmin/default.aspx", "")))
        ' The virtual directory is the path before the application folder, matched in any case. An
        ' application at the root gives an empty string, and a path without that folder gives the
        ' supplied default.
        Assert.Equal("/vdir", WebPath.GetApplicationVirtualDirectoryName(New HttpRequest("", "http://localhost/vdir/meadmin/Forms/edit.aspx", ""), "MEAdmin"))
        Assert.Equal("", WebPath.GetApplicationVirtualDirectoryName(New HttpRequest("", "https://localhost/meadmin/edit.aspx", ""), "meadmin"))
        Assert.Equal("/admin", WebPath.GetApplicationVirtualDirectoryName(New HttpRequest("", "http://localhost/other/edit.aspx", ""), "meadmin", "/admin"))
        ' The second call on the same object is expected to return the name worked out by the
        ' first, although this request has another folder before meadmin.
        Assert.Equal("/vdir", w.GetVirtualDirectoryName(New HttpRequest("", "http://localhost/vdir/meadmin/x.aspx", ""), "meadmin"))
        Assert.Equal("/vdir", w.GetVirtualDirectoryName(New HttpRequest("", "http://localhost/other/meadmin/x.aspx", ""), "meadmin"))

        Dim oContext As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
        ' The skin path is rebuilt in lower case with the Mondo skin folder in place of Blue; with
        ' no base path it starts at /skins.
        Assert.Equal("/meadmin/skins/Mondo/a.css", WebPath.GetSkinFile("/MEAdmin/Skins/Blue/", "a.css", oContext.Server))
        Assert.Equal("/skins/Mondo/a.css", WebPath.GetSkinFile(Nothing, "a.css", oContext.Server))
    End Sub

    <Fact>
    Public Sub WritesTheReconnectScriptAndDetectsDevices()
        Dim sScript As String = New Reconnect().GetReconnectScript(20, "keepalive.aspx", "Stay logged in?", "ding.wav")
        ' The interval is the session timeout less 30 seconds, in milliseconds: (20 × 60 − 30) ×
        ' 1000 = 1170000.
        Assert.Contains("window.setInterval(""Reconnect()"", 1170000);", sScript)
        Assert.Contains("img.src = 'keepalive.aspx';", sScript)
        Assert.Contains("refresh = confirm(""Stay logged in?"");", sScript)
        ' The sound is played by setting the source of the BGSOUND_ID element.
        Assert.Contains("document.all['BGSOUND_ID'].src='ding.wav';", sScript)

        Dim oRequest As New HttpRequest("", "http://localhost/", "")
        oRequest.Browser = New HttpBrowserCapabilities With {.Capabilities = New Hashtable From {{"isMobileDevice", "false"}}}
        ' IsDesktop is the opposite of the browser's isMobileDevice capability.
        Assert.True(New DeviceCapabilities(oRequest).IsDesktop)
        oRequest.Browser = New HttpBrowserCapabilities With {.Capabilities = New Hashtable From {{"isMobileDevice", "true"}}}
        Assert.False(New DeviceCapabilities(oRequest).IsDesktop)
    End Sub

End Class
