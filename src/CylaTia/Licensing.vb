' Defines license kinds and numeric service identifiers, answers per-service license queries
' through a native function, and derives a product edition number from a registry value.
' GrantedLicense passes a service identifier straight to the native LicenseGranted export and
' returns its integer unchanged. GetProductEdition is shared and uses no state of the class, so it
' can be called without an instance.
Option Strict On


Namespace CylaTia
Public Class Licensing
    'Purpose : Licensing functions.

    Public Const gcME_LICENSE_EVALUATION As Integer = 0
    Public Const gcME_LICENSE_PERPETUAL As Integer = 1
    Public Const gcME_LICENSE_SUBSCRIPTION As Integer = 2
    Public Const gcME_LICENSE_WEBMAIL As Integer = 3
    Public Const gcME_LICENSE_EXPIRED_RECENT As Integer = 4

    ''' <summary>
    ''' Codes at zero or above name a kind of license, while the negative codes name a reason a
    ''' check failed, so the sign alone separates the two groups.
    ''' </summary>
    Public Const gcME_LICENSE_BADPRODUCT As Integer = -1
    Public Const gcME_LICENSE_BADVERSION As Integer = -2
    Public Const gcME_LICENSE_BADNODE As Integer = -3
    Public Const gcME_LICENSE_BADCPU As Integer = -4
    Public Const gcME_LICENSE_EXPIRED As Integer = -5

    ''' <summary>
    ''' Service identifiers step by 100 per service, with sub-features numbered one above their
    ''' parent. For example, 10101 is attachments under the webmail entry 10100. The constants from
    ''' 10104 to 10107 also sit in that webmail range.
    ''' </summary>
    Public Const gcMME_SERVICE_WEBMAIL As Integer = 10100
    Public Const gcMME_SERVICE_WEBMAIL_ATTACHMENTS As Integer = 10101
    Public Const gcMME_SERVICE_WEBMAIL_CALENDAR As Integer = 10102
    Public Const gcMME_SERVICE_WEBMAIL_COLLABORATION As Integer = 10103

    Public Const gcMME_SERVICE_WEBADMIN As Integer = 10200
    Public Const gcMME_SERVICE_SMTP As Integer = 10300
    Public Const gcMME_SERVICE_POP As Integer = 10400
    Public Const gcMME_SERVICE_IMAP As Integer = 10500
    Public Const gcMME_SERVICE_LS As Integer = 10600
    Public Const gcMME_SERVICE_MTA As Integer = 10700
    Public Const gcMME_SERVICE_MTA_FILTERS As Integer = 10701
    Public Const gcMME_SERVICE_HTTP As Integer = 10800
    Public Const gcMME_SERVICE_MAPI As Integer = 10900
    Public Const gcMME_SERVICE_MAPI_PER_SERVER As Integer = 10950

    Public Const gcMME_SERVICE_PO As Integer = 11100
    Public Const gcMME_SERVICE_POPC As Integer = 11200
    Public Const gcMME_SERVICE_RADMS As Integer = 11300
    Public Const gcMME_SERVICE_RADMS_MAILBOXPURGING As Integer = 11301
    Public Const gcMME_SERVICE_RADMS_GREYLISTPURGING As Integer = 11302
    Public Const gcMME_SERVICE_RADMS_SPAMREPORTING As Integer = 11303
    Public Const gcMME_SERVICE_RADMS_QUOTANOTIFY As Integer = 11304

    Public Const gcMME_SERVICE_COLLABORATION As Integer = 11400
    Public Const gcMME_SERVICE_WEBMAIL_CONTACTS As Integer = 10104
    Public Const gcMME_SERVICE_WEBMAIL_SPAMRULES As Integer = 10105
    Public Const gcMME_SERVICE_DIRECTORY As Integer = 10106
    Public Const gcMME_SERVICE_BANNERS As Integer = 10107

    Public Const gcMME_SERVICE_SPAM_WHITELIST As Integer = 11500
    Public Const gcMME_SERVICE_FILESTORE As Integer = 11600
    Public Const gcMME_SERVICE_LDAP As Integer = 11700

    Public Const gcMME_SERVICE_DKIM As Integer = 12100
    Public Const gcMME_SERVICE_SMSC As Integer = 12200
    Public Const gcMME_SERVICE_SYNCML As Integer = 12300
    Public Const gcMME_SERVICE_MOBILE As Integer = 12400
    Public Const gcMME_SERVICE_AUDITING As Integer = 12500
    Public Const gcMME_SERVICE_GROUPEDSTATS As Integer = 12600
    Public Const gcMME_SERVICE_ARCHIVING As Integer = 12700
    Public Const gcMME_SERVICE_LOGARCHIVING As Integer = 12800
    Public Const gcMME_SERVICE_ABUSEPREVENTION As Integer = 12900
    Public Const gcMME_SERVICE_LISTRACKING As Integer = 12901

    ''' <summary>
    ''' Bound to an export of the native MEAISO.DLL library. Because it is private, GrantedLicense
    ''' is the way other code reaches it.
    ''' </summary>
    Private Declare Function LicenseGranted Lib "MEAISO.DLL" (ByVal p0 As Integer) As Integer

    Public Function GrantedLicense(ByVal iService As Integer) As Integer

        Return LicenseGranted(iService)

    End Function

    Public Shared Function GetProductEdition() As Integer

        Dim lReturn As Integer = 0

        Dim lProductCode As Long = Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 0, "")

        ' "/" divides as floating point and CInt rounds to the nearest integer, with ties going to
        ' the even one. So a code of 149 gives 1, 250 gives 2 and 350 gives 4, rather than simply
        ' the hundreds digit.
        lReturn = CInt(lProductCode / 100)

        ' A missing Product Code reads as the default 0, and any code up to 50 rounds to 0. Both
        ' are raised to edition 1, so the result is never below 1.
        If lReturn < 1 Then
            lReturn = 1
        End If

        Return lReturn

    End Function


End Class
End Namespace
