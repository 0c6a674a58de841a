''' <summary>
''' Points the registry at a directory of its own, creates a postoffice, a mailbox in it and a
''' campaign with one banner, and prints what the library reports back.
''' </summary>
Module Program

    Sub Main()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-example")
        ' Deleting any earlier run's folder means every run starts with no postoffices, mailboxes
        ' or campaigns.
        If IO.Directory.Exists(sDir) Then IO.Directory.Delete(sDir, True)
        IO.Directory.CreateDirectory(sDir)

        Dim oRegistry As New RegistryAccess
        ' These three values send ConfigPath, the application directory lookup and GetMailRoot to
        ' the temporary folder. GetMailRoot uses the Mail Root value before the Data Directory
        ' one.
        oRegistry.UpdateKey(&H80000002, "SOFTWARE\CylaTia\CylaTia", "Configuration Directory", sDir, 1)
        oRegistry.UpdateKey(&H80000002, "SOFTWARE\CylaTia\CylaTia", "Application Directory", sDir, 1)
        oRegistry.UpdateKey(&H80000002, "SOFTWARE\CylaTia\CylaTia", "Mail Root", sDir & "\Postoffices", 1)

        Console.WriteLine("Account.Create(example): " & Account.Create("example", "example.com example.org", "Admin#2026"))
        Dim oOptions As New AdminOptions
        ' WebAdminEnabled below returns True only for a trimmed "1" on a found postoffice whose
        ' Status is 1.
        oOptions.SetSystemOption("1", "example", "WebAdmin-Enabled", "1")
        ' MaxMailboxSize converts this with CLng. If the value were empty it would fall back to
        ' the registry quota, which is -1 when unset.
        oOptions.SetSystemOption("1", "example", "WebAdmin-DefaultMailboxSize", "500")

        Dim oUser As New UserObject("jane", "example", "Jane#2026", "USER", 1, False, "", True, 100, False, True, "Jane Doe")
        Console.WriteLine("User.Create(jane): " & User.Create(oUser) & " with addresses " & String.Join(", ", oUser.AddressMaps))

        Dim oCampaign As New Campaign
        Console.WriteLine("Campaign.Add(Spring): " & oCampaign.Add("Spring"))
        Dim oBanner As New Banner With {.Campaign = "Spring"}
        Console.WriteLine("Banner.Add(Top): " & oBanner.Add("Top"))

        Dim oFeatures As New Features
        ' MaxMailboxSize is Shared, so it is called on the type, while WebAdminEnabled needs an
        ' instance.
        Console.WriteLine("Features.MaxMailboxSize(example): " & Features.MaxMailboxSize("example"))
        Console.WriteLine("Features.WebAdminEnabled(example): " & oFeatures.WebAdminEnabled("example"))
        For Each oRow As DataRowView In oCampaign.ListCampaigns()
            Console.WriteLine("Campaign: " & CStr(oRow("Name")) & " " & oCampaign.GetCampaignXML(CStr(oRow("Name"))))
        Next
    End Sub

End Module
