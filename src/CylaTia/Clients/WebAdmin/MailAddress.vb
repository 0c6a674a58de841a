Imports CylaTia.Administration

Namespace CylaTia.Clients.WebAdmin

Public Class MailAddress
    ''' <summary>
    ''' BAD_CHARS includes a space, so aliases may not contain one; ADDRESS_BAD_CHARS is the same
    ''' set without the space and is the set used for SMTP addresses.
    ''' </summary>
    Private Const BAD_CHARS As String = "<>*?&#[]'=""% "
    Private Const ADDRESS_BAD_CHARS As String = "<>*?&#[]'=""%"
    Private Const ADDRESS_BAD_MAILBOX_CHARS As String = "<>*?&#[]'=""% @"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Defers entirely to the Administration Mailbox rule, so mailbox-name validation is defined in
    ''' one place.
    ''' </summary>
    Public Shared Function ValidMailBoxName(ByVal sMailboxName As String) As Boolean
        Return CylaTia.Administration.Mailbox.ValidMailboxName(sMailboxName)
    End Function

    Public Shared Function ValidMailAlias(ByVal sAliasName As String) As Boolean
        Dim iPosition As Integer

        ' An alias must be 1 to 200 characters; Len of Nothing is 0, so a null alias is rejected
        ' here.
        If Len(sAliasName) <= 0 Or Len(sAliasName) > 200 Then
            Return False
        End If

        For iPosition = 1 To Len(sAliasName)
            ' InStr returns a position above 0 when the current character is in BAD_CHARS, so
            ' "john smith" fails on the space.
            If InStr(1, BAD_CHARS, Mid(sAliasName, iPosition, 1)) > 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Shared Function ValidSMTPAddressList(ByVal sAliasName As String) As Boolean
        Dim bValid As Boolean = True

        If Not sAliasName.Contains(",") Then
            sAliasName = sAliasName.Replace("; ", ";")
            For Each sAddress As String In sAliasName.Split(";"c)
                ' AndAlso stops validating further items once one address has failed.
                bValid = bValid AndAlso ValidSMTPAddress(sAddress)
            Next
        Else
            bValid = False
        End If

        Return bValid
    End Function

    Public Shared Function ValidSMTPAddress(ByVal sAliasName As String) As Boolean
        Dim iPosition As Integer

        ' An SMTP address must be 1 to 250 characters and contain at least one "@"; where the "@"
        ' sits is not checked.
        If Len(sAliasName) <= 0 Or Len(sAliasName) > 250 Then
            Return False
        ElseIf InStr(1, sAliasName, "@") <= 0 Then
            Return False
        End If

        For iPosition = 1 To Len(sAliasName)
            ' The space is not in ADDRESS_BAD_CHARS, so an address containing spaces passes this
            ' loop.
            If InStr(1, ADDRESS_BAD_CHARS, Mid(sAliasName, iPosition, 1)) > 0 Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
End Namespace
