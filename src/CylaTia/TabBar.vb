Namespace CylaTia
''' <summary>
''' Renders a horizontal HTML tab strip. AddNode collects title tokens and URLs into parallel
''' 1-based collections; Show loads the language token map and appends ShowNodes for each tab;
''' SelectedIndex decides which tab and which join graphics are drawn as "on".
''' </summary>
Public Class TabBar

    ''' <summary>
    ''' Show overwrites this field with its own argument, so setting it directly has no lasting
    ''' effect.
    ''' </summary>
    Public UseSubmitFunction As Boolean
    Public TabOffEndGraphic As String
    Public TabBGEndGraphic As String
    Public TabOffStartGraphic As String
    Public TabOffToOnGraphic As String
    Public TabOnBGGraphic As String
    Public TabOffBGGraphic As String
    Public TabOnStartGraphic As String
    Public TabOnEndGraphic As String
    Public TabOffToOffGraphic As String
    Public TabOnToOffGraphic As String
    ''' <summary>
    ''' A 1-based position in AddNode order. A value matching no tab draws every tab as off.
    ''' </summary>
    Public SelectedIndex As Integer
    ''' <summary>
    ''' Titles and URLs stay parallel: the same index refers to one tab in both.
    ''' </summary>
    Private Titles As New Collection
    Private URLs As New Collection
    ''' <summary>
    ''' Becomes part of the token map file name, so it must be set before Show.
    ''' </summary>
    Public Language As String

    Dim oLanguageTokens As LanguageTokens


    Public Sub New()

    End Sub

    Public Function Show(Optional ByVal UseSubmit As Boolean = False) As String
        Dim sData As String = ""

        Dim lCount As Int64
        Dim oRegistry As CylaTia.RegistryAccess
        Dim sRegistryAppDir As String
        Dim sMapFileName As String
        oRegistry = New CylaTia.RegistryAccess
        ' The token map path is built from the registry "Application Directory" value plus a name
        ' containing Language.
        sRegistryAppDir = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        sMapFileName = sRegistryAppDir & "\WebAdmin-hoodoo.net-tokens-" & Language & ".map"
        ' The token map is reloaded on every Show call.
        oLanguageTokens = New LanguageTokens(sMapFileName, False)


        Me.UseSubmitFunction = UseSubmit


        ' The outer table's background (TabBGEndGraphic) fills the width beyond the last tab; the
        ' tabs go inside the inner table.
        sData = "<TABLE NOWRAP background=""" & Me.TabBGEndGraphic & """ width=100% CELLPADDING=0 CELLSPACING=0 BORDER=0><TR NOWRAP><TD NOWRAP>" & _
                "<TABLE NOWRAP class=ME_Tabbar NAME='TabBar' CELLPADDING=0 CELLSPACING=0 BORDER=0><TR NOWRAP>"

        If Me.Titles.Count > 0 Then
            For lCount = 1 To Me.Titles.Count
                sData = sData & ShowNodes(lCount)
            Next
        End If

        sData = sData & "</TR></TABLE></TD></TR></TABLE>"

        Show = sData
    End Function

    ''' <summary>
    ''' Each tab emits a join image and then a title cell. Tab 1 uses an 18-wide start image, and
    ''' each later tab uses a 19-wide join chosen from its own state and its predecessor's. The last
    ''' tab also adds an end cap and a filler cell.
    ''' </summary>
    Private Function ShowNodes(ByRef lCount As Int32) As String

        Dim sTabStart As String

        Dim sData As String = ""
        ' In submit mode the link calls the page's SubmitToPage with the URL and cancels
        ' navigation; otherwise it is a plain href.
        If Me.UseSubmitFunction = True Then
            sTabStart = "href='#' class=ME_Nolink onclick=""SubmitToPage('" & Me.URLs.Item(lCount) & "');return false;"""
        Else
            sTabStart = "class=ME_Nolink href=""" & Me.URLs.Item(lCount) & """"
        End If

        If lCount = 1 Then
            If Me.SelectedIndex = lCount Then
                sData = sData & "<td nowrap><IMG SRC='" & Me.TabOnStartGraphic & "' WIDTH=18 HEIGHT=30></td>" & _
                                   "<td nowrap background=""" & TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & Me.oLanguageTokens.GetTokenValue(Me.Titles.Item(lCount), True) & "</B></a></TD>"
            Else
                sData = sData & "<td nowrap><IMG SRC='" & Me.TabOffStartGraphic & "' WIDTH=18 HEIGHT=30></td>" & _
                                "<td nowrap background=""" & Me.TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTabStart & ">" & Me.oLanguageTokens.GetTokenValue(Me.Titles.Item(lCount), True) & "</a></TD>"
            End If
        End If

        ' With 3 tabs and SelectedIndex 2, tab 1 is drawn with the off start, tab 2 with OffToOn
        ' and the on cell, and tab 3 with OnToOff and an off cell, followed by the off end cap.
        If (lCount <= Me.Titles.Count) And (lCount > 1) Then
            If Me.SelectedIndex = lCount Then
                sData = sData & "<td nowrap><IMG SRC=""" & Me.TabOffToOnGraphic & """ WIDTH=19 HEIGHT=30></td>" & _
                                "<td nowrap background=""" & Me.TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & Me.oLanguageTokens.GetTokenValue(Me.Titles.Item(lCount), True) & "</B></a></TD>"
            End If

            If Me.SelectedIndex = lCount - 1 Then
                sData = sData & "<TD nowrap><IMG SRC=""" & Me.TabOnToOffGraphic & """ WIDTH=19 HEIGHT=30></td>" & _
                                    "<td nowrap background=""" & Me.TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTabStart & ">" & Me.oLanguageTokens.GetTokenValue(Me.Titles.Item(lCount), True) & "</a></TD>"
            End If

            ' For any tab after the first, exactly one of the three join cases applies, so each
            ' such tab gets exactly one join image.
            If (Me.SelectedIndex <> lCount) And (Me.SelectedIndex <> lCount - 1) Then
                sData = sData & "<td nowrap><IMG SRC=""" & Me.TabOffToOffGraphic & """ WIDTH=19 HEIGHT=30></TD>" & _
                                "<TD nowrap background=""" & Me.TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sTabStart & ">" & Me.oLanguageTokens.GetTokenValue(Me.Titles.Item(lCount), True) & "</a></TD>"
            End If
        End If


        ' With a single tab, both the first-tab block and this end-cap block run for index 1.
        If lCount = Me.Titles.Count Then
            If Me.SelectedIndex = lCount Then
                sData = sData & "<td nowrap background='" & Me.TabOnEndGraphic & "' width=10 height=30>&nbsp;</td><td nowrap width=""*"">&nbsp;</td>"
            Else
                sData = sData & "<td nowrap background='" & Me.TabOffEndGraphic & "' width=10 height=30>&nbsp;</td><td nowrap width=""*"">&nbsp;</td>"
            End If
        End If

        ShowNodes = sData

    End Function

    ''' <summary>
    ''' Title is a token name that is later passed to GetTokenValue, and URL is the link target.
    ''' Both are stored at the same new index.
    ''' </summary>
    Public Sub AddNode(ByRef Title, ByRef URL)
        Me.Titles.Add(Title)
        Me.URLs.Add(URL)
    End Sub

End Class
End Namespace
