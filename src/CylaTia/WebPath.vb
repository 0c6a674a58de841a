Imports System.Web

Namespace CylaTia
Public Class Reconnect
    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Purpose:
    'Prevent the onload event of the page able to load the logoffpage on unexpected situation.
    'For example, if user use the browser's back button to navigate through the WebMailPro pages,
    'it may simply text the page until the session has timed out and the webmailLogoff page is displayed.
    'Alerts the user before the session times out.
    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetReconnectScript(ByVal iSessionTimeout As Integer, ByVal sReconnectPage As String, ByVal sAlertPrompt As String, ByVal sAlertSoundPath As String) As String
        Dim sNewScript As String

        Dim iReconnectTime As Integer

        ' iSessionTimeout is in minutes, and the prompt fires 30 seconds before it runs out. For
        ' example, 20 minutes gives 1,170,000 ms. A value of 0.5 minutes or less gives an interval
        ' of zero or less.
        iReconnectTime = iSessionTimeout * 60000 - 30000
        sNewScript = "<script type='text/javascript'>"

        sNewScript = sNewScript & "var count=0;  // Number of reconnects" & vbCrLf

        sNewScript = sNewScript & "function Reconnect(){" & vbCrLf
        sNewScript = sNewScript & vbTab & "var refresh;" & vbCrLf
        ' The page must have an element with id BGSOUND_ID. The three string arguments are put
        ' into the script as they are, so a quote matching the one around them, or a line break,
        ' ends the string early.
        sNewScript = sNewScript & vbTab & "document.all['BGSOUND_ID'].src='" & sAlertSoundPath & "';  // play a sound" & vbCrLf
        sNewScript = sNewScript & vbTab & "refresh = confirm(""" & sAlertPrompt & """);" & vbCrLf
        sNewScript = sNewScript & vbTab & "var img = new Image(1, 1);" & vbCrLf
        sNewScript = sNewScript & vbTab & "if (refresh==true)" & vbCrLf
        sNewScript = sNewScript & vbTab & "{" & vbCrLf
        ' Loading the page through an Image object sends the request without leaving the current
        ' page.
        sNewScript = sNewScript & vbTab & vbTab & "img.src = '" & sReconnectPage & "';" & vbCrLf 'an empty page to restart the timer.
        sNewScript = sNewScript & vbTab & vbTab & "count++;" & vbCrLf

        sNewScript = sNewScript & vbTab & vbTab & "window.status = ""Server Refreshed "" + count.toString() + "" time(s)"";" & vbCrLf
        sNewScript = sNewScript & vbTab & "}" & vbCrLf
        sNewScript = sNewScript & "}" & vbCrLf

        ' Because setInterval is used, the prompt comes back every period whether or not the user
        ' accepted it.
        sNewScript = sNewScript & "window.setInterval(""Reconnect()"", " & iReconnectTime.ToString & ");" & vbCrLf
        sNewScript = sNewScript & "</script>" & vbCrLf

        Return sNewScript
    End Function
End Class


Public Class WebPath
    ''' <summary>
    ''' This must always match the length of FORMS_WORD.
    ''' </summary>
    Const FORMS_WORD_LEN = 5 'Length of space and the word Forms.
    Const FORMS_WORD = "Forms" 'Value to be used.
    Dim vDirName As String = ""


    Public Function GetFormsWebPath(ByVal oRequest As HttpRequest) As String

        Dim wordPosn As Integer
        Dim vDirNamePos As Integer

        'Get the application name.
        Dim qDirPath As String = oRequest.Path

        'find the word (Forms) after the application name in the virtual directory path
        wordPosn = InStr(LCase(qDirPath), "/" & LCase(FORMS_WORD) & "/", CompareMethod.Text)
        If wordPosn > 0 Then
            vDirNamePos = wordPosn + 1
            ' InStr is 1-based, so Left keeps "Forms" plus one more character. For example,
            ' "/meadmin/Forms/x.aspx" finds position 10 and returns "/meadmin/Forms/". Only a whole
            ' "/Forms/" segment matches, ignoring case, so "/platforms/" does not.
            GetFormsWebPath = Left(qDirPath, (vDirNamePos + FORMS_WORD_LEN))
            Exit Function
        End If
        'did not find the word (Forms) after the application name 
        'in the virtual directory path.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a relative path. If the file is missing, the part before "/skins/" is lowercased and
    ''' "/skins/Mondo/" is added to it, and that fallback is not checked for existence. For example,
    ''' "/MEAdmin/Skins/Blue/" with "a.css" becomes "/meadmin/skins/Mondo/a.css".
    ''' </summary>
    Shared Function GetSkinFile(ByVal sVirtualDirectory As String, ByVal sFileName As String, ByVal Server As HttpServerUtility) As String
        Dim sRel As String
        If String.IsNullOrEmpty(sVirtualDirectory) Then
            sVirtualDirectory = ""
        End If
        sRel = sVirtualDirectory & sFileName
        If Not IO.File.Exists(Server.MapPath(sRel)) Then
            'root, check for a mondo version instead
            Dim s() As String = sVirtualDirectory.ToLower.Split(New String() {"/skins/"}, StringSplitOptions.None)
            sRel = s(0) & "/skins/Mondo/" & sFileName

        End If

        Return sRel

    End Function

    Shared Function GetApplicationVirtualDirectoryName(ByVal oRequest As HttpRequest, ByVal BaseName As String, Optional ByVal DefaultValue As String = "/meadmin") As String

        ' Purpose : To Obtain the server Context
        '
        'Inputs:  oRequest : HTPRequest object reference
        'Outputs:  Returns : String containing the sever context.


        Dim lAdminLocation As Integer

        ' Every error is skipped and the function goes on, so the default is set first to be the
        ' result if the lookup fails.
        On Error Resume Next

        GetApplicationVirtualDirectoryName = DefaultValue  ' if all else fails...

        Dim sTempPath As String = Replace(oRequest.Url.ToString, "\", "/")

        ' Find out where we are within the path
        ' Default is case-insensitive
        lAdminLocation = InStr(1, sTempPath, "/" & BaseName, CompareMethod.Text)

        ' If we weren't found at the root level, do we find ourself at some other Virtual Directory?
        Dim HostPos As Integer
        ' HostPos is the length of the scheme prefix, so a slash at or before it belongs to "//"
        ' and is not part of a path.
        If InStr(sTempPath, "https://") = 1 Then
            HostPos = 8
        ElseIf InStr(sTempPath, "http://") = 1 Then
            HostPos = 7
        Else
            HostPos = 0
        End If

        If lAdminLocation > 1 Then
            Dim k As Integer = lAdminLocation - 1

            While k >= 1
                If k <= HostPos Then
                    ' If its just a host header, no dir path, then just return "".
                    Return ""
                End If

                If Mid(sTempPath, k, 1) = "/" Then
                    ' Found start point. (HOST)
                    ' If found, the Alias is the start path up to the lAdminLocation path.
                    GetApplicationVirtualDirectoryName = Mid(sTempPath, k, lAdminLocation - k)
                    'exit when found.
                    Exit Function
                Else
                    k = k - 1
                End If

            End While

            'Didnt find a valid path so return the default.
            GetApplicationVirtualDirectoryName = DefaultValue

        End If


    End Function

    Public Function GetVirtualDirectoryName(ByVal oRequest As HttpRequest, ByVal BaseName As String, Optional ByVal DefaultValue As String = "/meadmin") As String
        ' The first result is cached per instance, and later arguments are ignored. A result of ""
        ' is not cached, so it is worked out again on every call.
        If String.IsNullOrEmpty(vDirName) Then
            vDirName = GetApplicationVirtualDirectoryName(oRequest, BaseName, DefaultValue)
        End If
        Return vDirName
    End Function

End Class
End Namespace
