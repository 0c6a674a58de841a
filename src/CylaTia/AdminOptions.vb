' Reads administration and password-policy settings from fixed registry keys through
' RegistryAccess, and reads or writes scoped system options through SystemOption. Each registry
' getter is a single read with no shared state, so they can be called in any order, and the shared
' password-policy getters need no instance. The SystemOption pair turns any exception into a
' fallback result (an empty string or False) instead of letting it reach the caller.
Option Strict Off
Option Explicit On 
Imports CylaTia.Administration

Namespace CylaTia
Public Class AdminOptions

  Public Function GetOptionValue(ByVal OptionName As String, ByVal Account As String, ByVal User As String) As Integer
    Dim lValue As Integer
    ' With On Error Resume Next, a failing registry read leaves lValue at its initial 0, so the
    ' caller gets 0 rather than an exception.
    On Error Resume Next

    lValue = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\WebAdmin\Options", OptionName, 0, "")
    GetOptionValue = lValue
  End Function

  ''' <summary>
  ''' No return type is declared, so under Option Strict Off the result is an Object holding
  ''' whatever the registry string read produced.
  ''' </summary>
  Public Function GetOptionString(ByVal OptionName As String, ByVal Account As String, ByVal User As String)
    Dim sValue As Object
    On Error Resume Next
    sValue = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\WebAdmin\Options", OptionName, "", "")
    GetOptionString = sValue
  End Function

  Public Function GetSMTPBadMailAddress() As String
    Dim sValue As String
    On Error Resume Next
    sValue = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Bad Mail Notification Sender Address", "", "")
    GetSMTPBadMailAddress = sValue
  End Function

  Public Shared Function PasswordPolicyStatus() As Boolean
    Dim iOption As Integer
    ' Unlike the WebAdmin getters above, this and the other shared getters have no error handler,
    ' so a failing read reaches the caller.
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Auth Policy Status", 0, "")
    ' Only a stored value of exactly 1 turns the policy on; 0, 2 or -1 all give False.
    If iOption = 1 Then
      PasswordPolicyStatus = True
    Else
      PasswordPolicyStatus = False
    End If
  End Function

  Public Shared Function GetPasswordPolicy_MiminumLength() As Integer
    Dim iOption As Integer
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Minimum Password Length", 0, "")
    GetPasswordPolicy_MiminumLength = iOption
  End Function

  Public Shared Function GetPasswordPolicy_MixedCase() As Integer
    Dim iOption As Integer
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Mixed Case", 0, "")
    GetPasswordPolicy_MixedCase = iOption
  End Function

  Public Shared Function GetPasswordPolicy_HasNumeric() As Integer
    Dim iOption As Integer
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Numeric", 0, "")
    GetPasswordPolicy_HasNumeric = iOption
  End Function

  Public Shared Function GetPasswordPolicy_HasLetter() As Integer
    Dim iOption As Integer
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Letter", 0, "")
    GetPasswordPolicy_HasLetter = iOption
  End Function

  Public Shared Function GetPasswordPolicy_HasSymbol() As Integer
    Dim iOption As Integer
    iOption = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\providers\authentication", "Password Policy Contains Symbol", 0, "")
    GetPasswordPolicy_HasSymbol = iOption
  End Function

  Public Function GetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String) As String
    Try
      ' Using disposes the SystemOption whether GetOption succeeds or throws, and any failure,
      ' including one during disposal, yields an empty string.
      Using oSysOpt As New SystemOption
        oSysOpt.Scope = lScope
        oSysOpt.Query = sQuery
        oSysOpt.ValueName = sValueName
        oSysOpt.GetOption()
        GetSystemOption = oSysOpt.Value
      End Using
    Catch e As Exception
      GetSystemOption = ""
    End Try
  End Function

  Public Function SetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String, ByRef sValue As String) As Boolean
    SetSystemOption = False
    Try
      Using oSysOpt As New SystemOption
        oSysOpt.Scope = lScope
        oSysOpt.Query = sQuery
        oSysOpt.ValueName = sValueName
        oSysOpt.Value = sValue
        oSysOpt.SetOption()
        ' True is set before the Using block disposes the object; if disposal throws, the Catch
        ' resets the result to False.
        SetSystemOption = True
      End Using
    Catch e As Exception
      SetSystemOption = False
    End Try
  End Function
End Class
End Namespace
