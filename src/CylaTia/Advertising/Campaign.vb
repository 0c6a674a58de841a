' Manages campaign definitions stored as one XML file per campaign in a Campaigns folder under the
' configuration directory read from the registry. Every public method resolves its file through
' GetCampaignFilePath, which creates the folder on first use, caches it in mCampaignRoot and
' refuses names that resolve outside it. Add writes an empty BANNERS document that the Banner
' class later loads and edits. Rename, Delete and GetCampaignXML act on the whole file, and
' ListCampaigns returns the file names without their extension.
Option Strict On
Option Explicit On

Imports System.Xml

Namespace CylaTia.Advertising
    Public Class Campaign
        Private mCampaignRoot As String = ""

        Public Function GetCampaignRoot() As String
            ' Gets the path to the Campaigns folder

            If mCampaignRoot = "" Then
                ' The cached value always ends in "\Campaigns", so after the first call the
                ' registry is not read again for this instance.
                mCampaignRoot = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "") + "\Campaigns"
                If Not System.IO.Directory.Exists(mCampaignRoot) Then
                    Common.MakeDir(mCampaignRoot)
                    ' MakeDir reports nothing back here, so existence is checked again and a
                    ' failure becomes a localized error.
                    If Not System.IO.Directory.Exists(mCampaignRoot) Then
                        Throw New Exception("[ME_TXT-FailedToCreateDirectory]")
                    End If
                End If
            End If

            Return mCampaignRoot
        End Function

        Public Function GetCampaignFilePath(ByVal CampaignName As String) As String
            ' Gets the path to a campaign XML file

            Dim CampaignRoot As String = GetCampaignRoot()
            ' For root C:\Conf\Campaigns and name Spring this gives C:\Conf\Campaigns\Spring.xml;
            ' a name such as ..\Other resolves to C:\Conf\Other.xml and is rejected below.
            Dim FilePath As String = (CampaignRoot _
                    + ("\" _
                    + (CampaignName + ".xml")))
            If Not IsInsideFolder(CampaignRoot, FilePath) Then
                Throw New Exception("[ME_TXT-CampaignNotFound]")
            End If
            Return FilePath
        End Function

        Private Shared Function IsInsideFolder(ByVal Folder As String, ByVal FilePath As String) As Boolean
            ' The trailing separator stops a sibling folder such as C:\Conf\CampaignsOld from
            ' passing the prefix test. GetFullPath collapses .. segments before the comparison,
            ' and the comparison ignores case.
            Dim FullFolder As String = System.IO.Path.GetFullPath(Folder).TrimEnd("\"c, "/"c) + System.IO.Path.DirectorySeparatorChar
            Dim FullPath As String = System.IO.Path.GetFullPath(FilePath)
            Return FullPath.StartsWith(FullFolder, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub CreateDT(ByRef dt As DataTable)
            dt.Columns.Add("Name", GetType(System.String))
        End Sub

        Public Function Add(ByVal CampaignName As String) As Integer
            ' Add a camapign named CampaignName
            ' Returns 1 or throws an error otherwise.

            Dim CampaignFilePath As String = GetCampaignFilePath(CampaignName)
            ' An existing file is never overwritten; the caller gets the exists message instead.
            If System.IO.File.Exists(CampaignFilePath) Then
                Throw New Exception("[ME_TXT-CampaignExistsErrorMessage]")
            End If

            Dim writer As System.IO.StreamWriter = Nothing
            Try
                writer = New System.IO.StreamWriter(CampaignFilePath)
                ' Banner.SelectBannerNode only finds BANNER elements under a BANNERS element, so
                ' this root must be present.
                Dim contents As String = "<BANNERS></BANNERS>"
                writer.Write(contents)
            Catch e As Exception
                Throw e
            Finally
                If Not writer Is Nothing Then
                    writer.Close()
                End If
            End Try

            Return 1
        End Function

        Public Function Rename(ByVal CampaignName As String, ByVal NewCampaignName As String) As Integer
            ' Rename a camapign named CampaignName to NewCampaignName
            ' Returns 1 or throws an error otherwise.

            Dim CampaignFilePath As String = GetCampaignFilePath(CampaignName)
            ' Both names pass the folder check before any file is touched.
            Dim NewCampaignFilePath As String = GetCampaignFilePath(NewCampaignName)

            If System.IO.File.Exists(NewCampaignFilePath) Then
                Throw New Exception("[ME_TXT-CampaignExistsErrorMessage]")
            End If

            ' File.Move fails if the source campaign does not exist.
            System.IO.File.Move(CampaignFilePath, NewCampaignFilePath)
            Return 1
        End Function

        ''' <summary>
        ''' Kill raises an error when the file does not exist, so deleting a missing campaign is not
        ''' silent.
        ''' </summary>
        Public Function Delete(ByVal CampaignName As String) As Integer
            ' Deletes the campaign specified by CampaignName

            Kill(GetCampaignFilePath(CampaignName))
            Return 1
        End Function

        Public Function GetCampaignXML(ByVal CampaignName As String) As String
            ' Gets the XML that defines a campaign

            Dim Filename As String = GetCampaignFilePath(CampaignName)
            Dim Contents As String
            ' Checking first gives the localized not-found message rather than a file-system
            ' exception.
            If System.IO.File.Exists(Filename) Then
                Using reader As New System.IO.StreamReader(Filename)
                    Contents = reader.ReadToEnd()
                    reader.Close()
                End Using
            Else
                Throw New Exception("[ME_TXT-CampaignNotFound]")
            End If

            Return Contents
        End Function

        Public Function ListCampaigns() As DataView
            ' List the existing campaigns

            Dim dt As New DataTable("Campaigns")
            CreateDT(dt)

            Dim Filenames As String() = System.IO.Directory.GetFiles(GetCampaignRoot(), "*.xml")
            For Each Filename As String In Filenames
                ' The group captures the text after the last slash, so
                ' C:\Conf\Campaigns\Spring.xml yields Spring. A Groups.Count of 2 is the whole
                ' match plus that group.
                Dim re As New Text.RegularExpressions.Regex("[/\\]([^/\\]+).xml$", Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim m As Text.RegularExpressions.Match = re.Match(Filename)
                If m.Success And m.Groups.Count = 2 Then
                    Dim Name As String = m.Groups(1).Value
                    Dim r As DataRow = dt.NewRow
                    r("Name") = Name
                    dt.Rows.Add(r)
                End If
            Next

            Dim dv As New DataView(dt)
            Return dv
        End Function
    End Class
End Namespace
