Imports System.Data.SqlClient


Imports System.Security.Principal
Imports System.Resources

Imports System.Collections.Generic

Imports CylaTia.Administration

Namespace CylaTia.Clients.WebAdmin

''' <summary>
''' Holds one user's mailbox settings in public fields, filled by one of the two constructors.
''' </summary>
Public Class UserObject
    Public sMailbox As String
    Public sAccount As String
    Public sPassword As String
    Public sRights As String
    Public lStatus As Int64
    Public RedirectEnabled As Boolean
    Public sRedirectAddress As String
    Public EnforceQuota As Boolean
    Public MailboxSize As Int64
    Public QuotaUnlimited As Boolean
    ''' <summary>
    ''' The first constructor always creates this list. The second stores the caller's list only
    ''' when one is given, so the field stays Nothing if that argument is Nothing.
    ''' </summary>
    Public AddressMaps As List(Of String)
    Public DisplayName As String
    Public AddToDirectory As Boolean


    ''' <summary>
    ''' When bGenerateAddressMaps is True, this overload seeds AddressMaps from
    ''' User.GetDefaultEmailAddressSet for the mailbox and account. Otherwise the list is left
    ''' empty.
    ''' </summary>
    Public Sub New(ByVal sMailbox As String, ByVal sAccount As String, ByVal sPassword As String, ByVal sRights As String, ByVal lStatus As Int64, ByVal RedirectEnabled As Boolean, ByVal sRedirectAddress As String, ByVal EnforceQuota As Boolean, ByVal MailboxSize As Int64, ByVal QuotaUnlimited As Boolean, ByVal bGenerateAddressMaps As Boolean, Optional sDisplayName As String = Nothing, Optional ByVal bAddToDirectory As Boolean = False)

        ' The list must exist before the generated addresses are added to it.
        AddressMaps = New List(Of String)

        If bGenerateAddressMaps = True Then
            Dim arrAddressMaps As String() = User.GetDefaultEmailAddressSet(sMailbox, sAccount)
            For Each sAddressMap As String In arrAddressMaps
                AddressMaps.Add(sAddressMap)
            Next

        End If


        ' Initialise copies the ten core settings. The display name and directory flag are set
        ' separately because Initialise does not take them.
        Initialise(sMailbox, sAccount, sPassword, sRights, lStatus, RedirectEnabled, sRedirectAddress, EnforceQuota, MailboxSize, QuotaUnlimited)
        AddToDirectory = bAddToDirectory
        DisplayName = sDisplayName
    End Sub

    ''' <summary>
    ''' This overload keeps the caller's List itself rather than a copy, so later changes the caller
    ''' makes to that list show up in AddressMaps.
    ''' </summary>
    Public Sub New(ByVal sMailbox As String, ByVal sAccount As String, ByVal sPassword As String, ByVal sRights As String, ByVal lStatus As Int64, ByVal RedirectEnabled As Boolean, ByVal sRedirectAddress As String, ByVal EnforceQuota As Boolean, ByVal MailboxSize As Int64, ByVal QuotaUnlimited As Boolean, ByVal arrAddressMaps As List(Of String), Optional sDisplayName As String = Nothing, Optional ByVal bAddToDirectory As Boolean = False)

        Initialise(sMailbox, sAccount, sPassword, sRights, lStatus, RedirectEnabled, sRedirectAddress, EnforceQuota, MailboxSize, QuotaUnlimited)
        AddToDirectory = bAddToDirectory
        DisplayName = sDisplayName

        If arrAddressMaps IsNot Nothing Then
            AddressMaps = arrAddressMaps
        End If


    End Sub

    ''' <summary>
    ''' Assigns each argument to the field of the same name. Both constructors ignore its Int64
    ''' result.
    ''' </summary>
    Private Function Initialise(ByVal sMailbox As String, ByVal sAccount As String, ByVal sPassword As String, ByVal sRights As String, ByVal lStatus As Int64, ByVal RedirectEnabled As Boolean, ByVal sRedirectAddress As String, ByVal EnforceQuota As Boolean, ByVal MailboxSize As Int64, ByVal QuotaUnlimited As Boolean) As Int64

        Me.sMailbox = sMailbox
        Me.sAccount = sAccount
        Me.sPassword = sPassword
        Me.sRights = sRights
        Me.lStatus = lStatus
        Me.RedirectEnabled = RedirectEnabled
        Me.sRedirectAddress = sRedirectAddress
        Me.EnforceQuota = EnforceQuota
        Me.MailboxSize = MailboxSize
        Me.QuotaUnlimited = QuotaUnlimited

    End Function

End Class
End Namespace
