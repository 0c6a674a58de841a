''' <summary>Job 18: SMS address maps.</summary>
Public Class SMSAddressTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Renders the filtered view as Number=Address pairs joined by ';' in view order, so one string
    ''' comparison checks both contents and order.
    ''' </summary>
    Private Function Listed(ByVal Filter As String) As String
        Dim v As Data.DataView = New SMSAddress().GetFilteredListDataView("acme", "SMS", Filter)
        Return String.Join(";", v.Cast(Of Data.DataRowView).Select(Function(r) r("Number").ToString() & "=" & r("Address").ToString()))
    End Function

    <Fact>
    Public Sub CreatesFindsEditsAndRemovesMaps()
        Dim s As New SMSAddress With {.Address = "jane@acme.com"}
        Assert.Equal(1, s.CreateSMSAddress("acme", "SMS", "5550101"))
        ' A second number for an address that is already mapped returns 0.
        Assert.Equal(0, s.CreateSMSAddress("acme", "SMS", "5550199"))
        Assert.True(s.SMSAddressExists("acme", "SMS", "jane@acme.com"))
        Assert.False(s.SMSAddressExists("acme", "SMS", "john@acme.com"))
        Call New SMSAddress With {.Address = "john@acme.com"}.CreateSMSAddress("acme", "SMS", "5550202")

        Dim g As New SMSAddress
        Assert.Equal(1, g.GetSMSAddressDetails("acme", "SMS", "5550202"))
        ' Details are looked up by number. Source comes back in [SMTP:...] form and Destination in
        ' [SMS:...] form, and an unknown number returns 0.
        Assert.Equal({"john@acme.com", "[SMTP:john@acme.com]", "[SMS:5550202]"}, {g.Address, g.Source, g.Destination})
        Assert.Equal(0, New SMSAddress().GetSMSAddressDetails("acme", "SMS", "5550303"))

        Assert.Equal("5550101=jane@acme.com;5550202=john@acme.com", Listed(""))
        ' The filter matches the address without regard to case, and also matches part of the
        ' number.
        Assert.Equal("5550202=john@acme.com", Listed("JOHN"))
        Assert.Equal("5550101=jane@acme.com", Listed("0101"))

        Dim e As New SMSAddress With {.Address = "jane@acme.org"}
        ' The edit applies only when the old address and old number both match. The new address
        ' comes from the Address property and the new number from the last argument.
        Assert.Equal(1, e.EditSMSAddressDetails("acme", "jane@acme.com", "5550101", "SMS", "5550111"))
        Assert.Equal(0, e.EditSMSAddressDetails("acme", "nobody@acme.com", "5550101", "SMS", "5550111"))
        Assert.Equal("5550111=jane@acme.org;5550202=john@acme.com", Listed(""))

        Dim r As New SMSAddress With {.Address = "jane@acme.org", .Number = "5550111"}
        ' Removal selects the map by both the Address and Number properties set on the object.
        Assert.Equal(1, r.RemoveSMSAddress("acme", "SMS"))
        Assert.Equal("5550202=john@acme.com", Listed(""))
    End Sub

End Class
