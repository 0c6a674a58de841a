' Stand-in for the mail server's administration API (see README): registry, configuration,
' library and edition helpers, written for the web administration library's tests and example.

Namespace CylaTia.Administration

    ''' <summary>
    ''' Reads and writes values under HKEY_LOCAL_MACHINE. Value names match ignoring case, as on
    ''' Windows.
    ''' </summary>
    Public Class RegistryAccess

        Public Shared Function GetRegistryString(ByVal KeyName As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal Host As String) As String
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyName)
                If oKey Is Nothing Then Return DefaultValue
                For Each sName As String In oKey.GetValueNames()
                    If String.Equals(sName, ValueName, StringComparison.OrdinalIgnoreCase) Then Return CStr(oKey.GetValue(sName))
                Next
            End Using
            Return DefaultValue
        End Function

        Public Shared Function GetRegistryLong(ByVal KeyName As String, ByVal ValueName As String, ByVal DefaultValue As Long, ByVal Host As String) As Integer
            Dim sValue As String = GetRegistryString(KeyName, ValueName, Nothing, Host)
            If sValue Is Nothing OrElse Not IsNumeric(sValue) Then Return CInt(DefaultValue)
            Return CInt(sValue)
        End Function

        ''' <summary>
        ''' Root &amp;H80000002 is HKEY_LOCAL_MACHINE, the only root kept here; type 1 writes a
        ''' string and 4 a DWORD.
        ''' </summary>
        Public Shared Function UpdateKey(ByRef KeyRoot As Integer, ByVal KeyName As String, ByVal ValueName As String, ByVal Value As String, ByVal ValueType As Integer) As Boolean
            If KeyRoot <> &H80000002 Then Return False
            Try
                Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyName)
                    If ValueType = 4 Then
                        oKey.SetValue(ValueName, CInt(Value), RegistryValueKind.DWord)
                    Else
                        oKey.SetValue(ValueName, Value, RegistryValueKind.String)
                    End If
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    Public Module modConfig
        Private Const PRODUCT_KEY As String = "SOFTWARE\CylaTia\CylaTia"

        ''' <summary>
        ''' The leading whole number of the Version value, for example 8 for "8.1"; 0 when absent.
        ''' </summary>
        Public Function GetProductVersion(ByVal Host As String) As Integer
            Return CInt(Fix(Val(RegistryAccess.GetRegistryString(PRODUCT_KEY, "Version", "", Host))))
        End Function

        Public Function GetMailConfigDirectory(ByVal Host As String) As String
            Return RegistryAccess.GetRegistryString(PRODUCT_KEY, "Configuration Directory", "", Host)
        End Function
    End Module

    Public Module modLibrary
        ''' <summary>
        ''' Not empty, not "." or "..", and no character that a Windows file name can't hold.
        ''' </summary>
        Public Function ValidDirectoryName(ByVal Name As String) As Boolean
            If String.IsNullOrEmpty(Name) OrElse Name = "." OrElse Name = ".." Then Return False
            For Each c As Char In Name
                If AscW(c) < 32 OrElse "\/:*?""<>|".IndexOf(c) >= 0 Then Return False
            Next
            Return True
        End Function

        Public Function FileOrDirectoryExists(ByVal Path As String) As Boolean
            Return IO.File.Exists(Path) OrElse IO.Directory.Exists(Path)
        End Function
    End Module

    ''' <summary>
    ''' The edition (licence) check. This stand-in holds no licence: it answers Unknown, and only
    ''' a test's own call may set another edition.
    ''' </summary>
    Public Class Licensing
        Public Enum ProductEdition
            Unknown
            Standard
            Professional
            Enterprise
            Service
        End Enum

        Friend Shared Edition As ProductEdition = ProductEdition.Unknown

        Public Shared Function GetEdition(ByVal Host As String) As ProductEdition
            Return Edition
        End Function
    End Class

End Namespace
