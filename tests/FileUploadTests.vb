''' <summary>Job 17: saving an uploaded file.</summary>
Public Class FileUploadTests
    Inherits TestEnvironment

    ''' <summary>A POST whose multipart body the web server hands to System.Web.</summary>
    Private Class PostedRequest
        Inherits Web.Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' The encoded multipart body, built once in the constructor and handed out whole by
        ''' GetPreloadedEntityBody.
        ''' </summary>
        Private ReadOnly Body As Byte()
        Private Const BOUNDARY As String = "XyZ"

        Public Sub New(ByVal Fields As String(,), ByVal FileName As String, ByVal Contents As String)
            ' The request is rooted at / with the temp folder as its physical path, and its output
            ' goes to a StringWriter that is not read here.
            MyBase.New("/", IO.Path.GetTempPath(), "upload.aspx", "", New IO.StringWriter())
            Dim s As New Text.StringBuilder
            ' Each row of Fields is a name and value pair that becomes one form-data part. The
            ' file part is added only when a file name is given, and the closing boundary ends
            ' with two extra dashes.
            For i As Integer = 0 To Fields.GetUpperBound(0)
                s.Append("--" & BOUNDARY & vbCrLf & "Content-Disposition: form-data; name=""" & Fields(i, 0) & """" & vbCrLf & vbCrLf & Fields(i, 1) & vbCrLf)
            Next
            If FileName IsNot Nothing Then
                s.Append("--" & BOUNDARY & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & FileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & Contents & vbCrLf)
            End If
            ' The whole body is encoded as ASCII, so the contents passed in must be plain ASCII
            ' text to arrive unchanged.
            Body = Text.Encoding.ASCII.GetBytes(s.Append("--" & BOUNDARY & "--" & vbCrLf).ToString())
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal Index As Integer) As String
            ' The content type carries the boundary so System.Web can split the parts, and the
            ' length matches the preloaded body.
            If Index = HeaderContentType Then Return "multipart/form-data; boundary=" & BOUNDARY
            If Index = HeaderContentLength Then Return Body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(Index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function

        ''' <summary>
        ''' Reports that the whole body is already held in Body.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class

    Private Shared Function Posted(ByVal Fields As String(,), ByVal FileName As String, ByVal Contents As String) As FileUpload
        ' FileUpload reads the posted request while it is being constructed. The context is
        ' therefore set only around New and cleared in Finally, so later tests run without a
        ' current context.
        Web.HttpContext.Current = New Web.HttpContext(New PostedRequest(Fields, FileName, Contents))
        Try
            Return New FileUpload
        Finally
            Web.HttpContext.Current = Nothing
        End Try
    End Function

    <Fact>
    Public Sub SavesTheContentsUnderPathAndName()
        Dim u As New FileUpload With {.Path = Root, .FileName = "report.txt", .bytArrContents = Text.Encoding.ASCII.GetBytes("hello")}
        ' Setting Path appends a backslash, and ResolveFileName joins Path and FileName into the
        ' full name.
        Assert.Equal(Root & "\", u.Path)
        Dim sFull As String = ""
        Assert.True(u.ResolveFileName(sFull))
        Assert.Equal(Root & "\report.txt", sFull)
        Assert.True(u.Save())
        Assert.Equal("hello", IO.File.ReadAllText(Root & "/report.txt"))
        ' Save overwrites an existing file, so the second write leaves only hi.
        u.bytArrContents = Text.Encoding.ASCII.GetBytes("hi")
        Assert.True(u.Save())
        Assert.Equal("hi", IO.File.ReadAllText(Root & "/report.txt"))
    End Sub

    <Fact>
    Public Sub ReadsThePostedFormAndFile()
        Dim u As FileUpload = Posted({{"folder", "Inbox"}, {"note", "first"}}, "photo.png", "PNGDATA")
        ' Form fields are kept in posting order and indexed from 1. The file part is not among
        ' them; its name becomes FileName instead.
        Assert.Equal(2, u.FormDetails.Count)
        Assert.Equal("folder", u.FormDetails.Key(1))
        Assert.Equal("Inbox", u.FormDetails.Item(1))
        Assert.Equal("note", u.FormDetails.Key(2))
        Assert.Equal("first", u.FormDetails.Item(2))
        Assert.Equal("photo.png", u.FileName)
        u.Path = Root
        Assert.True(u.Save())
        Assert.Equal("PNGDATA", IO.File.ReadAllText(Root & "/photo.png"))
    End Sub

    <Fact>
    Public Sub RefusesAMissingOrEmptyFile()
        ' Without a file part, Save fails and sets UploadError. A file part with no contents fails
        ' with its own message and writes nothing.
        Dim u As FileUpload = Posted({{"folder", "Inbox"}}, Nothing, Nothing)
        u.Path = Root
        Assert.False(u.Save())
        Assert.Equal("No File was Uploaded", u.UploadError)
        u = Posted({{"folder", "Inbox"}}, "empty.txt", "")
        u.Path = Root
        Assert.False(u.Save())
        Assert.Equal("The Uploaded File is Empty", u.UploadError)
        Assert.False(IO.File.Exists(Root & "/empty.txt"))
    End Sub

    <Fact>
    Public Sub SplitsAFullNameAndReportsABadPath()
        Dim u As New FileUpload
        Dim sFull As String = ""
        u.FileName = "report.txt"
        Assert.True(u.ResolveFileName(sFull))
        ' With no Path set, the folder is the application base directory with any trailing slash
        ' trimmed and a backslash added.
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\"
        Assert.Equal(sFolder, u.Path)
        Assert.Equal(sFolder & "report.txt", sFull)

        ' A full name is split: the folder goes to Path and the last part to FileName, with
        ' surrounding spaces, tabs and line feeds trimmed.
        u.FileName = "C:\uploads\in\photo.png" & vbLf
        Assert.Equal("photo.png", u.FileName)
        Assert.Equal("C:\uploads\in\", u.Path)
        u.FileName = "  notes.txt " & vbTab
        Assert.Equal("notes.txt", u.FileName)
        ' GetFilename also splits on forward slashes.
        Assert.Equal("photo.png", u.GetFilename("C:/uploads/photo.png"))

        u.bytArrContents = New Byte() {1, 2}
        ' Save fails on a folder that does not exist. The message is the path with its added
        ' backslash, followed by the words is an invalid path.
        u.Path = Root & "/nosuch"
        Assert.False(u.Save())
        Assert.Equal(Root & "/nosuch\ is an invalid path", u.UploadError)
    End Sub

End Class
