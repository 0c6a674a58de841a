''' <summary>Job 8: campaigns.</summary>
Public Class CampaignTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Sorts the listed names so the assertions compare the set of campaigns without depending on
    ''' the order the list comes back in. Each row is read as a DataRowView and its Name column
    ''' taken.
    ''' </summary>
    Private Function Names(ByVal c As Campaign) As String()
        Return c.ListCampaigns().Cast(Of Data.DataRowView).Select(Function(r) CStr(r("Name"))).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub AddsRenamesListsAndDeletes()
        Dim c As New Campaign
        ' Each successful Add returns 1. After the adds the Campaigns folder exists under the
        ' config directory, and a fresh campaign's XML is an empty BANNERS element.
        Assert.Equal(1, c.Add("Spring"))
        Assert.Equal(1, c.Add("Summer"))
        Assert.True(IO.Directory.Exists(ConfigDir & "/Campaigns"))
        Assert.Equal("<BANNERS></BANNERS>", c.GetCampaignXML("Spring"))
        Assert.Equal({"Spring", "Summer"}, Names(c))
        ' Rename returns 1 and keeps the count: Spring leaves the list, Autumn joins it and Summer
        ' is untouched.
        Assert.Equal(1, c.Rename("Spring", "Autumn"))
        Assert.Equal({"Autumn", "Summer"}, Names(c))
        Assert.Equal(1, c.Delete("Summer"))
        Assert.Equal({"Autumn"}, Names(c))
    End Sub

    <Fact>
    Public Sub RefusesDuplicatesMissingAndOutsideNames()
        Dim c As New Campaign
        c.Add("Spring")
        c.Add("Summer")
        ' Failures come back as plain exceptions whose message is the untranslated language token,
        ' so the tests compare tokens rather than text.
        Assert.Equal("[ME_TXT-CampaignExistsErrorMessage]", Assert.Throws(Of Exception)(Sub() c.Add("Spring")).Message)
        ' Renaming onto a name already taken is refused with the same token as adding a duplicate.
        Assert.Equal("[ME_TXT-CampaignExistsErrorMessage]", Assert.Throws(Of Exception)(Sub() c.Rename("Spring", "Summer")).Message)
        Assert.Equal("[ME_TXT-CampaignNotFound]", Assert.Throws(Of Exception)(Sub() c.GetCampaignXML("Winter")).Message)
        ' A name that climbs out of the Campaigns folder is reported as not found. The next line
        ' checks that no file was written beside that folder.
        Assert.Equal("[ME_TXT-CampaignNotFound]", Assert.Throws(Of Exception)(Sub() c.Add("..\Outside")).Message)
        Assert.False(IO.File.Exists(ConfigDir & "/Outside.xml"))
    End Sub

End Class

''' <summary>Job 9: banners of a campaign.</summary>
Public Class BannerTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Reads the banner IDs of Spring.xml in document order and joins them with commas, so the
    ''' position of each banner is what gets compared.
    ''' </summary>
    Private Function Order() As String
        Dim oDoc As New Xml.XmlDocument
        oDoc.Load(ConfigDir & "/Campaigns/Spring.xml")
        Return String.Join(",", oDoc.SelectNodes("//BANNER/@ID").Cast(Of Xml.XmlNode).Select(Function(n) n.Value))
    End Function

    <Fact>
    Public Sub AddsEditsMovesAndDeletes()
        ' Banners live inside a campaign file, so the campaign must exist before any Banner call.
        Call New Campaign().Add("Spring")
        Dim b As New Banner With {.Campaign = "Spring"}
        Assert.Equal(1, b.Add("Top"))
        Assert.Equal(1, b.Add("Side"))
        Assert.Equal(1, b.Add("Foot"))
        ' The details are set on the same object that added the banners; UpdateDetails then writes
        ' them onto the banner named Top.
        b.Image = "top.gif" : b.Link = "http://acme.com/" : b.Target = "_blank" : b.Duration = "5"
        Assert.Equal(1, b.UpdateDetails("Top"))

        ' A second object reads the banner back, so the check shows the values reached the file
        ' and are not just b's own properties.
        Dim d As New Banner With {.Campaign = "Spring"}
        Assert.Equal(1, d.GetDetails("Top"))
        Assert.Equal({"Top", "top.gif", "http://acme.com/", "_blank", "5"}, {d.Name, d.Image, d.Link, d.Target, d.Duration})

        ' A new name renames the banner; an empty field removes its element.
        d.Name = "Header" : d.Link = ""
        Assert.Equal(1, d.UpdateDetails("Top"))
        Dim e As New Banner With {.Campaign = "Spring"}
        e.GetDetails("Header")
        Assert.Equal({"Header", "top.gif", "", "_blank"}, {e.Name, e.Image, e.Link, e.Target})

        ' Promote moves a banner one place up. After the rename the order is Header,Side,Foot, and
        ' promoting Foot gives Header,Foot,Side.
        Assert.Equal(1, b.Promote("Foot"))
        Assert.Equal("Header,Foot,Side", Order())
        ' Trace: demoting Header gives Foot,Header,Side. Promoting Foot, already first, and
        ' demoting Side, already last, both still return 1 and leave that order.
        Assert.Equal(1, b.Demote("Header"))
        Assert.Equal(1, b.Promote("Foot"))
        Assert.Equal(1, b.Demote("Side"))
        Assert.Equal("Foot,Header,Side", Order())
        Assert.Equal(1, b.Delete("Header"))
        ' A second delete of a name already gone is expected to return 1 as well, and the order
        ' stays Foot,Side.
        Assert.Equal(1, b.Delete("Header"))
        Assert.Equal("Foot,Side", Order())
        ' A name with an apostrophe is a name like any other.
        Assert.Equal(1, b.Add("Bob's"))
        Assert.Equal(1, d.GetDetails("Bob's"))
        Assert.Equal("Bob's", d.Name)
        Assert.Equal(1, b.Delete("Bob's"))
        Assert.Equal("Foot,Side", Order())
    End Sub

    <Fact>
    Public Sub RefusesDuplicatesAndMissingBanners()
        Call New Campaign().Add("Spring")
        Dim b As New Banner With {.Campaign = "Spring"}
        b.Add("Top")
        b.Add("Side")
        Assert.Equal("[ME_TXT-BannerExistsErrorMessage]", Assert.Throws(Of Exception)(Sub() b.Add("Top")).Message)
        b.Name = "Side"
        ' Renaming Top to Side through UpdateDetails is refused, and the following check shows the
        ' names and order in the file are unchanged.
        Assert.Equal("[ME_TXT-BannerExistsErrorMessage]", Assert.Throws(Of Exception)(Sub() b.UpdateDetails("Top")).Message)
        Assert.Equal("Top,Side", Order())
        Assert.Equal("[ME_TXT-BannerNotFound]", Assert.Throws(Of Exception)(Sub() b.GetDetails("Nope")).Message)
        Assert.Equal("[ME_TXT-BannerNotFound]", Assert.Throws(Of Exception)(Sub() b.Promote("Nope")).Message)
        Assert.Equal("[ME_TXT-BannerNotFound]", Assert.Throws(Of Exception)(Sub() b.Demote("Nope")).Message)
        ' The campaign name of a banner is checked the same way as in Campaign.Add, so a path
        ' leaving the folder gives CampaignNotFound.
        b.Campaign = "..\Spring"
        Assert.Equal("[ME_TXT-CampaignNotFound]", Assert.Throws(Of Exception)(Sub() b.Add("Other")).Message)
    End Sub

End Class
