' Creates and removes post offices by filling a ProvisionParameterManager with named items and
' passing it to ProvisionCylaTia under the "POSTOFFICE" type. Create validates the name and adds
' the default mailbox quota when one is configured, while Remove needs only the post office name.
Imports CylaTia
Imports CylaTia.Utility
Imports CylaTia.Enterprise.Administration
Imports CylaTia.Administration
Imports CylaTia.Provision

Namespace CylaTia.Clients.WebAdmin

    Public Class Account

        ''' <summary>
        ''' Creates a new account, with the specified details
        ''' </summary>
        Public Shared Function Create(ByVal PostofficeName As String, _
                                     ByVal MailDomainName As String, _
                                     ByVal PostofficeAdminPassword As String) As Long

            ' Stays 0 when the name check below fails, so a rejected name returns 0 without any
            ' provisioning call.
            Dim ERRCODE As Long = 0
            Dim oProvision As ProvisionCylaTia

            oProvision = New ProvisionCylaTia
            ' The comparison with "SYSTEM" is made on the upper-cased name, so "system" or
            ' "System" is refused as well.
            If modLibrary.ValidDirectoryName(PostofficeName) = True And PostofficeName.ToUpper <> "SYSTEM" Then
                'Create a post office
                Dim oParameters As ProvisionParameterManager
                oParameters = New ProvisionParameterManager

                Dim iQuota As Integer = 0

                oParameters.SetItemsFromString("Postoffice", PostofficeName, " ", True)
                oParameters.SetItemsFromString("Domains", MailDomainName, " ", True)
                oParameters.SetItemsFromString("AdminPassword", PostofficeAdminPassword, Nothing, True)

                iQuota = Features.GetDefaultMailboxQuota
                ' A quota item is added only for a positive default; with 0 or less the parameters
                ' carry no Quota entry at all.
                If iQuota > 0 Then
                    oParameters.SetItemsFromString("Quota", CStr(iQuota), " ", True)
                End If

                ERRCODE = oProvision.Provision(oParameters, "POSTOFFICE")
            End If

            Return ERRCODE

        End Function

        ''' <summary>
        ''' Removes an account and all associated mailboxes
        ''' </summary>
        Public Shared Function Remove(ByVal PostofficeName As String) As Boolean

            Dim ERRCODE As Long = 0
            Dim oProvision As ProvisionCylaTia
            oProvision = New ProvisionCylaTia

            Dim oParameters As ProvisionParameterManager
            oParameters = New ProvisionParameterManager

            oParameters.SetItemsFromString("Postoffice", PostofficeName, " ", True)

            ERRCODE = oProvision.Remove(oParameters, "POSTOFFICE")
            ' Returns True exactly when the provisioner's Remove call yields a nonzero code.
            Return (ERRCODE <> 0)

        End Function


    End Class

End Namespace
