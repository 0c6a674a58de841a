Imports System.Data.SqlClient
Imports ARPDev.Core.Helper
Imports Microsoft.VisualBasic


Namespace CylaTia
''' <summary>
''' Instance and shared wrappers that forward registry reads and writes to
''' CylaTia.Administration.RegistryAccess.
''' </summary>
Public Class RegistryAccess

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Instance overload used by TabBar.Show; it passes "" as both the default value and the host.
    ''' </summary>
    Public Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String

        Return CylaTia.Administration.RegistryAccess.GetRegistryString(sKeyName, szValueName, "", "")

    End Function

    ''' <summary>
    ''' Passes "" as the host, and 0 as the default unless the caller supplies one.
    ''' </summary>
    Public Shared Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal lDefault As Long = 0) As Integer

        Return CylaTia.Administration.RegistryAccess.GetRegistryLong(sKeyName, szValueName, lDefault, "")

    End Function

    ''' <summary>
    ''' Shared form that lets the caller choose both the default value and the host.
    ''' </summary>
    Public Shared Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, ByVal sDefault As String, ByVal sHost As String) As String
        Return CylaTia.Administration.RegistryAccess.GetRegistryString(sKeyName, szValueName, sDefault, sHost)
    End Function

    Public Shared Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String, ByVal lDefault As Long, ByVal sHost As String) As Integer
        Return CylaTia.Administration.RegistryAccess.GetRegistryLong(sKeyName, szValueName, lDefault, sHost)
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged, including the lType value, and returns the callee's
    ''' result.
    ''' </summary>
    Public Function UpdateKey(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyName As String, ByRef SubKeyValue As String, ByVal lType As Integer) As Boolean
        Return CylaTia.Administration.RegistryAccess.UpdateKey(KeyRoot, KeyName, SubKeyName, SubKeyValue, lType)
    End Function

 
End Class
End Namespace
