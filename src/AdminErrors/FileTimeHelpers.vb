' Shifts a Date between local time and UTC by passing it through the Windows SYSTEMTIME and
' FILETIME structures with kernel32 calls, and returns the shifted value as a string. Both public
' functions follow the same path. convertToStTime fills a SystemTime, and the API turns it into a
' FileTime. The local/UTC conversion then runs, the result goes back into a SystemTime, and
' convertToDate rebuilds a Date. Only whole seconds survive, because milliseconds are never copied
' in.
Namespace AdminErrors
Module FileTimeHelpers

    ''' <summary>
    ''' Laid out as the Windows FILETIME: the low and high 32-bit halves of one 64-bit count of
    ''' 100-nanosecond intervals.
    ''' </summary>
    Private Structure FileTime
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Field order and Short width must match the Windows SYSTEMTIME, since the structure is passed
    ''' by reference to kernel32.
    ''' </summary>
    Private Structure SystemTime
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FileTime, _
    ByRef lpLocalFileTime As FileTime) As Integer

    Private Declare Function LocalFileTimeToFileTime Lib "kernel32" (ByRef lpLocalFileTime As FileTime, _
    ByRef lpFileTime As FileTime) As Integer

    Private Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FileTime, _
    ByRef lpSystemTime As SystemTime) As Integer

    Private Declare Function SystemTimeToFileTime Lib "kernel32" (ByRef lpSystemTime As SystemTime, _
    ByRef lpFileTime As FileTime) As Integer

    Private Sub convertToStTime(ByVal tidpunkt As Date, _
    ByRef tid As SystemTime)

        ' wDayOfWeek and wMilliseconds are not set, so they keep what the caller's structure
        ' holds; both public callers pass a fresh, zeroed one.
        tid.wYear = CShort(Year(tidpunkt))
        tid.wMonth = CShort(Month(tidpunkt))
        tid.wDay = CShort(Microsoft.VisualBasic.Day(tidpunkt))
        tid.wHour = CShort(Microsoft.VisualBasic.Hour(tidpunkt))
        tid.wMinute = CShort(Microsoft.VisualBasic.Minute(tidpunkt))
        tid.wSecond = CShort(Microsoft.VisualBasic.Second(tidpunkt))

    End Sub

    Private Sub convertToDate(ByRef tid As SystemTime, _
    ByRef tidpunkt As Date)

        ' Builds text in year-month-day hour:minute:second form with zero-padded fields, so month
        ' 3 becomes "03", and relies on the implicit String-to-Date conversion to fill tidpunkt.
        tidpunkt = String.Format("{0:d4}", tid.wYear) & "-" + _
        String.Format("{0:d2}", tid.wMonth) & "-" + _
        String.Format("{0:d2}", tid.wDay) & " " + _
        String.Format("{0:d2}", tid.wHour) & ":" + _
        String.Format("{0:d2}", tid.wMinute) & ":" + _
        String.Format("{0:d2}", tid.wSecond)

    End Sub

    Public Function NormalizeViaSystemTime(ByRef pdatDateTime As DateTime) As String

        Dim ftLocal As FileTime
        Dim st As SystemTime
        Dim ftUtc As New FileTime
        Dim dtValue As DateTime

        dtValue = pdatDateTime
        convertToStTime(dtValue, st)
        ' Reads the input as local time: the local FILETIME is converted to UTC, so the returned
        ' string is the UTC equivalent.
        SystemTimeToFileTime(st, ftLocal)
        LocalFileTimeToFileTime(ftLocal, ftUtc)
        FileTimeToSystemTime(ftUtc, st)
        convertToDate(st, dtValue)
        NormalizeViaSystemTime = dtValue.ToString

    End Function

    Public Function NormalizeViaFileTime(ByRef pdatDateTime As DateTime) As String

        Dim ftLocal As FileTime
        Dim st As SystemTime
        Dim ftUtc As New FileTime
        Dim dtValue As DateTime

        dtValue = pdatDateTime
        convertToStTime(dtValue, st)
        ' The reverse of NormalizeViaSystemTime: the input is read as UTC and converted to local
        ' time.
        SystemTimeToFileTime(st, ftUtc)
        FileTimeToLocalFileTime(ftUtc, ftLocal)
        FileTimeToSystemTime(ftLocal, st)
        convertToDate(st, dtValue)
        NormalizeViaFileTime = dtValue.ToString

    End Function

End Module
End Namespace
