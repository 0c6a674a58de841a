' Turns the stored system messages into a DataTable. GetSystemMessages defines seven typed
' columns, loads the message store once, and adds one row per message, carrying both the UTC and
' local times as the message supplies them.
Imports CylaTia.SystemMessages

Public Module modSystem

    Public Function GetSystemMessages() As DataTable

        Dim dtbl As New DataTable

        dtbl.Columns.Add("Id", Type.GetType("System.Int32"))
        dtbl.Columns.Add("Postoffice", Type.GetType("System.String"))
        dtbl.Columns.Add("Mailbox", Type.GetType("System.String"))
        dtbl.Columns.Add("Message", Type.GetType("System.String"))
        dtbl.Columns.Add("Severity", Type.GetType("System.Int32"))
        dtbl.Columns.Add("UtcTime", Type.GetType("System.DateTime"))
        dtbl.Columns.Add("Time", Type.GetType("System.DateTime"))

        Dim oSystemMessageStore = SystemMessagesStore.Load()
        ' A message whose values cannot be stored in its row, such as one that fails conversion to
        ' a column type, is skipped by the empty Catch. The table may therefore hold fewer rows
        ' than the store has messages.
        For Each oSystemMessage In oSystemMessageStore.Messages

            Try

                Dim rowNew As DataRow
                rowNew = dtbl.NewRow()
                rowNew.Item("Id") = oSystemMessage.Id
                rowNew.Item("Mailbox") = oSystemMessage.Mailbox
                rowNew.Item("Message") = oSystemMessage.Message
                rowNew.Item("Postoffice") = oSystemMessage.Postoffice
                rowNew.Item("Severity") = oSystemMessage.Severity
                rowNew.Item("UtcTime") = oSystemMessage.UtcTime
                rowNew.Item("Time") = oSystemMessage.Time
                dtbl.Rows.Add(rowNew)

            Catch ex As Exception

            End Try

        Next

        Return dtbl

    End Function

End Module
