Imports System.Collections.Generic
Imports System.Web

Namespace CylaTia.Localization
''' <summary>
''' Thin wrapper in the Localization namespace: each constructor creates a CylaTia.LanguageTokens,
''' and each member forwards to it.
''' </summary>
Public Class LanguageTokens
    Private oImplementation As CylaTia.LanguageTokens

    Public Sub New()
        oImplementation = New CylaTia.LanguageTokens()
    End Sub

    ''' <summary>
    ''' Shadows the base name and forwards the namespace to the wrapped type's shared Initialize.
    ''' </summary>
    Public Shared Shadows Sub Initialize(ByVal sNamespace As String)
        CylaTia.LanguageTokens.Initialize(sNamespace)
    End Sub

    Public Sub New(ByVal sFilename As String, Optional ByVal UseDictionary As Boolean = False)
        oImplementation = New CylaTia.LanguageTokens(sFilename, UseDictionary)
    End Sub

    Public Sub New(ByVal sApplication As String, ByVal sLanguage As String, Optional ByVal UseDictionary As Boolean = False)
        oImplementation = New CylaTia.LanguageTokens(sApplication, sLanguage, UseDictionary)
    End Sub

    Public Overloads Function GetTokenValue(ByVal sToken As String) As String
        ' Always passes True as the second argument, so callers of this wrapper cannot choose that
        ' option.
        Return oImplementation.GetTokenValue(sToken, True)
    End Function

    Public Function GetAllTokens() As Dictionary(Of String, String)
        Return oImplementation.GetAllTokens()
    End Function
End Class
End Namespace
