' Wraps the native directory library MEAIDP.DLL for VB callers and adds a recursive folder-size
' helper. To write a property, the setter asks the library for the property's type code, converts
' the .NET value to match, and calls one of several aliases of the same native setter export. To
' read a property, the getter receives a native buffer pointer and size, converts the buffer
' according to the same type code, and frees it. The charset overloads wrap both paths with MIME
' header encoding or decoding. A struct-based API using IDIRECTORYENTRYTYPE sits alongside the
' property API.
Imports CylaTia.Administration
Imports System.Web
Imports System.IO

Module modDirectory

    ''' <summary>
    ''' Adds up the lengths of the files in d and, recursively, in every subdirectory. For example,
    ''' files of 100 and 50 bytes plus a subfolder holding a 25-byte file give 175.
    ''' </summary>
    Public Function DirSize(ByVal d As System.IO.DirectoryInfo) As Long
        Dim Size As Long = 0
        ' Any error at this level returns 0 for the whole subtree and discards sizes already
        ' counted. A failing subfolder returns 0 from its own call, so its parent still counts its
        ' other contents.
        On Error GoTo Err_Handle
        ' Add file sizes.
        Dim fis As FileInfo() = d.GetFiles()
        Dim fi As FileInfo
        For Each fi In fis
            Size += fi.Length
        Next fi

        ' Add subdirectory sizes.
        Dim dis As DirectoryInfo() = d.GetDirectories()
        Dim di As DirectoryInfo
        For Each di In dis
            Size += DirSize(di)
        Next di
        Return Size
