' Declares fixed-layout structures and native entry points for enumerating folders, messages,
' message-control records and BLOBs, for time conversion, and for host and folder scanning. It
' also provides registry-based helpers that locate the mail store and maintain folder index marker
' files. Store paths are built from the mail root, the post office, "MAILROOT", the user name and
' the relative folder. IsUnderMailRoot checks each built path before FolderIsDirty reads or
' MakeFolderDirty writes a marker. Both helpers skip the marker files entirely when index files
' are disabled in the registry.
Imports CylaTia.Administration
Imports System.Runtime.InteropServices
Namespace CylaTia
Public Module Common
    ''' <summary>
    ''' VBFixedString with ByValTStr marshals each string as an inline character buffer of SizeConst
    ''' characters. The field order and these sizes therefore fix the layout that the native
    ''' functions receive by reference.
    ''' </summary>
    Public Structure IMESSAGEFILETYPE
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Public FolderPath As String
        Public MessageSize As Integer
        Public MessageDateTime As Integer
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public MessageID As String
    End Structure

    Public Structure IMESSAGECONTROLTYPE
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Public FolderPath As String
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public ComputerName As String
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public DomainName As String
        <VBFixedString(24000), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=24000)> Public Recipients As String
        <VBFixedString(512), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=512)> Public MsgSender As String
        Public TimeAcquired As Integer
        Public NextSendTime As Integer
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public MessageID As String
        Public NumRetries As Integer
        Public CurrentState As Integer
        <VBFixedString(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public Priority As String
        <VBFixedString(16), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Public Status As String
    End Structure


    Public Structure IBLOBTYPE
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Public FileName As String
        <VBFixedString(8192), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8192)> Public Data As String
        Public Size As Integer
    End Structure

    Public Structure IFOLDERTYPE
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Public ParentFolderPath As String
        <VBFixedString(512), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=512)> Public FolderName As String
        Public FolderSize As Integer
    End Structure


    ''' <summary>
    ''' This is private and is called only from MakeDir, whose handler falls back to MkDir if the
    ''' call throws.
    ''' </summary>
    Private Declare Function CreateSystemFolder Lib "MEAISO.DLL" (ByVal sPath As String) As Integer

    Public Declare Function UnixTimeToFileTime Lib "MEAISP.DLL" (ByVal unixtime As Integer, ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function UnixTimeFromFileTime Lib "MEAISP.DLL" (ByRef FT As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Public Declare Function StoreItem_FreeProperty Lib "MEAISP.DLL" (ByVal lpResult As IntPtr) As Integer
    Public Declare Function FolderAdd Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderGet Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderRemove Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderEdit Lib "MEAISP.DLL" (ByRef lpSourceFolder As IFOLDERTYPE, ByRef lpTargetFolder As IFOLDERTYPE) As Integer
    ''' <summary>
    ''' Each FindFirst and FindNext pair takes the same structure type by reference, so one variable
    ''' can be passed to both calls.
    ''' </summary>
    Public Declare Function FolderFindFirst Lib "MEAISP.DLL" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindNext Lib "MEAISP.DLL" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function CommandMessageGet Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageSet Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindNext Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindFirst Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function MessagesFindNext Lib "MEAISP.DLL" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer
    Public Declare Function MessagesFindFirst Lib "MEAISP.DLL" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer
    Public Declare Function BLOBGetFirstChunk Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetNextChunk Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetSize Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function SetCurrentHost Lib "MEAISP.DLL" (ByVal CurrentHost As String) As Integer
    Public Declare Function ScanFolders Lib "MEAISP.DLL" (ByVal FolderPath As String, ByVal ReScan As Boolean, ByVal ClearRecent As Boolean) As Integer
    Public Declare Function ScanContacts Lib "MEAISP.DLL" (ByVal FolderPath As String, ByVal ReScan As Boolean) As Integer

    ''' <summary>
    ''' Callers test the result only against 0, so nonzero enables the marker files.
    ''' </summary>
    Public Function IndexFilesEnabled() As Integer
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Index Files Enabled", 0, "")
    End Function

    ''' <summary>
    ''' Uses the "Mail Root" value when it is not empty. Otherwise it appends "\POSTOFFICES" to
    ''' "Data Directory", so "C:\Data" gives "C:\Data\POSTOFFICES". An error in the second read
    ''' makes it return an empty string.
    ''' </summary>
    Public Function GetMailRoot() As String
        On Error Resume Next
        Dim sMailRoot As String
        sMailRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Mail Root", "", "")
        If Len(sMailRoot) > 0 Then
            GetMailRoot = sMailRoot
            Exit Function
        End If
        On Error GoTo Error_Handler
        GetMailRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Data Directory", "", "") & "\POSTOFFICES"
        Exit Function
Error_Handler:
        Err.Clear()
        On Error Resume Next
        GetMailRoot = ""
    End Function

    ''' <summary>
    ''' GetFullPath resolves "." and ".." segments before the prefix test, so
    ''' "&lt;root&gt;\PO\..\..\x" does not pass. The trailing "\" stops a sibling such as
    ''' "POSTOFFICES2" from matching a root that ends in "POSTOFFICES". Any path that GetFullPath
    ''' rejects returns False.
    ''' </summary>
    Private Function IsUnderMailRoot(ByVal sPath As String) As Boolean
        Try
            Dim sRoot As String = System.IO.Path.GetFullPath(GetMailRoot() & "\")
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sRoot, System.StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 only when index files are enabled, the marker path lies under the mail root, the
    ''' folder's "_INDEX.XML" exists and its "_CHANGE.DTY" does not. Every other path through the
    ''' code leaves 1.
    ''' </summary>
    Public Function FolderIsDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        On Error Resume Next
        Dim bDirty As Integer
        Dim FullFileName As String

        bDirty = 1

        If IndexFilesEnabled() <> 0 AndAlso IsUnderMailRoot(GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & UserName & RelativeFolderPath & "\_CHANGE.DTY") Then
            If Len(Dir(GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & UserName & RelativeFolderPath & "\_INDEX.XML")) > 0 Then
                FullFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & UserName & RelativeFolderPath & "\_CHANGE.DTY"
                If Len(Dir(FullFileName)) > 0 Then
                    If UCase(RelativeFolderPath) = "\INBOX" Then
                        FullFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & UserName & "\_*.NEW"
                        If Len(Dir(FullFileName)) > 0 Then
                            bDirty = 1
                        End If
                    Else
                        bDirty = 1
                    End If
                Else
                    bDirty = 0
                End If
            Else
                bDirty = 1
            End If
        End If
        FolderIsDirty = bDirty
    End Function

    ''' <summary>
    ''' Tries the native CreateSystemFolder first. If that call throws, for example because the
    ''' library cannot be loaded, MkDir creates the folder instead.
    ''' </summary>
    Public Function MakeDir(ByVal sPath As String) As Integer
        Try
            CreateSystemFolder(sPath)
        Catch ex As Exception
            MkDir(sPath)
        End Try
    End Function

    ''' <summary>
    ''' The bytes read as text in the given charset, for example UTF-8.
    ''' </summary>
    Public Function MakeUTF8ResponseString(ByVal bBytes() As Byte, ByVal sCharset As String) As String
        ' GetEncoding throws for a charset name it does not recognise, and nothing here catches
        ' that exception.
        Return System.Text.Encoding.GetEncoding(sCharset).GetString(bBytes)
    End Function

    ''' <summary>
    ''' Creates or overwrites "_CHANGE.DTY" in the folder, whose presence is what FolderIsDirty
    ''' tests. The line written is only text for a person reading the file. Failures such as a
    ''' missing folder are passed over by On Error Resume Next.
    ''' </summary>
    Public Sub MakeFolderDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String)
        On Error Resume Next
        Dim FullFileName As String
        Dim FileNum As Short

        If IndexFilesEnabled() <> 0 Then
            FullFileName = GetMailRoot() & "\" & Postoffice & "\MAILROOT\" & UserName & RelativeFolderPath & "\_CHANGE.DTY"
            ' This is the same path check that FolderIsDirty applies, and it runs before any file
            ' is opened.
            If Not IsUnderMailRoot(FullFileName) Then
                Exit Sub
            End If
            ' FreeFile supplies an unused file number for the FileOpen, PrintLine and FileClose
            ' calls that follow.
            FileNum = CShort(FreeFile())
            FileOpen(FileNum, FullFileName, OpenMode.Output)
            PrintLine(FileNum, "This file denotes that this folder is out of date")
            FileClose(FileNum)
        End If
    End Sub

End Module
End Namespace
