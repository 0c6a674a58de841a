''' <summary>Job 20: web security tokens.</summary>
Public Class WebSecurityTokenTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Builds the path where a token issued to jane at acme is expected on disk, so the tests can
    ''' inspect or age the file directly; it only fits tokens for that user and postoffice.
    ''' </summary>
    Private Function TokenFile(ByVal Token As String) As String
        Return ConfigDir & "/Postoffices/acme/mailboxes/jane/Tokens/" & Token & ".xml"
    End Function

    <Fact>
    Public Sub IssuesValidatesAndDiscardsTokens()
        Dim r As New WebSecurityTokenRepository
        Dim sToken As String = r.IssueToken("jane", "acme", "10.0.0.1")
        Assert.True(IO.File.Exists(TokenFile(sToken)))
        ' Validation passes only when the token, user, postoffice and address all match the issue
        ' call; changing either the address or the user fails.
        Assert.True(r.ValidateToken(sToken, "jane", "acme", "10.0.0.1"))
        Assert.False(r.ValidateToken(sToken, "jane", "acme", "10.0.0.2"))
        Assert.False(r.ValidateToken(sToken, "john", "acme", "10.0.0.1"))
        ' The first discard is expected to return 1, and a repeat after the file is gone to return
        ' 2.
        Assert.Equal(1, r.DiscardToken(sToken, "jane", "acme"))
        Assert.False(r.ValidateToken(sToken, "jane", "acme", "10.0.0.1"))
        Assert.Equal(2, r.DiscardToken(sToken, "jane", "acme"))
    End Sub

    <Fact>
    Public Sub PurgesTokensOverTwoWeeksOld()
        Dim r As New WebSecurityTokenRepository
        Dim sOld As String = r.IssueToken("jane", "acme", "10.0.0.1")
        Dim sNew As String = r.IssueToken("jane", "acme", "10.0.0.1")
        ' Back-dating the files puts one token at 15 days and one at 13, either side of two weeks.
        IO.File.SetLastWriteTime(TokenFile(sOld), Now.AddDays(-15))
        IO.File.SetLastWriteTime(TokenFile(sNew), Now.AddDays(-13))
        Assert.False(r.ValidateToken(sOld, "jane", "acme", "10.0.0.1"))
        ' The old file is expected to be gone after the ValidateToken call on it.
        Assert.False(IO.File.Exists(TokenFile(sOld)))
        Assert.True(r.ValidateToken(sNew, "jane", "acme", "10.0.0.1"))
    End Sub

    <Fact>
    Public Sub RefusesNamesThatLeaveTheTokenFolder()
        Dim r As New WebSecurityTokenRepository
        ' A token name of "../x" and user or postoffice names of ".." or ". ." are each expected
        ' to raise ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() r.ValidateToken("../x", "jane", "acme", ""))
        Assert.Throws(Of ArgumentException)(Sub() r.IssueToken("jane", "..", ""))
        Assert.Throws(Of ArgumentException)(Sub() r.DiscardToken("abc", ". .", "acme"))
        ' A backslash is a folder separator in the paths built, so it may not lead to john's token.
        Dim sJohn As String = r.IssueToken("john", "acme", "10.0.0.1")
        Assert.Throws(Of ArgumentException)(Sub() r.ValidateToken("..\..\john\Tokens\" & sJohn, "jane", "acme", "10.0.0.1"))
        WriteLines(ConfigDir & "/Postoffices/acme/victim.xml", "kept")
        ' From jane's Tokens folder, three "..\" steps climb through jane and mailboxes to acme,
        ' which is where victim.xml lies.
        Assert.Throws(Of ArgumentException)(Sub() r.DiscardToken("..\..\..\victim", "jane", "acme"))
        Assert.True(IO.File.Exists(ConfigDir & "/Postoffices/acme/victim.xml"))
    End Sub

End Class
