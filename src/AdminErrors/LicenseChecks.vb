' Answers two licensing questions: whether the installed edition is one of the licensed editions,
' and whether the professional pack is recorded in the registry.
Imports CylaTia


Namespace AdminErrors
Module LicenseChecks
    Public Function HasLicensedEdition() As Boolean

        Dim lResult As Administration.Licensing.ProductEdition
        lResult = Administration.Licensing.GetEdition("")

        ' Any edition other than Enterprise or Service yields False.
        If lResult = Administration.Licensing.ProductEdition.Enterprise Or lResult = Administration.Licensing.ProductEdition.Service Then
            Return True
        End If
        Return False
    End Function

    Public Function HasProfessionalVersion() As Boolean
        'check if we have the professional pack installed
        Dim res
        res = Administration.RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Professional Version", "", "")

        ' Only the presence of the value counts: any non-empty string returns True, and a missing
        ' value reads as the empty default.
        If Len(res) = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

End Module
End Namespace
