' Holds one web user's credentials, mailbox, post office, enabled flag and rights, defaulting to
' enabled USER rights.
Option Explicit On
Option Strict On

Namespace CylaTia.Clients.Web

    Public Class WebUser

        Property Credentials As New System.Net.NetworkCredential
        Property Mailbox As String
        Property Postoffice As String
        Property Enabled As Boolean = True
        Property Rights As String = "USER"

    End Class

End Namespace
