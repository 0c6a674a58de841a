' Decides once, at construction, whether a request comes from a desktop browser, and exposes the
' answer through IsDesktop.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.HttpRequest
Imports System.Text.RegularExpressions


Public Class DeviceCapabilities

    Public ReadOnly Property IsDesktop() As Boolean
        Get
            Return _IsDesktop
        End Get
    End Property

    Private _IsDesktop As Boolean = True
    Public Sub New(ByVal Request As HttpRequest)


        ' AndAlso binds tighter than OrElse, so the case-sensitive user-agent pattern is tested
        ' only when a user agent exists. Either test marks the device as not a desktop.
        _IsDesktop = If(Request.Browser.IsMobileDevice OrElse Request.UserAgent IsNot Nothing AndAlso Regex.IsMatch(Request.UserAgent, "Mobile|Android|BlackBerry"), False, True)
    End Sub
End Class
