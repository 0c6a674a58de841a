''' <summary>
''' Holds a mailbox, a postoffice and a client host address next to a token that is created on first
''' use. Reading Token while it is empty stores and returns a new GUID formatted as 32 hex digits
''' with no hyphens, and later reads return that same value. The value comes only from Guid.NewGuid
''' and does not depend on the other properties.
''' </summary>
Public Class WebSecurityToken

    Public Property Postoffice As String
    Private _Mailbox As String
    Private _Token As String
    Private _UserHostAddress As String

    Public Property Mailbox As String
        Get
            Return _Mailbox
        End Get
        Set(ByVal value As String)
            _Mailbox = value
        End Set
    End Property

    Public Property Token As String
        Get
            ' Setting Token to "" or Nothing makes the next read generate a fresh value.
            If String.IsNullOrEmpty(_Token) Then
                _Token = CreateToken(Postoffice, Mailbox, UserHostAddress)
            End If
            Return _Token
        End Get
        Set(ByVal value As String)
            _Token = value
        End Set
    End Property

    Public Property UserHostAddress As String
        Get
            Return _UserHostAddress
        End Get
        Set(ByVal value As String)
            _UserHostAddress = value
        End Set
    End Property

    Public Sub New(ByVal Mailbox As String, ByVal Postoffice As String, ByVal UserHostAddress As String)
        Me.Mailbox = Mailbox
        Me.Postoffice = Postoffice
        Me.UserHostAddress = UserHostAddress
    End Sub

    Public Sub New()

    End Sub


    Private Shared Function CreateToken(ByVal PostOffice As String, ByVal Mailbox As String, ByVal UserHostAddress As String) As String

        Return System.Guid.NewGuid().ToString("N")

    End Function

End Class
