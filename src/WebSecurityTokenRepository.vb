' Keeps web session tokens as XML files, one per token, in a Tokens folder under each post office
' mailbox in the mail configuration directory. IssueToken writes a new WebSecurityToken.
' ValidateToken first purges that mailbox's stale files, then reads the named token back and
' accepts it only when its stored client address matches. Every path passes through GetTokenFile
' and GetTokenDirectory, which refuse names that could escape their own path segment.
Imports System.IO
Imports System.IO.Path
Imports System.Xml.Serialization
Imports CylaTia.Administration.modConfig
Imports CylaTia.Administration.modLibrary

Public Class WebSecurityTokenRepository

    ''' <summary>
    ''' Any file already holding the same token id is overwritten, since WriteToken opens with
    ''' FileMode.Create.
    ''' </summary>
    Public Function IssueToken(ByVal Mailbox As String, ByVal Postoffice As String, UserHostAddress As String) As String

        Dim t As WebSecurityToken

        t = New WebSecurityToken(Mailbox, Postoffice, UserHostAddress)

        Me.WriteToken(t)

        Return t.Token

    End Function
    Public Function ValidateToken(ByVal Token As String, ByVal Mailbox As String, ByVal Postoffice As String, _
        ByVal UserHostAddress As String) As Boolean

        Dim ta As WebSecurityToken
        Dim isValid As Boolean = False

        ' Purging runs before the read, so a token last written more than 336 hours ago is deleted
        ' here and then reads back as Nothing.
        Me.PurgeExpiredTokens(Mailbox, Postoffice)
        ta = Me.ReadToken(Token, Mailbox, Postoffice)
        If ta IsNot Nothing Then
            ' A token presented from any address other than the one stored with it fails.
            If ta.UserHostAddress = UserHostAddress Then
                isValid = True
            End If
        End If

        Return isValid

    End Function
    ''' <summary>
    ''' Returns 2 when the file is absent before or during deletion, 1 when deleted, and 0 for any
    ''' other failure.
    ''' </summary>
    Public Function DiscardToken(ByVal Token As String, ByVal Mailbox As String, ByVal Postoffice As String) As Integer

        Dim tokenFile As FileInfo

        tokenFile = GetTokenFile(Token, Mailbox, Postoffice)
        If Not tokenFile.Exists Then Return 2
        DiscardToken = 1

        Try
            tokenFile.Delete()
        Catch ex As FileNotFoundException
            DiscardToken = 2
        Catch ex As UnauthorizedAccessException
            DiscardToken = 0
        Catch ex As Exception
            DiscardToken = 0
        End Try

    End Function

    Private Sub PurgeExpiredTokens(ByVal mailbox As String, ByVal postoffice As String)

        Dim tokenDir As DirectoryInfo
        Dim dtHours As Double
        Dim lastModified As DateTime
        Dim path As String

        tokenDir = GetTokenDirectory(mailbox, postoffice)

        If Not tokenDir.Exists Then Exit Sub

        For Each tokenFile In tokenDir.GetFiles

            Try

                path = tokenDir.FullName & "\" & tokenFile.Name
                lastModified = File.GetLastWriteTime(path)
                ' DateDiff counts hour boundaries crossed, so a file written 15 days ago gives
                ' 360, above the 336 limit, and is deleted.
                dtHours = DateDiff(DateInterval.Hour, lastModified, Now())

                ' Set to purge security tokens older than 2 weeks
                If dtHours > (24 * 14) Then
                    Try
                        ' Failures are swallowed so one locked file does not stop the loop.
                        File.Delete(path)
                    Catch eFile As Exception
                    End Try
                End If

            Catch ePath As Exception

            End Try

        Next

    End Sub
    Private Function ReadToken(ByVal token As String, ByVal mailbox As String, ByVal postoffice As String) As WebSecurityToken

        Dim serializer As XmlSerializer
        Dim tokenFile As FileInfo
        Dim x As WebSecurityToken = Nothing

        serializer = New XmlSerializer(GetType(WebSecurityToken))
        tokenFile = GetTokenFile(token, mailbox, postoffice)

        If tokenFile.Exists Then
            Using stream = tokenFile.OpenRead
                ' A malformed file makes Deserialize throw, and nothing here catches it.
                x = CType(serializer.Deserialize(stream), WebSecurityToken)
            End Using
        End If

        Return x

    End Function
    Private Sub WriteToken(ByVal token As WebSecurityToken)

        Dim serializer As XmlSerializer
        Dim tokenFile As FileInfo

        serializer = New XmlSerializer(GetType(WebSecurityToken))
        tokenFile = GetTokenFile(token.Token, token.Mailbox, token.Postoffice)
        tokenFile.Directory.Create()

        Using stream = tokenFile.Open(FileMode.Create)
            serializer.Serialize(stream, token)
        End Using

    End Sub
    Private Function GetTokenFile(ByVal tokenId As String, ByVal mailbox As String, ByVal postoffice As String) As FileInfo

        Dim tokenFileName As String

        ' Checked before building the name so the token id cannot point outside the Tokens folder.
        If Not IsPathSegment(tokenId) Then Throw New ArgumentException("Invalid token.", "tokenId")

        tokenFileName = tokenId & ".xml"

        Return New FileInfo(String.Format("{0}\{1}", _
                GetTokenDirectory(mailbox, postoffice).FullName, tokenFileName))

    End Function
    Private Function GetTokenDirectory(ByVal mailbox As String, ByVal postoffice As String, Optional ByVal create As Boolean = True) As DirectoryInfo

        Dim dir As String

        If Not IsPathSegment(postoffice) Then Throw New ArgumentException("Invalid postoffice name.", "postoffice")
        If Not IsPathSegment(mailbox) Then Throw New ArgumentException("Invalid mailbox name.", "mailbox")

        dir = GetMailConfigDirectory("") & String.Format("\Postoffices\{0}\mailboxes\{1}\Tokens", postoffice, mailbox)
        ' With the default create argument the folder is made on every lookup, including purges
        ' and reads.
        If create AndAlso Not FileOrDirectoryExists(dir) Then Directory.CreateDirectory(dir)

        Return New DirectoryInfo(dir)

    End Function
    Private Shared Function IsPathSegment(ByVal name As String) As Boolean

        If String.IsNullOrEmpty(name) Then Return True
        ' Names made only of dots and spaces, such as "..", are refused because they would name
        ' the current or parent folder; null or empty passes.
        If name.Trim("."c, " "c).Length = 0 Then Return False

        ' A backslash is refused too: on some platforms it is not an invalid file name character,
        ' yet the paths built here take it as a folder separator.
        Return name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso name.IndexOf("\"c) < 0

    End Function

End Class
