' Stand-in for the mail server's administration API (see README): the store of system messages.

Namespace CylaTia.SystemMessages

    Public Class SystemMessage
        Public Id As Integer
        Public Postoffice As String
        Public Mailbox As String
        Public Message As String
        Public Severity As Integer
        Public UtcTime As DateTime

        ''' <summary>UtcTime in local time.</summary>
        Public ReadOnly Property Time As DateTime
            Get
                Return UtcTime.ToLocalTime()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' File systemmessages.tsv: Id, Postoffice, Mailbox, Message, Severity, UtcTime (for example
    ''' 2026-12-01T08:30:00Z).
    ''' </summary>
    Public Class SystemMessagesStore
        Public ReadOnly Messages As New List(Of SystemMessage)

        Public Shared Function Load() As SystemMessagesStore
            Dim oStore As New SystemMessagesStore
            For Each r As String() In Record.Load("systemmessages")
                oStore.Messages.Add(New SystemMessage With {
                    .Id = CInt(r(0)), .Postoffice = Record.Col(r, 1), .Mailbox = Record.Col(r, 2), .Message = Record.Col(r, 3),
                    .Severity = CInt(Val(Record.Col(r, 4))),
                    .UtcTime = DateTime.Parse(Record.Col(r, 5), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)})
            Next
            Return oStore
        End Function
    End Class

End Namespace
