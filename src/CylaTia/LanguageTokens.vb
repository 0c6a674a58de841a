Namespace CylaTia
''' <summary>
''' Reads a language token map: one token a line, the token as the code writes it (for example
''' [ME_TXT-Error]), a tab, then its text. A missing file gives an empty map.
''' </summary>
Public Class LanguageTokens
    Private Shared sBaseName As String = "default"
    Private Shared oCache As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private oTokens As Dictionary(Of String, String)

    Public Sub New()
        oTokens = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Sets the base name that New(sApplication, sLanguage, ...) puts into the map file name.
    ''' </summary>
    Public Shared Sub Initialize(ByVal sNamespace As String)
        sBaseName = sNamespace
    End Sub

    ''' <summary>
    ''' UseDictionary keeps the loaded map in a shared cache by file name, so later instances reuse
    ''' it; otherwise the file is read for this instance.
    ''' </summary>
    Public Sub New(ByVal sFilename As String, ByVal UseDictionary As Boolean)
        If Not UseDictionary Then
            oTokens = LoadMap(sFilename)
            Exit Sub
        End If
        SyncLock oCache
            If Not oCache.TryGetValue(sFilename, oTokens) Then
                oTokens = LoadMap(sFilename)
                oCache.Add(sFilename, oTokens)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' For example ("WebAdmin", "EN") reads "&lt;Application Directory&gt;\WebAdmin-default.net-tokens-EN.map".
    ''' </summary>
    Public Sub New(ByVal sApplication As String, ByVal sLanguage As String, ByVal UseDictionary As Boolean)
        Me.New(New RegistryAccess().GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\" & sApplication & "-" & sBaseName & ".net-tokens-" & sLanguage & ".map", UseDictionary)
    End Sub

    Private Shared Function LoadMap(ByVal sFilename As String) As Dictionary(Of String, String)
        Dim oMap As New Dictionary(Of String, String)
        If Not IO.File.Exists(sFilename) Then Return oMap
        For Each sLine As String In IO.File.ReadAllLines(sFilename)
            Dim iTab As Integer = sLine.IndexOf(vbTab)
            ' Lines without a tab hold no token. The first line for a token wins.
            If iTab > 0 AndAlso Not oMap.ContainsKey(sLine.Substring(0, iTab)) Then
                oMap.Add(sLine.Substring(0, iTab), sLine.Substring(iTab + 1))
            End If
        Next
        Return oMap
    End Function

    ''' <summary>
    ''' A token not in the map gives the token itself when ReturnTokenIfMissing is True, else "".
    ''' </summary>
    Public Function GetTokenValue(ByVal sToken As String, ByVal ReturnTokenIfMissing As Boolean) As String
        Dim sValue As String = Nothing
        If sToken IsNot Nothing AndAlso oTokens.TryGetValue(sToken, sValue) Then Return sValue
        Return If(ReturnTokenIfMissing, sToken, "")
    End Function

    Public Function GetAllTokens() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)(oTokens)
    End Function
End Class
End Namespace
