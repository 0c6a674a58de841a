Option Strict On
Option Explicit On

Imports System.Xml

Namespace CylaTia.Advertising
  ''' <summary>
  ''' One BANNER element inside a campaign file. Every method loads the file named by the Campaign
  ''' field, edits it in memory and saves it back.
  ''' </summary>
  Public Class Banner
    Private mCampaignRoot As String = ""
    Private Const B_ELEMENT As String = "BANNER"
    Private Const BP_NAME As String = "ID"
    Private Const BP_IMAGE As String = "IMG"
    Private Const BP_LINK As String = "HREF"
    Private Const BP_TARGET As String = "TARGET"
    Private Const BP_DURATION As String = "DURATION"
    ' Some attributes that identify the banner and its campaign

    Public Campaign As String
    ' Banner details
    Public Name As String
    Public Image As String
    Public Link As String
    Public Target As String
    Public Duration As String

    ''' <summary>
    ''' The path is cached after the first call. Unlike Campaign.GetCampaignRoot, this version does
    ''' not create the folder.
    ''' </summary>
    Public Function GetCampaignRoot() As String
      ' Gets the path to the Campaigns folder

      If mCampaignRoot = "" Then
        mCampaignRoot = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "") + "\Campaigns"
      End If

      Return mCampaignRoot
    End Function

    Public Function GetCampaignFilePath(ByVal CampaignName As String) As String
      ' Gets the path to a campaign XML file

      Dim CampaignRoot As String = GetCampaignRoot()
      ' For example, campaign "Spring" maps to <root>\Spring.xml.
      Dim FilePath As String = (CampaignRoot _
        + ("\" _
        + (CampaignName + ".xml")))
      ' Names such as "..\Other" resolve outside the root and are rejected as not found.
      If Not IsInsideFolder(CampaignRoot, FilePath) Then
        Throw New Exception("[ME_TXT-CampaignNotFound]")
      End If
      Return FilePath
    End Function

    Private Shared Function IsInsideFolder(ByVal Folder As String, ByVal FilePath As String) As Boolean
      ' The trailing separator stops a root of C:\Cfg\Campaigns from matching
      ' C:\Cfg\CampaignsOld\x.xml. The comparison ignores case, as Windows paths do.
      Dim FullFolder As String = System.IO.Path.GetFullPath(Folder).TrimEnd("\"c, "/"c) + System.IO.Path.DirectorySeparatorChar
      Dim FullPath As String = System.IO.Path.GetFullPath(FilePath)
      Return FullPath.StartsWith(FullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function Add(ByVal BannerName As String) As Integer
      ' Add a banner to the current campaign
      ' Returns 1 or throws an error if the banner already exists

      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      If IsNothing(B) Then
        B = objDOM.CreateElement(B_ELEMENT)
        Dim attrX As XmlAttribute = objDOM.CreateAttribute(BP_NAME)
        attrX.Value = BannerName
        B.Attributes.SetNamedItem(attrX)
        ' The new banner is appended last in document order. Promote and Demote change that order.
        objDOM.DocumentElement.AppendChild(B)
        objDOM.Save(GetCampaignFilePath(Campaign))
      Else
        Throw New Exception("[ME_TXT-BannerExistsErrorMessage]")
      End If
      Return 1
    End Function

    Public Function Delete(ByVal BannerName As String) As Integer
      ' Removes a banner if it exists
      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      ' A banner that does not exist is not an error. The method returns 1 and the file is not
      ' saved.
      If Not IsNothing(B) Then
        B.ParentNode.RemoveChild(B)
        objDOM.Save(GetCampaignFilePath(Campaign))
      End If
      Return 1
    End Function

    Public Function GetDetails(ByVal BannerName As String) As Integer
      ' Sets the properties of this class to the banner's details
      ' and throws an error if not found

      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      If Not IsNothing(B) Then
        Name = GetX(B, BP_NAME)
        Image = GetX(B, BP_IMAGE)
        Link = GetX(B, BP_LINK)
        Target = GetX(B, BP_TARGET)
        Duration = GetX(B, BP_DURATION)
      Else
        Throw New Exception("[ME_TXT-BannerNotFound]")
      End If
      Return 1
    End Function

    Public Function UpdateDetails(ByVal BannerName As String) As Integer
      ' Sets the banner's properties to the values stored in this
      ' class.  Throws an error if Banner is not found.

      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      If Not IsNothing(B) Then
        ' Any banner whose ID equals Name, including this one, raises the error. Leave Name empty
        ' to keep the current ID.
        If Not Name Is Nothing AndAlso Name.Length > 0 Then
          Dim exists As XmlNode = SelectBannerNode(objDOM, Name)
          If exists Is Nothing Then
            SetX(objDOM, B, BP_NAME, Name)
          Else
            Throw New Exception("[ME_TXT-BannerExistsErrorMessage]")
          End If
        End If
        ' An empty or Nothing field removes its element instead of storing an empty value.
        If Image Is Nothing OrElse Image.Length = 0 Then
          DelX(B, BP_IMAGE)
        Else
          SetX(objDOM, B, BP_IMAGE, Image)
        End If
        If Link Is Nothing OrElse Link.Length = 0 Then
          DelX(B, BP_LINK)
        Else
          SetX(objDOM, B, BP_LINK, Link)
        End If
        If Target Is Nothing OrElse Target.Length = 0 Then
          DelX(B, BP_TARGET)
        Else
          SetX(objDOM, B, BP_TARGET, Target)
        End If
        If Duration Is Nothing OrElse Duration.Length = 0 Then
          DelX(B, BP_DURATION)
        Else
          SetX(objDOM, B, BP_DURATION, Duration)
        End If
        ' The file is saved only after every field has been applied. A duplicate-name error leaves
        ' the file untouched.
        objDOM.Save(GetCampaignFilePath(Campaign))
      Else
        Throw New Exception("[ME_TXT-BannerNotFound]")
      End If
      Return 1
    End Function

    Public Function Promote(ByVal BannerName As String) As Integer
      ' Change the order of the banner in the collection 
      ' (moving towards start)
      ' Throws an error if Banner is not found.

      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      If Not IsNothing(B) Then
        Dim obj As XmlNode = B.PreviousSibling
        ' The first banner has no previous sibling, so promoting it changes nothing and nothing is
        ' saved.
        If obj IsNot Nothing Then
          Dim parent As XmlNode = B.ParentNode
          parent.RemoveChild(B)
          parent.InsertBefore(B, obj)
          objDOM.Save(GetCampaignFilePath(Campaign))
        End If
      Else
        Throw New Exception("[ME_TXT-BannerNotFound]")
      End If

      Return 1
    End Function

    Public Function Demote(ByVal BannerName As String) As Integer
      ' Change the order of the banner in the collection 
      ' (moving towards end)
      ' Throws an error if Banner is not found.

      Dim B As XmlNode
      Dim objDOM As XmlDocument = LoadDOM(Campaign)
      B = SelectBannerNode(objDOM, BannerName)
      If Not IsNothing(B) Then
        Dim obj As XmlNode = B.NextSibling
        ' The last banner has no next sibling, so demoting it changes nothing and nothing is
        ' saved.
        If obj IsNot Nothing Then
          Dim parent As XmlNode = B.ParentNode
          parent.RemoveChild(B)
          parent.InsertAfter(B, obj)
          objDOM.Save(GetCampaignFilePath(Campaign))
        End If
      Else
        Throw New Exception("[ME_TXT-BannerNotFound]")
      End If

      Return 1
    End Function

    Private Function LoadDOM(ByVal CampaignName As String) As XmlDocument
      Dim objDOM As New XmlDocument
      ' With no resolver, loading does not fetch external DTDs or entities.
      objDOM.XmlResolver = Nothing
      Dim file As String = GetCampaignFilePath(Campaign)
      objDOM.Load(file)
      Return objDOM
    End Function

    Private Function SelectBannerNode(ByRef objDOM As XmlDocument, ByVal BannerName As String) As XmlNode
      ' Files must have a BANNERS root, which Campaign.Add writes. If IDs repeat, only the first
      ' match is returned. The name is compared as a value, never written into the query.
      Dim query As String = "//BANNERS/BANNER"
      For Each bannerNode As XmlNode In objDOM.SelectNodes(query)
        If String.Equals(bannerNode.Attributes.GetNamedItem(BP_NAME)?.Value, BannerName) Then Return bannerNode
      Next
      Return Nothing
    End Function

    Private Function SelectXNode(ByRef node As XmlNode, ByVal name As String, Optional ByVal CreateIfNeeded As Boolean = False, Optional ByRef objDOM As XmlDocument = Nothing) As XmlNode
      ' Given an XML tree and a property name, find 
      ' the summary property specified.  If not found, either a null
      ' node is returned (CreateIfNeeded = False) or the node is 
      ' created and returned (CreateIfNeeded = True)

      Dim p As XmlNode

      ' ID is stored as an attribute. The other properties are child elements, e.g. <BANNER
      ' ID="a"><IMG>x.gif</IMG></BANNER>.
      If name = BP_NAME Then
        p = node.Attributes.GetNamedItem(BP_NAME)
        If CreateIfNeeded And p Is Nothing Then
          p = objDOM.CreateAttribute(BP_NAME)
          node.Attributes.SetNamedItem(p)
        End If
      Else
        p = node.SelectSingleNode(name)
        If CreateIfNeeded And p Is Nothing Then
          If CreateIfNeeded Then
            p = objDOM.CreateElement(name)
            node.AppendChild(p)
          End If
        End If
      End If

      Return p
    End Function

    Private Function GetXNode(ByRef node As XmlNode, ByVal name As String, Optional ByVal CreateIfNeeded As Boolean = False, Optional ByRef objDOM As XmlDocument = Nothing) As XmlNode
      ' Given an XML tree and a property path, find or create 
      ' the summary property specified

      Dim p As XmlNode = Nothing
      Dim n As XmlNode

      n = SelectXNode(node, name, CreateIfNeeded, objDOM)

      If Not n Is Nothing Then
        If name = BP_NAME Then
          p = n
        Else
          ' For element properties, the value lives in the first child, the text node.
          ' CreateIfNeeded adds an empty text node so that SetX can assign Value.
          p = n.FirstChild
          If CreateIfNeeded And p Is Nothing Then
            p = objDOM.CreateTextNode("")
            n.AppendChild(p)
          End If
        End If
      End If

      Return p

    End Function

    Private Sub DelX(ByRef node As XmlNode, ByVal name As String)
      ' Given an XML tree and a summary property name,
      ' delete the property node from the tree.

      Dim p As XmlNode

      p = SelectXNode(node, name)
      If Not p Is Nothing Then
        p.ParentNode.RemoveChild(p)
      End If

    End Sub

    Private Function GetX(ByRef node As XmlNode, ByVal name As String) As String
      ' Given an XML tree and a property name, get
      ' the value of the property.

      Dim p As XmlNode
      Dim v As String

      p = GetXNode(node, name)
      ' A missing property reads as "" rather than Nothing.
      v = ""
      If Not p Is Nothing Then
        v = p.Value
      End If

      Return v
    End Function

    Private Sub SetX(ByRef objDOM As XmlDocument, ByRef node As XmlNode, ByVal name As String, ByVal value As String)
      ' Given an XML DOM tree, a property name, and a value,
      ' sets or creates the summary property with the given value

      Dim p As XmlNode

      ' Missing elements and text nodes are created here, so p is never Nothing when
      ' CreateIfNeeded is True.
      p = GetXNode(node, name, True, objDOM)
      p.Value = value
    End Sub

  End Class
End Namespace
