' Stand-in for the mail server's administration API (see README): provisioning of postoffices
' and removal of mailboxes, over the records of Record.vb.

Namespace CylaTia.Provision

    Public Class ProvisionParameterManager
        Friend ReadOnly Items As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Text split on Delimiter (not split when it is Nothing) becomes the items of Name.</summary>
        Public Sub SetItemsFromString(ByVal Name As String, ByVal Text As String, ByVal Delimiter As String, ByVal Replace As Boolean)
            Items(Name) = If(Delimiter Is Nothing, New String() {Text}, If(Text, "").Split(New String() {Delimiter}, StringSplitOptions.RemoveEmptyEntries))
        End Sub

        ''' <summary>The first item of Name, or "".</summary>
        Friend Function Item(ByVal Name As String) As String
            Dim oItems As String() = Nothing
            If Items.TryGetValue(Name, oItems) AndAlso oItems.Length > 0 Then Return oItems(0)
            Return ""
        End Function
    End Class

    Public Class ProvisionCylaTia

        ''' <summary>
        ''' Creates the postoffice (status 1, keeping the Quota), a domain for each Domains item and
        ''' the postoffice's administrator login (user name the postoffice's, rights ADMIN, password
        ''' AdminPassword): 1, or 0 when the postoffice exists.
        ''' </summary>
        Public Function Provision(ByVal Parameters As ProvisionParameterManager, ByVal ObjectType As String) As Integer
            Dim sPostoffice As String = Parameters.Item("Postoffice")
            If ObjectType <> "POSTOFFICE" OrElse sPostoffice = "" Then Return 0
            Dim oPostoffices As List(Of String()) = Record.Load("postoffices")
            If oPostoffices.Exists(Function(r) Record.SameText(r(0), sPostoffice)) Then Return 0
            oPostoffices.Add(New String() {sPostoffice, sPostoffice, "1", Parameters.Item("Quota")})
            Record.Save("postoffices", oPostoffices)

            Dim oDomains As String() = Nothing
            If Parameters.Items.TryGetValue("Domains", oDomains) Then
                For Each sDomain As String In oDomains
                    Using oDomain As New Domain
                        oDomain.DomainName = sDomain
                        oDomain.AccountName = sPostoffice
                        oDomain.AddRecord()
                    End Using
                Next
            End If

            Using oLogin As New Login
                oLogin.UserName = sPostoffice
                oLogin.Account = sPostoffice
                oLogin.Password = Parameters.Item("AdminPassword")
                oLogin.Rights = "ADMIN"
                oLogin.AddLogin()
            End Using
            Return 1
        End Function

        ''' <summary>
        ''' Removes the postoffice with its logins, mailboxes, domains, lists and address maps: 1, or
        ''' 0 when there was none.
        ''' </summary>
        Public Function Remove(ByVal Parameters As ProvisionParameterManager, ByVal ObjectType As String) As Integer
            Dim sPostoffice As String = Parameters.Item("Postoffice")
            If ObjectType <> "POSTOFFICE" OrElse sPostoffice = "" Then Return 0
            If Record.RemoveRows("postoffices", Function(r) Record.SameText(r(0), sPostoffice)) = 0 Then Return 0
            Record.RemoveRows("logins", Function(r) Record.SameText(Record.Col(r, 1), sPostoffice))
            Record.RemoveRows("mailboxes", Function(r) Record.SameText(r(0), sPostoffice))
            Record.RemoveRows("domains", Function(r) Record.SameText(Record.Col(r, 1), sPostoffice))
            Record.RemoveRows("lists", Function(r) Record.SameText(r(0), sPostoffice))
            Record.RemoveRows("addressmaps", Function(r) Record.SameText(r(0), sPostoffice))
            Return 1
        End Function

        ''' <summary>1 when the mailbox exists, else 0.</summary>
        Public Function ApplyMailboxDefaults(ByVal Postoffice As String, ByVal MailboxName As String) As Integer
            Return If(Record.Load("mailboxes").Exists(Function(r) IsMailbox(r, MailboxName, Postoffice)), 1, 0)
        End Function

        ''' <summary>
        ''' Removes the mailbox, its login and the address maps that deliver to it: 1, or 0 when
        ''' there was no such mailbox.
        ''' </summary>
        Public Shared Function RemoveMailbox(ByVal MailboxName As String, ByVal Postoffice As String) As Integer
            If Record.RemoveRows("mailboxes", Function(r) IsMailbox(r, MailboxName, Postoffice)) = 0 Then Return 0
            Dim sLogin As String = Mailbox.FullyQualifiedLoginID(MailboxName, Postoffice)
            Dim sInbox As String = "[SF:" & Postoffice & "/" & MailboxName & "]"
            Record.RemoveRows("logins", Function(r) Record.SameText(r(0), sLogin))
            Record.RemoveRows("addressmaps", Function(r) Record.SameText(Record.Col(r, 3), sInbox))
            Return 1
        End Function

        Private Shared Function IsMailbox(ByVal Row As String(), ByVal MailboxName As String, ByVal Postoffice As String) As Boolean
            Return Record.SameText(Row(0), Postoffice) AndAlso Record.SameText(Record.Col(Row, 1), MailboxName)
        End Function

    End Class

End Namespace
