' Supplies string helpers for taking apart and building MIME-style text. They pick a delimited
' field, find text between two markers, and read a line by its prefix. Others count occurrences,
' pad with zeros and generate unique boundary strings. The functions share no state, and the
' extraction ones end on any runtime error with the result unset instead of raising.
Namespace AdminErrors
Module MimeHelpers

    Private Structure GuidValue
        Public Data1 As Int32
        Public Data2 As Int16
        Public Data3 As Int16
        <VBFixedArray(7)> Public Data4() As Byte
        Sub Reset()
            Data1 = 0
            Data2 = 0
            Data3 = 0
            ReDim Data4(7)
            Data4(7) = Nothing
        End Sub
    End Structure

    Private Declare Function CoCreateGuid Lib "OLE32.DLL" (ByRef pGuid As GuidValue) As Integer

    Private Const S_OK As Int16 = &H0S

    Public Function GetSplitPart(ByRef pstrIn As String, ByRef pstrDelim As String, ByRef pstrPos As Integer) As String
        ' pstrPos is 1-based: GetSplitPart("a;b;c", ";", 2) reads sParts(1) and returns "b". A
        ' position outside the parts raises, which Resume Next swallows, so the result stays
        ' Nothing.
        On Error Resume Next
        Dim sParts
        sParts = Split(pstrIn, pstrDelim)
        GetSplitPart = sParts(pstrPos - 1)

    End Function


    Public Function NewGuid() As String
        NewGuid = Guid.NewGuid.ToString
    End Function

    Public Function CreateBoundary() As String
        ' The GUID makes each boundary differ from every earlier one, so it is unlikely to occur
        ' inside the content it separates.
        Return "--=_NextPart_000_000B_" & NewGuid()
    End Function

    Public Function ZeroPadding(ByRef PLen As Int16, ByRef PValue As Int16) As String
        ' Returns PLen minus PValue zeros, so ZeroPadding(4, 1) gives "000". A PValue larger than
        ' PLen gives a negative count, which the String constructor rejects with an exception.
        ZeroPadding = New String("0"c, (PLen - PValue))
    End Function

    Public Function ExtractBetween(ByRef pstrString As String, ByRef pstrSearch As Object, ByRef pstrEndString As Object) As String
        On Error GoTo Error_Handler

        Dim iStartPos
        Dim iEndPos As String

        ' Both searches use text comparison, so markers match regardless of case, and the end
        ' marker is looked for only after the start marker. For example, "Name: <Bob>" with "<"
        ' and ">" finds start 7 and end 11, and Mid takes 11 - 8 = 3 characters from position 8,
        ' giving "Bob".
        iStartPos = InStr(1, pstrString, pstrSearch, CompareMethod.Text)
        iEndPos = InStr(iStartPos + Len(pstrSearch), pstrString, pstrEndString, CompareMethod.Text)

        If (iStartPos > 0) And (iEndPos > 0) Then
            ExtractBetween = Mid(pstrString, iStartPos + Len(pstrSearch), iEndPos - (iStartPos + Len(pstrSearch)))
            Exit Function
        End If

        ExtractBetween = ""
        Exit Function

Error_Handler:
        ' Any runtime error ends the function with the result unset, so the caller gets Nothing
        ' rather than an exception.
        On Error Resume Next
        Exit Function

    End Function

    Public Function ExtractBetweenObject(ByRef pstrString As Object, ByRef pstrSearch As Object, ByRef pstrEndString As Object) As Object
        On Error GoTo Error_Handler

        Dim iEndPos, iStartPos

        iStartPos = InStr(1, pstrString, pstrSearch, CompareMethod.Text)
        iEndPos = InStr(iStartPos + Len(pstrSearch), pstrString, pstrEndString, CompareMethod.Text)

        If (iStartPos > 0) And (iEndPos > 0) Then
            ' Same search as ExtractBetween, but tabs are removed and surrounding spaces trimmed
            ' from the extracted text.
            ExtractBetweenObject = Trim(Replace(Mid(pstrString, iStartPos + Len(pstrSearch), iEndPos - (iStartPos + Len(pstrSearch))), vbTab, ""))
            Exit Function
        End If

        ExtractBetweenObject = ""
        Exit Function

Error_Handler:
        On Error Resume Next
        Exit Function

    End Function

    Public Function FindLineWithPrefix(ByRef pstrString As String, ByRef pstrSearch As String, ByRef pstrDelim As String) As String
        On Error GoTo Error_Handler


        Dim lstrTemp() As String
        Dim lCount As Integer

        lstrTemp = Split(pstrString, vbCrLf)

        For lCount = 0 To UBound(lstrTemp)
            ' Matches only at position 1, case-insensitively, and the first matching line wins
            ' with its prefix cut off, so "Subject: Hi" with prefix "Subject: " returns "Hi".
            If (InStr(1, lstrTemp(lCount), pstrSearch, CompareMethod.Text) = 1) Then
                FindLineWithPrefix = (Right(lstrTemp(lCount), (Len(lstrTemp(lCount)) - Len(pstrSearch))))
                Exit Function

            End If
        Next

        FindLineWithPrefix = ""
        Exit Function

Error_Handler:
        On Error Resume Next
        Exit Function
    End Function


    Public Function SearchInStrLoop(ByRef pstrString As Object, ByRef pstrSearch As Object) As Object
        Dim lngResult As Long = 0
        Dim lPos As Object = 0

        Do
            ' Counts loop passes, not matches: the final pass that finds nothing is counted too,
            ' so "aXbX" searched for "X" returns 3, and the count stops at 50.
            lPos = InStr(lPos + 1, pstrString, pstrSearch)
            lngResult += 1
        Loop While (lPos > 0) And (lngResult < 50)

        SearchInStrLoop = lngResult

    End Function

End Module
End Namespace