Err_Handle:
        On Error Resume Next
        Return 0
    End Function

    ''' <summary>
    ''' These thin wrappers return the native status code unchanged. The Commit, Create and Clear
    ''' calls take no arguments, so they act on whatever entry the library currently holds.
    ''' </summary>
    Public Function VB_DirectoryEntry_Commit() As Long
        VB_DirectoryEntry_Commit = DirectoryEntry_Commit
    End Function

    Public Function VB_DirectoryEntry_Create() As Long
        VB_DirectoryEntry_Create = Directory_CreateEntry
    End Function

    Public Function VB_DirectoryEntry_Clear() As Long
        VB_DirectoryEntry_Clear = DirectoryEntry_Clear
    End Function

    ''' <summary>
    ''' When XMLParams is omitted, an empty string is passed to the native call.
    ''' </summary>
    Public Function VB_Directory_OpenEntry(ByVal ItemKey As String, Optional ByVal XMLParams As String = "") As Integer
        VB_Directory_OpenEntry = Directory_OpenEntry(ItemKey, XMLParams)
    End Function

    ''' <summary>
    ''' Charset overload: MIME-encodes the value before storing it and returns the numeric status
    ''' converted to String.
    ''' </summary>
    Public Function VB_DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Object, ByVal sCharset As String) As String
        If Not String.IsNullOrEmpty(sCharset) Then
            Dim sEncodedValue As String
            Try
                ' If encoding throws, an empty string is stored instead of the raw value.
                sEncodedValue = EncodeMIMEHeader(PropValue, sCharset)
            Catch ex As Exception
                sEncodedValue = ""
            End Try

            ' A String passed as Object resolves to the three-argument overload, so the type-based
            ' conversion below still applies.
            VB_DirectoryEntry_SetProperty = VB_DirectoryEntry_SetProperty(ItemKey, PropName, sEncodedValue)
        Else
            VB_DirectoryEntry_SetProperty = VB_DirectoryEntry_SetProperty(ItemKey, PropName, PropValue)
        End If

    End Function

    ''' <summary>
    ''' Picks the native marshalling from the type code that the library reports for PropName. The
    ''' result is the native status, or 0 when the type code has no case here.
    ''' </summary>
    Public Function VB_DirectoryEntry_SetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Object) As Long
        Dim Success As Long
        Success = 0


        Dim ppType As Integer
        ppType = DirectoryEntry_GetPropertyType(PropName)
        Select Case ppType
            Case ME_PROPTYPE_SZSTRING
                Dim sPropValue As String
                sPropValue = PropValue
                Success = DirectoryEntry_SetProperty_String(ItemKey, PropName, sPropValue)
            Case ME_PROPTYPE_QPSTRING
                ' First convert to UTF8 bytes. 
                Dim utf8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                ' Converts PropValue to a string, encodes it as UTF-8 bytes, and then
                ' quoted-printable encodes those bytes. The getter's QPSTRING branch reverses
                ' this.
                Dim utf8Bytes As Byte() = utf8.GetBytes(PropValue)

                ' Now encode as quoted-printable
                Dim sPropValue As String
                sPropValue = AdminErrors.QuotedPrintable.EncodeBytes(utf8Bytes, True)
                Success = DirectoryEntry_SetProperty_String(ItemKey, PropName, sPropValue)
            Case ME_PROPTYPE_DOUBLE
                ' From here to the end of the method, a failed conversion does not throw.
                ' BigNumber then stays 0, and that value is still sent.
                On Error Resume Next
                Dim BigNumber As Double
                BigNumber = PropValue
                Success = DirectoryEntry_SetProperty_Dbl(ItemKey, PropName, BigNumber)
            Case ME_PROPTYPE_STRING
                Dim sPropValue As String
                sPropValue = PropValue
                Success = DirectoryEntry_SetProperty_String(ItemKey, PropName, sPropValue)
            Case ME_PROPTYPE_BOOLEAN
                Dim Bool As Boolean
                Bool = PropValue
                ' Passing a Boolean to a ByRef Integer parameter makes VB convert it through a
                ' temporary, so True is sent as -1 and False as 0.
                Success = DirectoryEntry_SetProperty_Int(ItemKey, PropName, Bool)
            Case ME_PROPTYPE_DWORD
                Dim iPropValue As Integer
                iPropValue = PropValue
                Success = DirectoryEntry_SetProperty_Int(ItemKey, PropName, iPropValue)
            Case ME_PROPTYPE_FILETIME
                ' With errors resumed, a failed DateDiff leaves ValInt at 0, which stores the 1970
                ' epoch.
                On Error Resume Next

                Dim ValInt As Long
                Dim MyFT As System.Runtime.InteropServices.ComTypes.FILETIME
                ' Values that are not dates are stored as the largest 32-bit seconds count,
                ' &H7FFFFFFF. The getter turns that count back into its fixed sentinel date.
                If (IsDate(PropValue) = False) Then
                    ValInt = &H7FFFFFFF
                    UnixTimeToFileTime(ValInt, MyFT)
                Else
                    ' Whole seconds since the epoch are taken from PropValue as is, with no
                    ' time-zone conversion in this code. For example, one day after the epoch
                    ' gives 86400.
                    ValInt = DateDiff(DateInterval.Second, #1/1/1970#, PropValue)
                    UnixTimeToFileTime(ValInt, MyFT)
                End If

                Success = DirectoryEntry_SetProperty_FT(ItemKey, PropName, MyFT)
            Case Else
                ' Unhandled type codes are only echoed to the console, and Success stays 0.
                Console.Write(ppType)
        End Select

        VB_DirectoryEntry_SetProperty = Success
    End Function

    ''' <summary>
    ''' Charset overload: converts the raw result to String and MIME-decodes it, but only when both
    ''' the charset and the value are non-empty.
    ''' </summary>
    Public Function VB_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String, ByVal sCharSet As String) As String
        Dim sPropValue As String = VB_DirectoryEntry_GetProperty(ItemKey, PropName)
        If Not String.IsNullOrEmpty(sCharSet) Then
            If Not String.IsNullOrEmpty(sPropValue) Then
                sPropValue = DecodeMIMEHeader(sPropValue, sCharSet)
            End If
        End If

        Return sPropValue
    End Function

    ''' <summary>
    ''' The native call fills lpResult with the address of a buffer it allocated and fills
    ''' lpResultSize with its size. Each branch reads the buffer only when the size is above 1,
    ''' otherwise the result is an empty string. The buffer is freed after reading, so the address
    ''' must not be used afterwards.
    ''' </summary>
    Public Function VB_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object
        Dim lpResult As Long
        Dim lpResultSize As Integer
        Dim Success As Long

        Success = DirectoryEntry_GetProperty(ItemKey, PropName, lpResult, lpResultSize)
        If (Success = 0) Then
            VB_DirectoryEntry_GetProperty = ""
        End If

        VB_DirectoryEntry_GetProperty = ""

        If (lpResultSize > 0) Then
            Select Case DirectoryEntry_GetPropertyType(PropName)
                Case ME_PROPTYPE_FILETIME
                    If (lpResultSize > 1) Then
                        Dim ValInt As Long
                        Dim FT As System.Runtime.InteropServices.ComTypes.FILETIME

                        Dim FTP As New System.IntPtr(lpResult)

                        ' Copies the FILETIME structure out of native memory before the buffer is
                        ' released.
                        FT = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(FTP, GetType(System.Runtime.InteropServices.ComTypes.FILETIME)), System.Runtime.InteropServices.ComTypes.FILETIME)
                        ValInt = UnixTimeFromFileTime(FT)
                        ' The sentinel written by the setter for non-date input comes back as a
                        ' fixed far-future date rather than a computed one.
                        If (ValInt = &H7FFFFFFF) Then
                            VB_DirectoryEntry_GetProperty = #1/1/4501#
                        Else
                            VB_DirectoryEntry_GetProperty = DateAdd(DateInterval.Second, ValInt, #1/1/1970#)
                        End If

                        Success = StoreItem_FreeProperty(lpResult)
                    End If
                Case ME_PROPTYPE_DWORD
                    If (lpResultSize > 1) Then
                        ' Reads a 32-bit integer at the buffer address.
                        VB_DirectoryEntry_GetProperty = Runtime.InteropServices.Marshal.ReadInt32(New System.IntPtr(lpResult))
                        Success = StoreItem_FreeProperty(lpResult)
                    End If
                Case ME_PROPTYPE_QPSTRING
                    If lpResultSize > 1 Then
                        Dim Bp As New System.IntPtr(lpResult)
                        Dim sTemp As String
                        ' Reads an ANSI string, quoted-printable decodes it to bytes, and rebuilds
                        ' the text as UTF-8, mirroring the setter's QPSTRING encoding.
                        sTemp = Runtime.InteropServices.Marshal.PtrToStringAnsi(Bp)
                        VB_DirectoryEntry_GetProperty = CylaTia.Common.MakeUTF8ResponseString(ARPDev.modStrings.ConvertStringToByteArrayEx(AdminErrors.QuotedPrintable.DecodeString(sTemp, False)), "UTF-8")
                        Success = StoreItem_FreeProperty(lpResult)
                    End If
                Case Else
                    ' Every type without its own branch, the string types included, is read as an
                    ' ANSI string.
                    If (lpResultSize > 1) Then
                        Dim Bp As New System.IntPtr(lpResult)
                        VB_DirectoryEntry_GetProperty = Runtime.InteropServices.Marshal.PtrToStringAnsi(Bp)
                        Success = DirectoryEntry_FreeProperty(lpResult)

                    End If
            End Select
        End If

    End Function

    ''' <summary>
    ''' Type codes returned by GetPropertyType. The setter handles 1, 3, 7, 8, 9, 10 and 14, and the
    ''' getter gives 3, 7 and 14 special treatment.
    ''' </summary>
    Public Const ME_PROPTYPE_NOTFOUND = 0
    Public Const ME_PROPTYPE_STRING = 1
    Public Const ME_PROPTYPE_UNIXDATE = 2
    Public Const ME_PROPTYPE_FILETIME = 3
    Public Const ME_PROPTYPE_ISO8601DATE = 4
    Public Const ME_PROPTYPE_VBDATESTRING = 5
    Public Const ME_PROPTYPE_UNIXDATE_STRING = 6
    Public Const ME_PROPTYPE_DWORD = 7
    Public Const ME_PROPTYPE_SZSTRING = 8
    Public Const ME_PROPTYPE_DOUBLE = 9
    Public Const ME_PROPTYPE_BOOLEAN = 10
    Public Const ME_PROPTYPE_QPSTRING = 14

    Declare Function SetCurrentHost Lib "MEAIDP.DLL" (ByVal CurrentHost As String) As Integer
    Declare Function DirectoryEntry_Clear Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_CreateEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_OpenEntry Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal XMLParams As String) As Integer
    Declare Function Directory_CloseEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function DirectoryEntry_SetProperty Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As String) As Integer
    ''' <summary>
    ''' These aliases all bind to the single export DirectoryEntry_SetProperty, and differ only in
    ''' how the value is marshalled. The ByRef variants pass a pointer to the value.
    ''' </summary>
    Declare Function DirectoryEntry_SetProperty_String Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As String) As Integer
    Declare Function DirectoryEntry_SetProperty_FT Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    Declare Function DirectoryEntry_SetProperty_Bool Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByVal PropValue As Boolean) As Integer
    Declare Function DirectoryEntry_SetProperty_Int Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Integer) As Integer
    Declare Function DirectoryEntry_SetProperty_Dbl Lib "MEAIDP.DLL" Alias "DirectoryEntry_SetProperty" (ByVal ItemKey As String, ByVal PropName As String, ByRef PropValue As Double) As Integer
    ''' <summary>
    ''' Result receives a native address as a Long, which callers wrap in an IntPtr and must free
    ''' after reading.
    ''' </summary>
    Declare Function DirectoryEntry_GetProperty Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal PropName As String, ByRef Result As Long, ByRef ResultSize As Integer) As Integer
    Declare Function DirectoryEntry_FreeProperty Lib "MEAIDP.DLL" (ByVal lpResult As IntPtr) As Integer
    ''' <summary>
    ''' The alias maps to the native export GetPropertyType, which both the setter and the getter
    ''' use to choose their conversion.
    ''' </summary>
    Declare Function DirectoryEntry_GetPropertyType Lib "MEAIDP.DLL" Alias "GetPropertyType" (ByVal PropName As String) As Integer
    Declare Function Generate_DirectoryLocatorID Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal XMLParams As String) As Integer
    Declare Function DirectoryEntry_Commit Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_SelectEntry Lib "MEAIDP.DLL" (ByVal URI As String, ByVal XMLParams As String) As Integer
    Declare Function Directory_ClearFilter Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_GetEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_SetFilterProperty Lib "MEAIDP.DLL" (ByVal PropName As String, ByVal PropValue As String) As Integer
    ''' <summary>
    ''' These find functions take no arguments, so any search position must be held inside the
    ''' native library between calls.
    ''' </summary>
    Declare Function Directory_FindFirstEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_FindNextEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_DeleteEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_FindClose Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_SinkFindFirstEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_SinkFindNextEntry Lib "MEAIDP.DLL" () As Integer
    Declare Function Directory_SinkFindClose Lib "MEAIDP.DLL" () As Integer


    '  STANDARD TYPE PROPERTY DEFINES
    Public Const gc_PRS_DISPLAY_NAME = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID = "PRS_DLID"

    '  CYLATIA DIRECTORY SPECIFIC PROPERTY DEFINES
    Public Const gc_MEPROP_POSTOFFICE_TAG = "POSTOFFICE"

    Public Const gc_MEPROP_DIRECTORYID_TAG = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG = "DISPLAYNAME"
    Public Const gc_MEPROP_EMAIL_BNP = "PR_EMAIL_ADDRESS"

    'ProperyIDs (Name is equivalent to Syntex definition)
    Public Const gc_PROP_ITEMID = "ME_ITEM_ID"
    Public Const gc_PROP_COMPANY_NAME = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME = "PR_SURNAME"
    Public Const gc_PROP_TITLE = "PR_TITLE"
    Public Const gc_PROP_DISPLAY_NAME_PREFIX = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE = "PR_POSTAL_CODE"
    Public Const gc_PROP_HOME_STATE_OR_PROVINCE = "PR_HOME_STATE_OR_PROVINCE"
    Public Const gc_PROP_HOME_COUNTRY = "PR_HOME_COUNTRY"
    Public Const gc_PROP_HOME_STREET_ADDRESS = "PR_HOME_STREET_ADDRESS"
    Public Const gc_PROP_HOME_LOCALITY = "PR_HOME_LOCALITY"
    Public Const gc_PROP_HOME_POSTAL_CODE = "PR_HOME_POSTAL_CODE"
    Public Const gc_PROP_OTHER_STATE_OR_PROVINCE = "PR_OTHER_STATE_OR_PROVINCE"
    Public Const gc_PROP_OTHER_COUNTRY = "PR_OTHER_COUNTRY"
    Public Const gc_PROP_OTHER_STREET_ADDRESS = "PR_OTHER_STREET_ADDRESS"
    Public Const gc_PROP_OTHER_LOCALITY = "PR_OTHER_LOCALITY"
    Public Const gc_PROP_OTHER_POSTAL_CODE = "PR_OTHER_POSTAL_CODE"


    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal dest As Integer, ByVal src As Integer, ByVal lLen As Integer)

    ''' <summary>
    ''' Struct-based calls pass IDIRECTORYENTRYTYPE by reference, so the library can read and fill
    ''' the record in place.
    ''' </summary>
    Declare Function DirectoryGet Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryFindFirst Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryFindNext Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryAdd Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryEdit Lib "MEAIDP.DLL" (ByRef TargetDirectory As IDIRECTORYENTRYTYPE, ByRef NewDirectory As IDIRECTORYENTRYTYPE) As Integer
    Declare Function DirectoryRemove Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer

    Declare Function SetPosition Lib "MEAIDP.DLL" (ByVal CurrentHost As Integer) As Integer
    Declare Function GetLength Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer


    ''' <summary>
    ''' Marshals as a flat record with fields in declared order, so reordering or resizing a field
    ''' changes the layout the library sees. Each ByValTStr field is an inline fixed-size character
    ''' array that includes a terminating null, so it holds at most SizeConst - 1 characters and
    ''' longer values are cut off.
    ''' </summary>
    Public Structure IDIRECTORYENTRYTYPE
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public DirectoryEntryID As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public DisplayName As String
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public Account As String
        Public EntryType As Integer
        <VBFixedString(2048), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=2048)> Public DirectoryLocatorID As String
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public MailAddress As String
    End Structure

End Module
