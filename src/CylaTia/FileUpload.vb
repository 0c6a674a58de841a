Option Compare Text
Imports System.IO
Imports Microsoft.VisualBasic
Imports CylaTia
Namespace CylaTia
''' <summary>
''' Captures a posted form and its first uploaded file when constructed. Path and FileName then
''' choose where the file goes, and Save writes the bytes there, reporting problems through
''' UploadError.
''' </summary>
Public Class FileUpload
    Dim poFormDetails As UploadFormDetails
    Dim psPath As String
    Dim psSaveAs As String
    Dim sData As String
    ''' <summary>
    ''' Holds the current ASP.NET Request, late-bound as Object.
    ''' </summary>
    Dim poSavedRequest As Object
    Dim psUserFileName As String
    Dim plFileStart As Integer
    Dim plFileEnd As Integer
    Dim pbNoFileName As Boolean
    Dim pbNoFileContents As Boolean
    Dim pbytArrContents() As Byte
    Dim psError As String
    Private Const TextCompare As Short = 1

    Public Sub New()
        ' Outside an HTTP request nothing is captured. A later Save then fails with "No File was
        ' Uploaded", because the file name resolves to nothing.
        If System.Web.HttpContext.Current Is Nothing Then Exit Sub
        poSavedRequest = System.Web.HttpContext.Current.Request
        Dim sKey As String
        ' Add stores the pair and Increment raises Count; Add does not touch Count, so both calls
        ' are needed.
        For Each sKey In poSavedRequest.Form.Keys
            FormDetails.Add(sKey, poSavedRequest.Form(sKey))
            FormDetails.Increment()
        Next
        ' Only the first posted file is read; any other files in the request are ignored.
        If poSavedRequest.Files.Count > 0 Then
            Dim oFile As System.Web.HttpPostedFile = poSavedRequest.Files(0)
            psUserFileName = oFile.FileName
            pbytArrContents = New System.IO.BinaryReader(oFile.InputStream).ReadBytes(oFile.ContentLength)
        End If
    End Sub

    ''' <summary>
    ''' Reading Path when no path is set calls ResolveFileName, which fills in the assembly folder
    ''' and, as a side effect, the save name.
    ''' </summary>
    Public Property Path() As String
        Get
            Dim sFilename As String = ""
            If psPath = "" Then
                Call ResolveFileName(sFilename)
            End If
            Path = psPath
        End Get
        Set(ByVal pathValue As String)
            ' A trailing backslash is always ensured: "C:\Uploads" becomes "C:\Uploads\", and an
            ' empty string becomes "\".
            If Right(pathValue, 1) <> "\" Then
                pathValue = pathValue & "\"
            End If
            psPath = pathValue
        End Set
    End Property

    ''' <summary>
    ''' Reading FileName when none is set falls back, through ResolveFileName, to the name of the
    ''' uploaded file.
    ''' </summary>
    Public Property FileName() As String
        Get
            Dim sFilename As String = ""
            If psSaveAs = "" Then
                Call ResolveFileName(sFilename)
            End If
            FileName = psSaveAs
        End Get
        Set(ByVal nameValue As String)
            Dim s As String
            ' Line feeds are removed. A value with a backslash is split: "C:\Temp\a.txt" sets the
            ' save name "a.txt" and Path "C:\Temp\". Any other value is trimmed of surrounding
            ' whitespace and control characters.
            s = Replace(nameValue, vbLf, "")
            If InStr(s, "\", CompareMethod.Text) > 0 Then
                psSaveAs = VB6GetFilenameOnly(s)
                Path = VB6GetFilePath(s)
            Else
                psSaveAs = TrimWhiteSpace(s)
            End If
        End Set
    End Property

    Public Property bytArrContents() As Byte()
        Get
            Return pbytArrContents
        End Get
        Set(ByVal contentsValue As Byte())
            pbytArrContents = contentsValue
        End Set
    End Property

    ''' <summary>
    ''' Holds the last message set by Save or ResolveFileName; success does not clear it.
    ''' </summary>
    Public ReadOnly Property UploadError() As String
        Get
            UploadError = psError
        End Get
    End Property

    ''' <summary>
    ''' Created on first access, so the constructor's Add calls and any caller share one instance.
    ''' </summary>
    Public ReadOnly Property FormDetails() As UploadFormDetails
        Get
            If poFormDetails Is Nothing Then
                poFormDetails = New UploadFormDetails
            End If
            FormDetails = poFormDetails
        End Get
    End Property

    Private Function GetDefaultPath() As String
        Dim dp As String
        ' Takes the directory of the executing assembly's file, converting its CodeBase URI to a
        ' local path.
        dp = System.IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
        If Right(dp, 1) <> "\" Then
            dp = dp & "\"
        End If
        GetDefaultPath = dp
    End Function

    ''' <summary>
    ''' Fills in the defaults (assembly folder, uploaded file name) and checks with Dir that the
    ''' folder exists. On success it sets FullPath to folder plus name and returns True. On failure
    ''' FullPath is left unchanged and UploadError is set.
    ''' </summary>
    Public Function ResolveFileName(ByRef FullPath As String) As Boolean
        Dim sPath As String
        Dim sSaveAs As String
        Dim bPathIsValid As Boolean
        Dim sDirChk As String

        If psPath = "" Then
            psPath = GetDefaultPath()
        End If
        sPath = psPath
        sSaveAs = psSaveAs

        ' The derived name is stored back, so later reads of FileName return it.
        If sSaveAs = "" Then
            sSaveAs = GetFilename(psUserFileName)
            psSaveAs = sSaveAs
        End If

        If Right(psPath, 1) = "\" Then
            sDirChk = Dir(Left(psPath, Len(psPath) - 1), vbDirectory)
        Else
            sDirChk = Dir(psPath, vbDirectory)
        End If
        ' Dir returns an empty string when no matching folder exists, and that case marks the path
        ' invalid.
        If Len(sDirChk) = 0 Then
            bPathIsValid = False
        Else
            bPathIsValid = True
        End If

        If bPathIsValid = False Then
            psError = sPath & " is an invalid path"
        Else
            FullPath = psPath & sSaveAs
        End If

        ResolveFileName = bPathIsValid
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash. With no backslash (UBound 0) it returns "", and
    ''' "C:\Temp\" also gives "" because its last segment is empty.
    ''' </summary>
    Private Function VB6GetFilenameOnly(ByRef FullPath As String) As String
        Dim lCount As Short
        If Len(FullPath) = 0 Then
            VB6GetFilenameOnly = ""
            Exit Function
        End If
        Dim sArray() As String
        sArray = Split(FullPath, "\")
        lCount = UBound(sArray)

        VB6GetFilenameOnly = IIf(lCount = 0, "", sArray(lCount))
    End Function

    ''' <summary>
    ''' Joins every segment except the last, each followed by a backslash: "C:\Temp\a.txt" gives
    ''' "C:\Temp\". A string with no backslash gives "".
    ''' </summary>
    Private Function VB6GetFilePath(ByRef FullPath As String) As String
        Dim sPath As String
        Dim sArray() As String
        Dim lCount As Short
        Dim lAdd As Short
        Dim lUbound As Short
        sPath = ""
        sArray = Split(FullPath, "\")
        lAdd = LBound(sArray)
        lUbound = UBound(sArray) - 1
        If lUbound >= LBound(sArray) Then
            For lCount = lAdd To lUbound
                sPath = sPath & sArray(lCount) & "\"
            Next
        End If
        VB6GetFilePath = sPath
    End Function

    ''' <summary>
    ''' Strips leading and trailing characters with codes up to &amp;H20 (spaces and control
    ''' characters). For example, "  a " loses its leading spaces at position 3, becoming "a ", then
    ''' keeps Left(…,1), giving "a". An all-blank string ends up "".
    ''' </summary>
    Private Function TrimWhiteSpace(ByVal MainString As String) As String
        Dim position As Integer
        Dim currentTest As String
        Dim length As Integer
        Dim TestString As String
        TestString = MainString
        length = Len(MainString)
        If length > 0 Then
            For position = 1 To length
                currentTest = Mid(TestString, position, 1)
                If (Asc(currentTest) > &H20S) Then

                    Exit For
                End If
            Next
            TestString = Mid(TestString, position)
            length = Len(TestString)
            If (length > 0) Then
                For position = length To 1 Step -1
                    currentTest = Mid(TestString, position, 1)

                    If Asc(currentTest) > &H20S Then
                        Exit For
                    End If
                Next
            End If
            TestString = Left(TestString, position)
        End If
        TrimWhiteSpace = TestString
    End Function

    ''' <summary>
    ''' Returns True only after the bytes are written. Each failure path leaves the result False and
    ''' puts the reason in UploadError.
    ''' </summary>
    Public Function Save() As Boolean
        Dim lFreeFile As Short
        Dim sSaveFilePath As String
        sSaveFilePath = ""
        On Error GoTo HandleError
        lFreeFile = FreeFile()
        ' No name means neither an explicit save name nor a name on the uploaded file; Nothing
        ' compares equal to "" here.
        pbNoFileName = (psSaveAs = "" And GetFilename(psUserFileName) = "")
        pbNoFileContents = (pbytArrContents Is Nothing OrElse pbytArrContents.Length = 0)
        If pbNoFileName Then
            psError = "No File was Uploaded"
            Exit Function
        End If
        If pbNoFileContents Then
            psError = "The Uploaded File is Empty"
            Exit Function
        End If
        If ResolveFileName(sSaveFilePath) = False Then Exit Function
        ' An existing target is deleted first. Errors from that deletion are ignored, and the
        ' handler is restored before the write.
        If Dir(sSaveFilePath) <> "" Then
            On Error Resume Next
            Kill(sSaveFilePath)
            On Error GoTo HandleError
        End If
        FileOpen(lFreeFile, sSaveFilePath, OpenMode.Binary, OpenAccess.Write)
        FilePut(lFreeFile, pbytArrContents)
        FileClose(lFreeFile)
        Save = True
        Exit Function
' Any error from opening or writing is recorded as the message, and the file number is closed.
HandleError:
        psError = Err.Description
        FileClose(lFreeFile)
    End Function

    ''' <summary>
    ''' Path.GetFileName drops any directory part a browser sends with the file name. If it raises
    ''' an error, the result stays Nothing.
    ''' </summary>
    Public Function GetFilename(ByRef sPath As String) As String
        On Error Resume Next
        GetFilename = System.IO.Path.GetFileName(sPath)
    End Function

End Class
End Namespace
