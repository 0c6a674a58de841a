''' <summary>Job 17: saving an uploaded file.</summary>
Public Class FileUploadTests
    Inherits TestEnvironment

    <Fact>
    Public Sub SavesTheContentsUnderPathAndName()
        Dim u As New FileUpload With {.Path = Root, .FileName = "report.txt", .bytArrContents = Text.Encoding.ASCII.GetBytes("hello")}
        Assert.Equal(Root & "\", u.Path)
        Dim sFull As String = ""
        Assert.True(u.ResolveFileName(sFull))
        Assert.Equal(Root & "\report.txt", sFull)
        Assert.True(u.Save())
        Assert.Equal("hello", IO.File.ReadAllText(Root & "/report.txt"))
        u.bytArrContents = Text.Encoding.ASCII.GetBytes("hi")
        Assert.True(u.Save())
        Assert.Equal("hi", IO.File.ReadAllText(Root & "/report.txt"))
    End Sub

    <Fact>
    Public Sub SplitsAFullNameAndReportsABadPath()
        Dim u As New FileUpload
        u.FileName = "C:\uploads\in\photo.png" & vbLf
        Assert.Equal("photo.png", u.FileName)
        Assert.Equal("C:\uploads\in\", u.Path)
        u.FileName = "  notes.txt " & vbTab
        Assert.Equal("notes.txt", u.FileName)
        Assert.Equal("photo.png", u.GetFilename("C:/uploads/photo.png"))

        u.bytArrContents = New Byte() {1, 2}
        u.Path = Root & "/nosuch"
        Assert.False(u.Save())
        Assert.Equal(Root & "/nosuch\ is an invalid path", u.UploadError)

        Dim d As UploadFormDetails = u.FormDetails
        Assert.Equal(0, d.Count)
        Assert.Equal("", d.Key(5))
        Assert.Equal("", d.Item(5))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() d.Key(0))
    End Sub

End Class
