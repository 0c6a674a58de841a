Imports System.IO

Namespace CylaTia
''' <summary>
''' Permission, limit and site-setting lookups for the web administration pages. Option values come
''' from SystemOption scopes and the WebAdmin registry key, and site settings come from
''' tab-separated files in the configuration directory.
''' </summary>
Public Class Features


#Region "Class variables"

  Const ForWriting As Int16 = 2
  Const ForReading As Int16 = 1

#End Region
#Region "Utilities"

  ''' <summary>
  ''' Encodes each UTF-16 code unit as one to three UTF-8 style bytes and returns the byte count.
  ''' The buffer starts at three bytes per character, the most one unit can take, and is trimmed at
  ''' the end. An empty string returns 0 and leaves Bytes as it was.
  ''' </summary>
  Private Function StrToBytes(ByRef Str As String, ByRef Bytes() As Byte) As Integer
    Dim PosStr As Integer
    Dim Code As Integer
    Dim NbBytes As Integer

    Dim StrLen As Integer

    StrLen = Len(Str)
    If StrLen = 0 Then
      ReDim Bytes(-1)
      Exit Function
    End If
    ReDim Bytes(StrLen * 3 - 1)
    For PosStr = 1 To StrLen
      ' The mask keeps Code in 0..&HFFFF. Each surrogate half lands in the three-byte branch, so a
      ' character above U+FFFF becomes two three-byte sequences.
      Code = AscW(Mid$(Str, PosStr, 1)) And &HFFFF&

      If Code <= &H7F Then
        Bytes(NbBytes) = Code
        NbBytes = NbBytes + 1

      ElseIf Code >= &H80& And Code <= &H7FF& Then

        ' Two-byte form: high five bits after &HC0, low six after &H80. For example U+00E9 gives
        ' &HE9 \ &H40 = 3 -> &HC3 and &HE9 And &H3F = &H29 -> &HA9.
        Bytes(NbBytes) = ((Code \ &H40&) Or &HC0&)
        Bytes(NbBytes + 1) = ((Code And &H3F) Or &H80)
        NbBytes = NbBytes + 2
      ElseIf Code >= &H800& And Code <= &HFFFF& Then

        ' Three-byte form: top four bits, middle six, low six. For example U+20AC gives &H20AC \
        ' &H1000 = 2 -> &HE2, then (&H20AC And &HFC0) \ &H40 = 2 -> &H82, then &H2C -> &HAC.
        Bytes(NbBytes) = (Code \ &H1000& Or &HE0&)
        Bytes(NbBytes + 1) = ((Code And &HFC0) \ &H40& Or &H80)
        Bytes(NbBytes + 2) = ((Code And &H3F) Or &H80)
        NbBytes = NbBytes + 3
      End If
    Next PosStr

    If NbBytes <> 0 Then
      ReDim Preserve Bytes(NbBytes - 1)
      StrToBytes = NbBytes
    End If
  End Function

  ''' <summary>
  ''' Turns each byte into one character through Chr, so bytes from StrToBytes come back as one
  ''' character per UTF-8 byte. ASCII text passes through unchanged. Chr maps values 128-255 through
  ''' the current code page, and any byte it fails on is skipped because of Resume Next.
  ''' </summary>
  Private Function BytesToStr(ByRef Bytes() As Byte) As String
    Dim PosBytes As Integer
    Dim Str As String = ""

    On Error Resume Next

    For PosBytes = 0 To UBound(Bytes)
      Str = Str & Chr(Bytes(PosBytes))
    Next PosBytes

    BytesToStr = Str

  End Function
#End Region
#Region "Features"

  Public Function Enabled(ByVal FeatureName As String, ByVal Account As String, ByVal User As String) As Boolean

    Dim Result As Long
    Result = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\WebAdmin\Options", FeatureName, 0, "")
    ' True only when the registry value is exactly 1. A missing value reads as 0.
    If Result = 1 Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  '''  Creates and option to display available languages on the provider login form
  ''' </summary>
  ''' <param name="HostName"></param>
  ''' <param name="Path"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function AvailableLanguages(ByVal HostName As String, ByVal Path As String) As String
    Dim szLine As String
    Dim Language As String
    Dim Token As String
    Dim oData As System.IO.StreamReader
    Dim bBytes() As Byte

    Dim Result As String = ""

    On Error GoTo Error_Handler

    'read the available languages
    If System.IO.File.Exists(Path & "\LANGUAGES.TAB") Then

      On Error Resume Next

      oData = System.IO.File.OpenText(Path & "\LANGUAGES.TAB")
      If Err.Number = 0 Then
        Do Until oData.Peek = -1
          szLine = oData.ReadLine
          Language = AdminErrors.MimeHelpers.GetSplitPart(szLine, vbTab, 1)
          Token = AdminErrors.MimeHelpers.GetSplitPart(szLine, vbTab, 2)

          StrToBytes(Token, bBytes)
          Token = BytesToStr(bBytes)

          If Len(Result) > 0 Then
            Result = Result & "<OPTION VALUE='" & Language & "'>" & Token & "</OPTION>"
          Else
            ' Each line is code, tab, display name. Only the first option written is marked
            ' SELECTED.
            Result = "<OPTION SELECTED VALUE='" & Language & "'>" & Token & "</OPTION>"
          End If
        Loop
        oData.Close()

        AvailableLanguages = Result
      Else
        ' The file exists but could not be opened.
        AvailableLanguages = ""
      End If
      oData = Nothing
      Exit Function
Error_Handler:
    Else
      AvailableLanguages = ""
      Exit Function
    End If
    On Error Resume Next
    AvailableLanguages = ""

  End Function
  ''' <summary>
  ''' Gets the available languages (from LANGUAGES.TAB) based on the root language folder containing resources
  ''' </summary>
  ''' <param name="sLangRoot">optional parameter to check for resourced based on the </param>
  ''' <param name="BaseName">optional parameter to check for language specific resources</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetAvailableLangData(Optional ByVal sLangRoot As String = "", Optional ByVal BaseName As String = "") As SortedList

    ' Returns a list of lower-cased language code to display name, or Nothing when the file is
    ' missing or cannot be opened. With no sLangRoot every line is excluded, so an empty list is
    ' returned.
    Dim r As RegistryAccess
    Dim l_str_Data As String
    Dim Language As String
    Dim Token As String
    Dim oData As IO.StreamReader
    Dim sAppDir As String
    Dim bBytes() As Byte

    Dim oSortedList As Sortedlist
    Dim fResourceFound As Boolean
    r = New RegistryAccess
    ' The file is read from the registry application directory, not from a caller-supplied path.
    sAppDir = r.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
    r = Nothing
    'read the available languages
    If File.Exists(sAppDir & "\LANGUAGES.TAB") Then

      On Error Resume Next

      oData = IO.File.OpenText(sAppDir & "\LANGUAGES.TAB")

      If Err.Number = 0 And Not oData Is Nothing Then
        oSortedList = New SortedList
        Do Until oData.Peek = -1
          l_str_Data = oData.ReadLine
          Language = AdminErrors.MimeHelpers.GetSplitPart(l_str_Data, vbTab, 1)
          Token = AdminErrors.MimeHelpers.GetSplitPart(l_str_Data, vbTab, 2)

          fResourceFound = True
          If Len(sLangRoot) > 0 Then
            If BaseName = "" Then
              If Not Directory.Exists(sLangRoot & "\" & Language) Then
                fResourceFound = False
              End If
            Else
              ' The map name uses the code as written in the file. For BaseName "default" and code
              ' "EN" the file is WebAdmin-default.net-tokens-EN.map in the application directory.
              If Not File.Exists(sAppDir & "\" & "WebAdmin-" & BaseName & ".net-tokens-" & Language & ".map") Then
                fResourceFound = False
              End If
            End If
          Else
            fResourceFound = False
          End If

          If fResourceFound Then
            StrToBytes(Token, bBytes)
            Token = BytesToStr(bBytes)
            StrToBytes(Language, bBytes)
            Language = LCase(BytesToStr(bBytes))
            ' SortedList.Add throws on a duplicate key. Under Resume Next that line is skipped, so
            ' the first entry for a code, ignoring case, is kept.
            oSortedList.Add(Language, Token)
          End If
        Loop

        oData.Close()

        Return oSortedList

      End If

    End If

    Return Nothing

  End Function
  Public Function AvailableSkins(ByVal HostName As String, ByVal Path As String) As String
    '''ByVal HostName as String
    '''ByVal Path as String
    '''Returns AvailableSkins as String

    Dim szData As String
    Dim Result As String = ""
    Dim fp As Long
    Dim fpSkin As DirectoryInfo
    Dim fpNode As DirectoryInfo
    On Error GoTo Error_Handler

    ' SKINS.TAB, when present, replaces the folder listing. Its lines are joined with tabs exactly
    ' as read. Any error returns "".
    If System.IO.File.Exists(Path & "\SKINS.TAB") Then

      fp = FreeFile()
      FileOpen(fp, Path & "\SKINS.TAB", OpenMode.Input)
      Do Until EOF(fp)
        szData = LineInput(fp)
        If Len(Result) > 0 Then
          Result = Result & vbTab & szData
        Else
          Result = szData
        End If

      Loop
      FileClose(fp)

    Else
      fpSkin = New DirectoryInfo(Path)
      ' Without SKINS.TAB, every subfolder of Path is taken as a skin name.
      For Each fpNode In fpSkin.GetDirectories
        If Len(Result) > 0 Then
          Result = Result & vbTab & fpNode.Name
        Else
          Result = fpNode.Name
        End If

      Next
    End If

    AvailableSkins = Result
    Exit Function

Error_Handler:
    On Error Resume Next
    AvailableSkins = ""

  End Function
  ''' <summary>
  ''' Permits the setting of feature options ON A USER by USER basis.
  ''' This feature can be used to turn off these options for specific users
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <param name="sFeatureName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetAccountFeatureStatus(ByRef sAccount As String, ByRef sFeatureName As String) As Boolean

    Try
      Using sysopt As New CylaTia.Administration.SystemOption()
        sysopt.Scope = 1
        sysopt.Query = sAccount
        sysopt.ValueName = sFeatureName
        sysopt.GetOption()
        ' Only a trimmed "1" enables the feature. An unset value or any exception gives False.
        If Trim(sysopt.Value) = "1" Then
          Return True
        Else
          Return False
        End If

      End Using
    Catch ex As Exception
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Gets the local skin name from local version SITE-SKINS.TAB file; 
  ''' </summary>
  ''' <param name="SiteName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSiteSkinName(ByRef SiteName As String) As String
    Dim szData As String
    Dim Result As String = ""
    Dim szFileName As String

    Dim Stream As IO.StreamReader

    szFileName = ConfigPath() & "\SITE-SKINS.TAB"

    If File.Exists(szFileName) Then
      Stream = IO.File.OpenText(szFileName)
      Do Until Stream.Peek() = -1
        szData = Stream.ReadLine
        ' The line must start with the site name and a tab, so "site" does not match a line for
        ' "site2". The first match wins.
        If InStr(1, szData, SiteName & vbTab, CompareMethod.Binary) = 1 Then
          Result = Mid(szData, InStr(1, szData, vbTab, CompareMethod.Binary) + 1)
          Exit Do
        End If
      Loop
      Stream.Close()
      Stream = Nothing
    End If

    GetSiteSkinName = Result

  End Function
  Private Function ConfigPath() As String

  On Error GoTo Error_Handler
    ' On error this returns "". Callers then build paths such as "\SITE-LANGUAGE.TAB".
    Return CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")

Error_Handler:
    Err.Clear()
    Return ""
  End Function
  ''' <summary>
  ''' Get the displayed language on login
  ''' </summary>
  ''' <param name="SiteName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSiteLanguage(ByRef SiteName As String) As String
    Dim szData As String
    Dim Result As String = ""
    Dim szDefaultLanguage As String = ""
    Dim szFileName As String
    Dim Stream As IO.StreamReader

    szFileName = ConfigPath() & "\SITE-LANGUAGE.TAB"

    If File.Exists(szFileName) Then
      Stream = IO.File.OpenText(szFileName)
      Do Until Stream.Peek() = -1
        szData = Stream.ReadLine
        ' Unlike the skin and base lookups, the key must be followed by a tab, so this is an exact
        ' site match.
        If InStr(1, szData, SiteName & vbTab, CompareMethod.Binary) = 1 Then
          Result = Mid(szData, InStr(1, szData, vbTab, CompareMethod.Binary) + 1)
          Exit Do
        End If
        ' Later "default" lines overwrite earlier ones. Lines after a site match are never read,
        ' which is harmless because the site value wins.
        If InStr(1, szData, "default" & vbTab, CompareMethod.Binary) = 1 Then
          ' Store the default, incase theres no language specific for the selected language
          szDefaultLanguage = Mid(szData, InStr(1, szData, vbTab, CompareMethod.Binary) + 1)
        End If
      Loop
      Stream.Close()
      Stream = Nothing
    End If

    ' Precedence: site line first, then the default line, then "EN".
    If Result = "" Then
      If szDefaultLanguage = "" Then
        Return "EN"
      Else
        Return szDefaultLanguage
      End If
    Else
      Return Result
    End If

  End Function
  ''' <summary>
  ''' Get the language resource strings for the application based on the language selected
  ''' </summary>
  ''' <param name="SiteName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSiteBaseName(ByRef SiteName As String) As String

    ' Global Language Default
    Dim szDefaultBase As String
    Dim szData As String
    Dim Result As String

    ' Check the global default setting for the web
    szDefaultBase = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\WebAdmin\Options", "DefaultBase", "", "")

    ' Overide the global default if we have something
    If (Len(szDefaultBase) <= 0) Then
      Result = "default"
    Else
      Result = szDefaultBase
    End If

    Dim szFileName As String
    Dim Stream As IO.StreamReader
    szFileName = ConfigPath() & "\SITE-BASES.TAB"

    If File.Exists(szFileName) Then
      Stream = IO.File.OpenText(szFileName)
      Do Until Stream.Peek() = -1
        szData = Stream.ReadLine
        ' The site name and a tab, as in GetSiteSkinName.
        If InStr(1, szData, SiteName & vbTab, CompareMethod.Binary) = 1 Then
          Result = Mid(szData, InStr(1, szData, vbTab, CompareMethod.Binary) + 1)
          Exit Do
        End If
      Loop
      Stream.Close()
      Stream = Nothing
    End If
    Return Result
  End Function
  Public Function GetDataElement(ByRef oModule As String, ByRef Key As String) As String

    Dim szData As String
    Dim Result As String = ""
    Dim szFileName As String

    Dim Stream As IO.StreamReader

    ' The module name becomes the file name under the configuration directory. A missing file or
    ' missing key gives "".
    szFileName = ConfigPath() & "\" & oModule & ".TAB"

    If File.Exists(szFileName) Then

      Stream = IO.File.OpenText(szFileName)
      Do Until Stream.Peek() = -1
        szData = Stream.ReadLine
        If InStr(1, szData, Key & vbTab, CompareMethod.Binary) = 1 Then
          Result = Mid(szData, InStr(1, szData, vbTab, CompareMethod.Binary) + 1)
          Exit Do
        End If

      Loop

      Stream.Close()

      Stream = Nothing

      Return Result

    End If

    Return ""

  End Function
  ''' <summary>
  ''' Gets the status of the service (on/off)
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <param name="sMailbox"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetServiceStatus(ByRef sAccount As String, ByRef sMailbox As String) As Integer

    ' Returns 1 only when the postoffice is found, its Status is 1, and WebMail is permitted at
    ' both postoffice and mailbox scope. If the lookup does not return 1, that code is returned
    ' as-is. If the Status is not 1, the Status value is returned. Any exception returns 0.
    Dim nResult As Integer

    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        Using oPO As New CylaTia.Administration.Postoffice()

          ' Check Postoffice is available

          With oPO
            .Account = ""
            .Name = sAccount
            .Status = -1
          End With
          nResult = oPO.GetPostoffice()

          If (nResult = 1) Then
            ' Check Postoffice Status
            nResult = CInt(oPO.Status)
          End If


          ' Check if the feature is enabled
          If (nResult = 1) Then
            oSysOpt.Scope = 1
            oSysOpt.Query = sAccount
            oSysOpt.ValueName = "WebMail"
            ' A WebMail option that cannot be read counts as permitted. Only a stored value other
            ' than "1" turns it off.
            If (oSysOpt.GetOption() <> 1) Then
              nResult = 1
            ElseIf (Trim(oSysOpt.Value) = "1") Then
              nResult = 1
            Else
              nResult = 0
            End If

            If (nResult = 1) Then
              oSysOpt.Scope = 2
              ' Scope 2 is queried as account/mailbox, so a mailbox setting can switch off WebMail
              ' that the postoffice allows.
              oSysOpt.Query = sAccount & "/" & sMailbox
              oSysOpt.ValueName = "WebMail"
              If (oSysOpt.GetOption() <> 1) Then
                ' A stored "1" at mailbox scope takes the empty branch and leaves nResult at 1.
                nResult = 1
              ElseIf (Trim(oSysOpt.Value) = "1") Then
              Else
                nResult = 0
              End If

            End If

          End If

        End Using
      End Using
      Return nResult
    Catch ex As Exception
      Return 0
    End Try

  End Function
  ''' <summary>
  ''' Unlike WebMail, an unset WebAdmin-Enabled value denies access. Only a found postoffice with
  ''' Status 1 and the value "1" allows it.
  ''' </summary>
  Public Function WebAdminEnabled(ByVal sAccount As String) As Boolean
    Dim nRC As Long

    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        Using oPO As New CylaTia.Administration.Postoffice()

          ' Check Postoffice is available

          With oPO
            .Account = ""
            .Name = sAccount
            .Status = -1
          End With
          nRC = oPO.GetPostoffice()

          If (nRC = 1) Then
            ' Check Postoffice Status
            If (oPO.Status = 1) Then
              oSysOpt.Scope = 1
              oSysOpt.Query = sAccount
              oSysOpt.ValueName = "WebAdmin-Enabled"
              oSysOpt.GetOption()
              If (Trim(oSysOpt.Value) = "1") Then
                Return True
              Else
                Return False
              End If
            Else
              Return False
            End If
          Else
            Return False
          End If
        End Using
      End Using
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Gets maximum mailbox size (used when first adding mailbox)
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function MaxMailboxSize(ByVal sAccount As String) As Long
    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        oSysOpt.Scope = 1
        oSysOpt.Query = sAccount
        oSysOpt.ValueName = "WebAdmin-DefaultMailboxSize"
        oSysOpt.GetOption()
        ' An empty option falls back to the registry quota, which is -1 when unset. A non-numeric
        ' value or a missing Value throws, and the result is then 0.
        If (String.IsNullOrEmpty(oSysOpt.Value.Trim())) Then
          Return GetDefaultMailboxQuota()
        Else
          Return CLng(oSysOpt.Value)
        End If
      End Using
    Catch ex As Exception
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Gets maximum mailboxes
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function MaxMailboxes(ByVal sAccount As String) As Long
    Return GetSysOptValue(sAccount, "WebAdmin-MaxMailboxes", 0)
  End Function

  ''' <summary>
  ''' Gets default mailbox if the value has never been set.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetDefaultMailboxQuota() As Integer
    Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia", "Default Mailbox Quota", -1, "")
  End Function
  Private Shared Function GetSysOptValue(ByVal sAccount As String, ByVal Option_Name As String, ByVal DefaultReturnVal As Integer) As Long
    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        oSysOpt.Scope = 1
        oSysOpt.Query = sAccount
        oSysOpt.ValueName = Option_Name
        oSysOpt.GetOption()
        ' A non-numeric value makes CLng throw, and the default is returned.
        If (Not String.IsNullOrEmpty(oSysOpt.Value.Trim())) Then
          Return CLng(oSysOpt.Value)
        Else
          Return DefaultReturnVal
        End If
      End Using
    Catch ex As Exception
      Return DefaultReturnVal
    End Try
  End Function

  ''' <summary>
  ''' Gets maximum lists
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function MaxLists(ByVal sAccount As String) As Long
    Return GetSysOptValue(sAccount, "WebAdmin-MaxLists", 0)
  End Function

  ''' <summary>
  ''' Gets maximum list members
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function MaxListMembers(ByVal sAccount As String) As Long
    Return GetSysOptValue(sAccount, "WebAdmin-MaxListMembers", 0)
  End Function


  Private Shared Function GetCurrentMailboxCount(ByVal Account As String) As Long
    Dim lCount As Long

    Using oLogin As New CylaTia.Administration.Login()

      lCount = 0

      With oLogin
        .Account = Account
        .LastAttempt = -1
        .LastSuccessfulLogin = -1
        .LoginAttempts = -1
        .Password = ""
        .Rights = ""
        .Status = -1
        .UserName = ""
        .Description = ""
      End With

      ' Counts every login of the account. The filter fields are set again before each
      ' FindNextLogin, so every call runs with the same criteria as the first.
      If oLogin.FindFirstLogin() = 1 Then
        Do
          lCount += 1
          With oLogin
            .Account = Account
            .LastAttempt = -1
            .LastSuccessfulLogin = -1
            .LoginAttempts = -1
            .Password = ""
            .Rights = ""
            .Status = -1
            .UserName = ""
            .Description = ""
          End With
        Loop While oLogin.FindNextLogin = 1
      End If

      Return lCount

    End Using

  End Function
  Private Shared Function GetCurrentListCount(ByVal Account As String) As Long
    Dim lCount As Long

    lCount = 0

    Using oList As New CylaTia.Administration.List()

      With oList
        .AccountName = Account
        .ListName = ""
        .ListStatus = -1
        .ListType = -1
      End With
      ' Same pattern as the mailbox count: the criteria are restored before each FindNextList.
      If oList.FindFirstList() = 1 Then
        Do
          lCount = lCount + 1
          With oList
            .AccountName = Account
            .ListName = ""
            .ListStatus = -1
            .ListType = -1
          End With
        Loop While oList.FindNextList() = 1
      End If

    End Using

    GetCurrentListCount = lCount

  End Function

  ''' <summary>
  ''' Determines whether a new mailbox can be added
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanAddMailbox(ByVal sAccount As String) As Boolean
    If Not CanEditMailboxes(sAccount) Then Return False
    ' The limits default to 0 when unset or non-numeric. A postoffice with no
    ' WebAdmin-MaxMailboxes value can therefore never add a mailbox here. For example, 5 existing
    ' mailboxes with a limit of 5 gives False.
    If GetCurrentMailboxCount(sAccount) >= MaxMailboxes(sAccount) Then Return False
    Return True
  End Function

  Private Shared Function IsSYSADMIN(ByVal UserRights As String) As Boolean
    ' Needs both the Enterprise or Professional edition and a case-insensitive "SYSADMIN". This
    ' differs from UserIsSYSADMIN, which checks only the session rights.
    Return (Features.IsEnterpriseInstalled() AndAlso _
            String.Compare(UserRights, "SYSADMIN", True) = 0)
  End Function

  ''' <summary>
  ''' Determines whether a new mailbox can be added
  ''' </summary>
  ''' <param name="PostofficeName"></param>
  ''' <param name="UserRights"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CanAddMailbox(ByVal PostofficeName As String, _
                                ByVal UserRights As String) As Boolean
    ' Select Case True takes the first case that evaluates True. SYSADMIN is tested first, so it
    ' skips both the edit permission and the mailbox limit.
    Select Case True
      Case IsSYSADMIN(UserRights)
        Return True
      Case Not CanAddMailbox(PostofficeName)
        Return False
      Case Else
        Return True
    End Select
  End Function

  ''' <summary>
  ''' Determines whether a new list can be added
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanAddList(ByVal sAccount As String) As Boolean
    If Not CanEditLists(sAccount) Then Return False
    ' The same rule applies to lists. With no WebAdmin-MaxLists value, count >= 0 always holds, so
    ' CanAddList returns False.
    If GetCurrentListCount(sAccount) >= MaxLists(sAccount) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Determines whether a new group can be added / edited
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks>For future expansion - allows groups to be added or edited</remarks>
  Public Shared Function CanEditGroups(ByVal sAccount As String) As Boolean
    ' Always True, so CanAddGroups is always True as well.
    Return True
  End Function

  ''' <summary>
  ''' Determines whether a new group can be added
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanAddGroups(ByVal sAccount As String) As Boolean
    If Not CanEditGroups(sAccount) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Determines whether distribution lists can be edited by user
  ''' </summary>
  ''' <param name="sAccount">Either SYSADMIN, or postoffice account</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditLists(ByVal sAccount As String) As Boolean
    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        oSysOpt.Scope = 1
        oSysOpt.Query = sAccount
        oSysOpt.ValueName = "WebAdmin-CanEditLists"
        oSysOpt.GetOption()
        ' Only a trimmed "1" allows editing. An unset value or an exception denies.
        If Trim(oSysOpt.Value) <> "1" Then
          Return False
        Else
          Return True
        End If
      End Using
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Determines whether mailboxes can be edited by user
  ''' </summary>
  ''' <param name="sAccount">Either SYSADMIN, or postoffice account</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditMailboxes(ByVal sAccount As String) As Boolean
    Try
      Using oSysOpt As New CylaTia.Administration.SystemOption()
        oSysOpt.Scope = 1
        oSysOpt.Query = sAccount
        oSysOpt.ValueName = "WebAdmin-CanEditMailboxes"
        oSysOpt.GetOption()
        ' Only a trimmed "1" allows editing. An unset value or an exception denies.
        If Trim(oSysOpt.Value) <> "1" Then
          Return False
        Else
          Return True
        End If
      End Using
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Determines whether a new mailbox can be edited
  ''' </summary>
  ''' <param name="PostofficeName"></param>
  ''' <param name="UserRights"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditMailboxes(ByVal PostofficeName As String, _
                                          ByVal UserRights As String) As Boolean
    Select Case True
      Case IsSYSADMIN(UserRights)
        Return True
      Case Not CanEditMailboxes(PostofficeName)
        Return False
      Case Else
        Return True
    End Select

  End Function

  ''' <summary>
  ''' Determines whether a mailbox size can be edited.
  ''' </summary>
  ''' <param name="sAccount"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditMailboxeSize(ByVal sAccount As String) As Boolean
    Dim mbResult As Boolean

    Dim oSysOpt As New CylaTia.Administration.SystemOption()

    On Error GoTo Error_Handler

    oSysOpt.Scope = 1
    oSysOpt.Query = sAccount
    oSysOpt.ValueName = "WebAdmin-CanEditMailboxSize"
    oSysOpt.GetOption()
    If Trim(oSysOpt.Value) <> "1" Then
      mbResult = False
    Else
      mbResult = True
    End If

    oSysOpt = Nothing
    Return mbResult

Error_Handler:
    Return False
  End Function

  ''' <summary>
  ''' Determines whether domains can be edited by user
  ''' </summary>
  ''' <param name="sAccount">Either SYSADMIN, or postoffice account</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditDomains(ByVal sAccount As String) As Boolean
    Dim mbResult As Boolean

    Dim oSysOpt As New CylaTia.Administration.SystemOption()
    On Error GoTo Error_Handler

    oSysOpt.Scope = 1
    oSysOpt.Query = sAccount
    oSysOpt.ValueName = "WebAdmin-CanEditDomains"
    oSysOpt.GetOption()
    If Trim(oSysOpt.Value) <> "1" Then
      mbResult = False
    Else
      mbResult = True
    End If

    oSysOpt = Nothing

    Return mbResult

Error_Handler:
    Return False
  End Function


  ''' <summary>
  ''' Determines whether directory entries can be edited by user based on the SysOpt settings
  ''' </summary>
  ''' <param name="sAccount">Either SYSADMIN, or postoffice account</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditDirectoryEntries(ByVal sAccount As String) As Boolean
    ' Basically permit administration of directory entries unless there is an explict restriction in place
    ' If sAccount is "SYSADMIN", then this will return "", cos its not STORED as "SYSADMIN" - if you really
    ' want to play it safe, then you can go ahead and choose FALSE here instead of true, but this prevents
    ' someone from adding a new user, then giving them admin rights, and being able to administer without
    ' having to go and re-set this flag to true (if you leave the flag missing, it works across all accounts)

    Dim mbResult As Boolean

    Dim oSysOpt As New CylaTia.Administration.SystemOption()
    On Error GoTo Error_Handler

    oSysOpt.Scope = 1
    oSysOpt.Query = sAccount
    oSysOpt.ValueName = "WebAdmin-CanEditDirectoryEntries"
    oSysOpt.GetOption()
    ' The empty test uses the untrimmed value, so blank spaces fall through and deny. An error
    ' also permits, through Error_Handler.
    If oSysOpt.Value = "" Then
      mbResult = True
    ElseIf Trim(oSysOpt.Value) = "1" Then
      mbResult = True
    Else
      mbResult = False
    End If

    oSysOpt = Nothing
    Return mbResult

' Reached only through an error, because the Return above exits first. The same applies to the
' other Error_Handler labels in this class.
Error_Handler:
    Return True
  End Function

  Public Shared Function CanAddCampaign(ByVal sAccount As String) As Boolean
    If Not CanEditCampaigns(sAccount) Then Return False
    Return True
  End Function
  ''' <summary>
  ''' Indicated whether the logged in user (as a Postoffice user, not a SYSADMIN), has access to the cuurently provided Account name (postoffice)
  ''' </summary>
  ''' <param name="oSession"></param>
  ''' <param name="sPostofficeName"></param>
  ''' <returns></returns>
  ''' <remarks>oSession(AUTH_RIGHTS) is the rights of the currently logged in user</remarks>
  Public Shared Function HasAccessToPostoffice(ByRef oSession As System.Web.SessionState.HttpSessionState, _
                                               ByVal sPostofficeName As String) As Boolean
    ' SYSADMIN reaches every postoffice. Other users reach one only when AUTH_ACCOUNT equals the
    ' name, ignoring case. An empty or missing name always denies them.
    Return (UserIsSYSADMIN(oSession) OrElse _
            (Not String.IsNullOrEmpty(sPostofficeName) AndAlso _
            String.Compare(CType(oSession("AUTH_ACCOUNT"), String), sPostofficeName, True) = 0))
  End Function
  ''' <summary>
  ''' Indicates whether the provided User has the SYSADMIN rights that grants access for SYSADMIN.
  ''' </summary>
  ''' <param name="oSession"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function UserIsSYSADMIN(ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean

    ' Rights come upper-cased from GetLoggedInUserRights, so "sysadmin" also matches. No edition
    ' is checked here.
    Return (GetLoggedInUserRights(oSession) = "SYSADMIN")

  End Function
  ''' <summary>
  ''' Gets indication as to whether user is admin
  ''' </summary>
  ''' <param name="oSession"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function UserIsADMIN(ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean
    Return (GetLoggedInUserRights(oSession) = "ADMIN")
  End Function
  ''' <summary>
  ''' Gets the user rights for the postoffice
  ''' </summary>
  ''' <param name="oSession"></param>
  ''' <returns></returns>
  ''' <remarks>The oSession contains the user login details (from login screen)</remarks>
  Public Shared Function GetLoggedInUserRights(ByRef oSession As System.Web.SessionState.HttpSessionState) As String
    ' An absent AUTH_RIGHTS gives "", which matches neither SYSADMIN nor ADMIN.
    GetLoggedInUserRights = ""
    If Not oSession("AUTH_RIGHTS") Is Nothing Then
      GetLoggedInUserRights = UCase$(oSession("AUTH_RIGHTS"))
    End If
  End Function
  ''' <summary>
  ''' Indicates if DKIM management is available
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetDKIMManagementEnabled() As Long

    Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "DKIM Management Enabled", 0)

  End Function
  ''' <summary>
  ''' Campaign management is only available to SYSADMIN. By default, this is disabled as we dont have ENOUGH information in the product to make this usable.
  ''' ie: campaign status and reply details
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetCampaignManagementEnabled(ByRef oSession As System.Web.SessionState.HttpSessionState) As Long

    ' using UserIsSYSADMIN and not requiring Enterprise, because "IsEnterpriseInstalled" is for license checking, and if we have an Admin user, then we SHOULD have an Enterprise license
    If UserIsSYSADMIN(oSession) Then Return 1
    Return 0

  End Function
  ''' <summary>
  ''' Campaign management is ON by default. Postoffice users will see the Campaign Settings, but not Campaign Management (unless they have SYSADMIN rights)
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>Campaign management is ALWAYS provided by default - if not available, then no campaign information will be provided to plan subscribers.
  ''' Plan subscriber campaign info will still be avaiable based on other plan non-campaign settings.
  ''' This simply restricts access to the CAMPAIGN FEATURES in the plan.</remarks>
  Public Shared Function GetCampaignSubscriptionEnabled(ByRef oSession As System.Web.SessionState.HttpSessionState) As Long

    ' SYSADMIN users will see campaign settings, but also see campaign management

    If UserIsSYSADMIN(oSession) Then Return 1
    ' Non-SYSADMIN users depend on this registry switch, which is off when unset.
    Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "Campaign Subscription Enabled", 0)

  End Function
  Public Shared Function FeatureIsAdvertised(ByVal FeatureName As String, ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean
    Dim bIsSYSADMIN As Boolean

    bIsSYSADMIN = UserIsSYSADMIN(oSession)
    ' The result is always that of FeatureIsPermitted with the session's own SYSADMIN flag.
    FeatureIsAdvertised = False

    ' Postoffice users should see campaigns (but not campaign management)
    If Not FeatureIsAdvertised Then FeatureIsAdvertised = FeatureIsPermitted(FeatureName, oSession, bIsSYSADMIN)

  End Function
  ''' <summary>
  ''' Indicated whether a featre should be displayed - this is different to the "ENABLED", in that it takes info such as
  ''' the session user name, and displays differently
  ''' </summary>
  ''' <param name="FeatureName"></param>
  ''' <param name="oSession"></param>
  ''' <param name="bIsSYSADMIN">Passed in, as float in session is slow</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function FeatureIsPermitted(ByVal FeatureName As String, ByRef oSession As System.Web.SessionState.HttpSessionState, ByVal bIsSYSADMIN As Boolean) As Boolean
    ' Feature names are compared lower-cased. For a SYSADMIN, a name not listed below is
    ' permitted, while for anyone else it is refused.
    FeatureIsPermitted = False

    ' Allow "SYSADMIN" to administer servername and alerting senders, but these are not permitted for postoffice users
    If bIsSYSADMIN Then
      If FeatureName.ToLower = "serveradminmenu" Then
        Return ServerAdminMenuEnabled(oSession)
      ElseIf FeatureName.ToLower = "serverusagemenu" Then
        Return ServerUsageMenuEnabled(oSession)
      Else

        ' Permit access to other management functions unless disabled for this user:

        If Not IsEnterpriseInstalled() Then
          ' Only reached when the edition is neither Enterprise nor Professional. These features
          ' are then hidden even from SYSADMIN, and DKIM depends on its registry switch.
          Select Case FeatureName.ToLower
            Case "campaigns", _
                  "footermanagement", _
                  "directory", _
                  "smsaddresslist", _
                  "distributions"
              Return False
            Case "dkimmanagement"
              Return GetDKIMManagementEnabled() = 1
            Case Else
              Return True
          End Select
        Else
          Return True
        End If

      End If

    Else

      ' Disallow access to special "IF SYSADMIN" options altogether
      ' THIS MEANS THAT THIS FEATURE NEEDS TO BE ENABLED ON A USER BY USER basis
      ' NOT JUST "ENABLED" for the service to be delivered.

      Select Case FeatureName.ToLower
        Case "campaigns"
          Return GetCampaignSubscriptionEnabled(oSession) = 1
        Case "domains"
          Return True

        Case "campaignsubscription"
          ' this enables the panel to subscribe to campaigns
          Return GetCampaignSubscriptionEnabled(oSession) = 1

        Case "mailboxes"
          Return True
        Case "lists"
          Return True
        Case "groups"
          Return True
        Case "branding"
          ' GetOptionValue returns a Long that becomes Boolean here. Any nonzero value permits,
          ' not only "1" as in the Can... checks.
          Return GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-Branding")
        Case "dkimmanagement"
          ' = binds tighter than And, so this is Boolean And Long. True becomes -1, and any
          ' nonzero option value therefore yields True. And does not short-circuit, so both
          ' lookups always run.
          Return GetDKIMManagementEnabled() = 1 And GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-CanEditDomains")
        Case "footermanagement"
          ' Footer editing needs Standard, Professional or Enterprise, plus product version 8 or
          ' later, before the per-postoffice option is read.
          If (IsProfessionalOrGreaterInstalled() And CylaTia.Administration.modConfig.GetProductVersion("") >= 8) Then
            Return GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-CanEditFooter")
          Else
            Return False
          End If
        Case "directory"
          ' Bitwise And of Boolean and Long. This is True only when the edition check passes and
          ' the option is nonzero. Both sides are always evaluated.
          Return IsEnterpriseInstalled() And GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-CanEditDirectoryEntries")
        Case "distributions"
          Return GetDistributionsEnabled() = 1 And GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-CanEditLists")
        Case "smsaddresslist"
          Return SMSAddressListEnabled() = 1 And GetOptionValue(1, oSession("AUTH_ACCOUNT"), "WebAdmin-CanEditMailboxes")
        Case "serveradminmenu"
          Return ServerAdminMenuEnabled(oSession) And UserIsSYSADMIN(oSession)
        Case Else
          Return False
      End Select
    End If
  End Function
  ''' <summary>
  ''' Indicates whether categories can be edited by user
  ''' </summary>
  ''' <param name="sAccount">Either SYSADMIN, or postoffice account</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CanEditCampaigns(ByVal sAccount As String) As Boolean
    Dim mbResult As Boolean

    Dim oSysOpt As New CylaTia.Administration.SystemOption()
    On Error GoTo Error_Handler

    oSysOpt.Scope = 1
    oSysOpt.Query = sAccount
    oSysOpt.ValueName = "WebAdmin-CanEditCampaigns"
    oSysOpt.GetOption()
    If Trim(oSysOpt.Value) <> "1" Then
      mbResult = False
    Else
      mbResult = True
    End If

    oSysOpt = Nothing
    Return mbResult

Error_Handler:
    Return False
  End Function

  ''' <summary>
  ''' Gets a SysOpt value based on scope, query, value name. Returns 0 if any error
  ''' </summary>
  ''' <param name="Scope"></param>
  ''' <param name="Query"></param>
  ''' <param name="ValueName"></param>
  ''' <returns></returns>
  ''' <remarks>This function uses the SysOpts - this is quicker than firing up a new AUTH context for a new 
  ''' user, and checking rights</remarks>
  Public Shared Function GetOptionValue(ByVal Scope As Long, ByVal Query As String, ByVal ValueName As String) As Long
    Dim oSysOpts As New CylaTia.Administration.SystemOption
    Try

      oSysOpts.Scope = Scope
      oSysOpts.Query = Query
      oSysOpts.ValueName = ValueName
      oSysOpts.GetOption()
      ' CLng("") throws, so an unset option returns 0, the same as one stored as 0.
      GetOptionValue = CLng(oSysOpts.Value)

    Catch ex As Exception
      GetOptionValue = 0
    End Try
    oSysOpts = Nothing
  End Function
  ''' <summary>
  ''' Gets an indication as to whether the Enterprise edition is installed. Uses the product type stored
  ''' in the configuration database
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>It is considered enterprise if its ENTERPRISE or PRO (enterprise features are disabled in the PRO system)</remarks>
  Public Shared Function IsEnterpriseInstalled() As Boolean
    Select Case CylaTia.Administration.Licensing.GetEdition("")
      ' Professional counts as Enterprise here. Callers gating on "Enterprise" therefore also pass
      ' on Professional.
      Case CylaTia.Administration.Licensing.ProductEdition.Enterprise, _
           CylaTia.Administration.Licensing.ProductEdition.Professional
        Return True
      Case Else
        Return False
    End Select
  End Function
  ''' <summary>
  ''' Indicates whether the installed version is PROFESSIONAL or greater
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function IsProfessionalOrGreaterInstalled() As Boolean
    Select Case CylaTia.Administration.Licensing.GetEdition("")
      ' Standard is included, so this accepts every edition except the rest, such as Unknown.
      Case CylaTia.Administration.Licensing.ProductEdition.Enterprise, _
           CylaTia.Administration.Licensing.ProductEdition.Standard, _
           CylaTia.Administration.Licensing.ProductEdition.Professional
        Return True
      Case Else
        Return False
    End Select

  End Function
  ''' <summary>
  ''' Determines whether either server admin menu options can be viewed and used by SYSADMIN
  ''' </summary>
  ''' <param name="oSession">The session DB</param>
  ''' <returns></returns>
  ''' <remarks>Disables SOME server admin bits (logging) if not Enterprise (no ldap etc in this version)</remarks>
  Public Shared Function ServerAdminMenuEnabled(ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean
    ' All four conditions are evaluated because And does not short-circuit. Version 8 or later,
    ' Enterprise or Professional, and SYSADMIN must all hold before the registry switch counts.
    If CylaTia.Administration.modConfig.GetProductVersion("") >= 8 And IsEnterpriseInstalled() And UserIsSYSADMIN(oSession) Then
      Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "System Admin Enabled", 0) <> 0
    End If
    Return False
  End Function

  ''' <summary>
  ''' Determines whether either usage section menu options can be viewed and used by SYSADMIN
  ''' </summary>
  ''' <param name="oSession">The session DB</param>
  ''' <returns></returns>
  ''' <remarks>Usage reports only enabled on pro and above.</remarks>
  Public Shared Function ServerUsageMenuEnabled(ByRef oSession As System.Web.SessionState.HttpSessionState) As Boolean
    Dim edt As CylaTia.Administration.Licensing.ProductEdition
    edt = CylaTia.Administration.Licensing.GetEdition("")
    ' Any known edition qualifies here. The same "System Admin Enabled" value also gates the
    ' server admin menu.
    If CylaTia.Administration.modConfig.GetProductVersion("") >= 8 And Not edt = CylaTia.Administration.Licensing.ProductEdition.Unknown And UserIsSYSADMIN(oSession) Then
      Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "System Admin Enabled", 0) <> 0
    End If
    Return False
  End Function
  ''' <summary>
  ''' Get indication that distributions can be used and whether set.
  ''' </summary>
  ''' <returns></returns>
  Public Shared Function GetDistributionsEnabled() As Long
    ' Without Enterprise or Professional this returns 0 without reading the registry.
    Return If((IsEnterpriseInstalled), RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "Distributions Enabled", 0), 0)
  End Function
  ''' <summary>
  ''' Indicates if the SMS address list can be viewed from SYSADMIN
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SMSAddressListEnabled() As Long
    Return If((IsEnterpriseInstalled), RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "SMS List Enabled", 0), 0)
  End Function


#End Region

End Class
End Namespace
