' Converts between raw bytes and quoted-printable text, where a byte is written as "=" plus two
' hex digits. EncodeBytes escapes the bytes one at a time through AppendEncoded and produces a
' single line. WrapLines then inserts "=" soft breaks so no physical line runs past a limit.
' DecodeString and DecodeToBytes first drop those soft breaks and turn "=20" before CRLF into a
' space. They then turn escapes back into characters or bytes, and by default rewrite escapes of
' markup characters such as "<" as HTML numeric references like "&#60;". The module keeps no state
' between calls.
Option Explicit
Option Strict Off

Namespace AdminErrors
    Module QuotedPrintable
        ''' <summary>
        ''' Width of the window, ending at each break column, in which WrapLines looks for an "=" so
        ''' that a break is placed before an escape rather than inside it.
        ''' </summary>
        Private Const NUM_CHARS_TO_INSPECT As Long = 4

        ''' <summary>
        ''' Writes a byte as itself only when it is printable ASCII from "!" (33) to "~" (126), and
        ''' otherwise as "=" plus two upper-case hex digits: 9 becomes "=09", 32 (space) becomes
        ''' "=20" and 195 becomes "=C3". Hex gives no leading zero, which is why one-digit results
        ''' are padded.
        ''' </summary>
        Private Sub AppendEncoded(ByVal builder As System.Text.StringBuilder, ByVal value As Byte)
            If value <= Asc(" ") Or value > Asc("~") Then
                Dim hexText As String
                hexText = Hex(value)
                If Len(hexText) = 1 Then hexText = "0" & hexText
                builder.Append("=" & hexText)
            Else
                builder.Append(Chr(value))
            End If
        End Sub

        ''' <summary>
        ''' Escapes each byte of data in order into one line of text with no soft breaks. "=" and
        ''' "?" are always escaped, as "=3D" and "=3F". Space, tab, LF and CR pass through raw
        ''' unless encodeWhitespace is set, in which case they become "=20", "=09", "=0A" and "=0D".
        ''' An empty array gives an empty string.
        ''' </summary>
        Public Function EncodeBytes(ByVal data() As Byte, Optional ByVal encodeWhitespace As Boolean = False) As String
            Dim hexText As String
            Dim index As Long
            Dim builder As New System.Text.StringBuilder
            Dim length As Integer
            Dim current As Byte

            length = data.Length
            For index = 0 To length - 1
                current = data(index)
                If current = Asc("=") OrElse current = Asc("?") Then
                    hexText = Hex(data(index))
                    If Len(hexText) = 1 Then hexText = "0" & hexText
                    builder.Append("=" & hexText)
                ElseIf current = Asc(" ") OrElse current = Asc(vbTab) OrElse current = 10 OrElse current = 13 Then
                    If Not encodeWhitespace Then
                        builder.Append(Chr(data(index)))
                    Else
                        AppendEncoded(builder, data(index))
                    End If
                Else
                    AppendEncoded(builder, data(index))
                End If
            Next
            EncodeBytes = builder.ToString
        End Function

        ''' <summary>
        ''' Decodes to a String in which each escape becomes the single character with that code,
        ''' U+0000 to U+00FF, so the bytes of a multi-byte UTF-8 sequence remain separate
        ''' characters. Unless skipEscaping is set, escapes of quote, ampersand, apostrophe, "&lt;"
        ''' and "&gt;" become references such as "&amp;#60;". Literal markup characters already in
        ''' the text are copied unchanged.
        ''' </summary>
        Public Function DecodeString(ByVal text As String, Optional ByVal skipEscaping As Boolean = False) As String
            Dim index As Integer
            Dim length As Integer
            Dim value As Integer
            Dim builder As New System.Text.StringBuilder
            Dim hexText As String

            If Len(text) = 0 Then
                DecodeString = ""
                Exit Function
            End If

            ' Soft line breaks are removed first, so lines split by WrapLines are whole again
            ' before the scan. The "=20" rule then keeps an encoded space at the end of a line as
            ' a real space.
            text = Replace(text, "=" & vbCrLf, "")
            text = Replace(text, "=20" & vbCrLf, " " & vbCrLf)
            length = text.Length

            ' Stops three characters short of the end so that every "=" examined has two
            ' characters after it; the unscanned tail is appended after the loop. Text shorter
            ' than three characters skips the loop and is copied whole.
            For index = 0 To length - 3
                If text.Substring(index, 1) = "=" Then
                    ' Hex gives no leading zero, so a leading "0" digit is dropped to let the
                    ' check below compare like with like: "=0A" gives "A", value 10, and Hex(10)
                    ' is "A".
                    If text.Substring(index + 1, 1) = "0" Then
                        hexText = text.Substring(index + 2, 1)
                    Else
                        hexText = text.Substring(index + 1, 1) & text.Substring(index + 2, 1)
                    End If
                    value = CInt(Val("&H" & hexText))
                    ' Validates the digits. Val stops at the first non-hex character, so "=3D"
                    ' gives 61, which matches "3D". By contrast "=G1" gives 0, Hex gives "0", and
                    ' the "=" is copied as a literal character.
                    If UCase(hexText) = UCase(Hex(value)) Then
                        If skipEscaping Then
                            builder.Append(ChrW(value))
                        Else
                            Select Case value
                                Case Asc(""""), Asc("&"), Asc("'"), Asc("<"), Asc(">")
                                    builder.Append("&#")
                                    builder.Append(value)
                                    builder.Append(";")
                                Case Else
                                    builder.Append(ChrW(CInt("&H" & hexText)))
                            End Select
                        End If
                        ' Skips the two hex digits, and with Next the scan resumes just after the
                        ' escape. For example, "a=3Db" appends "a", then "=" at index 1, jumps to
                        ' index 4, which ends the loop, and the tail "b" gives "a=b".
                        index = index + 2
                    Else
                        builder.Append(text.Substring(index, 1))
                    End If
                Else
                    builder.Append(text.Substring(index, 1))
                End If
            Next
            ' index is now the first position the loop did not reach, or it lies past the end when
            ' the last escape used the final characters, in which case nothing is appended.
            If index < length Then
                builder.Append(text.Substring(index))
            End If
            DecodeString = builder.ToString
        End Function

        ''' <summary>
        ''' Decodes into bytes. Escapes at 160 and above are copied as raw bytes. Quote, ampersand
        ''' and "&lt;" (only "&lt;" when escapeLessThanOnly is set) become "&amp;#NN;" bytes.
        ''' Literal text is written as UTF-8.
        ''' </summary>
        Public Function DecodeToBytes(ByVal text As String, Optional ByVal escapeLessThanOnly As Boolean = False) As Byte()
            Dim escapeNext As Boolean
            Dim chunk As Byte() = Nothing
            Dim outPos As Long
            Dim hexText As String
            Dim length As Integer
            Dim index As Long
            Dim position As Long
            Dim decodedByte As Byte = Nothing
            Dim output() As Byte = Nothing
            ' Applies the same soft-break handling as DecodeString, and also drops a lone trailing
            ' "=" so it is neither decoded nor copied.
            text = Replace(text, "=" & vbCrLf, "")
            If Right(text, 1) = "=" Then text = Left(text, Len(text) - 1)
            text = Replace(text, "=20" & vbCrLf, " " & vbCrLf)
            length = text.Length
            ' Both buffers start with one more element than the text has characters, and output
            ' grows below when UTF-8 chunks need more room.
            ReDim Preserve chunk(length)
            ReDim Preserve output(length)
            ' IndexOf is zero-based, so adding 1 gives the one-based position that InStr returns
            ' later, with 0 meaning there is no "=". Because it is one-based, position is also the
            ' zero-based index of the first character after "=", which is what Substring reads.
            position = text.IndexOf("=", 0) + 1
            If position > 0 Then
                Do While position > 0
                    ' An "=" with fewer than two characters after it is left to the tail below.
                    If position + 2 > text.Length Then Exit Do
                    hexText = text.Substring(position, 2)
                    If IsNumeric("&H" & hexText) Then
                        ' Values from 160 up are never turned into references. Below 160 only the
                        ' listed characters are, and every other value is stored as one byte.
                        If CLng("&H" & hexText) >= 160 Then
                            decodedByte = CByte("&H" & hexText)
                        ElseIf escapeLessThanOnly Then
                            Select Case CLng("&H" & hexText)
                                Case Asc("<")
                                    escapeNext = True
                                    ' hexText is reused to hold the decimal code, so "3C" becomes
                                    ' "60", which is written out digit by digit below.
                                    hexText = CStr(CLng("&H" & hexText))
                                Case Else
                                    decodedByte = CByte("&H" & hexText)
                            End Select
                        Else
                            Select Case CLng("&H" & hexText)
                                Case Asc(""""), Asc("&"), Asc("<")
                                    escapeNext = True
                                    ' Quote, ampersand and "<" give "34", "38" and "60". Each has
                                    ' two digits, which is what the five-byte write below emits.
                                    hexText = CStr(CLng("&H" & hexText))
                                Case Else
                                    decodedByte = CByte("&H" & hexText)
                            End Select
                        End If
                        ' The text before the "=" is written as UTF-8. An empty prefix gets an
                        ' empty array, so UBound is -1 and the copy loop does not run.
                        If Len(Left(text, position - 1)) = 0 Then
                            ReDim chunk(-1)
                        Else
                            chunk = System.Text.Encoding.UTF8.GetBytes(Left(text, position - 1))
                        End If
                        ' Drops the prefix and the three characters "=XX", so the next search
                        ' starts in what is left.
                        If (text.Length - position - 2) > 0 Then
                            text = Right(text, text.Length - position - 2)
                        Else
                            text = ""
                        End If
                        ' Grows output so it can hold the chunk plus the five bytes of a
                        ' reference.
                        If UBound(output) < outPos + UBound(chunk) + 6 Then ReDim Preserve output(UBound(output) + UBound(chunk) + 6)
                        For index = 0 To UBound(chunk)
                            output(outPos) = chunk(index)
                            outPos = outPos + 1
                        Next
                        ' For example, "a=3Cb" writes "a" and then "&#60;". The loop then ends
                        ' because "b" holds no "=", and the tail step below gives "a&#60;b".
                        If escapeNext = True Then
                            output(outPos) = Asc("&")
                            outPos = outPos + 1
                            output(outPos) = Asc("#")
                            outPos = outPos + 1
                            output(outPos) = Asc(Left(hexText, 1))
                            outPos = outPos + 1
                            output(outPos) = Asc(Right(hexText, 1))
                            outPos = outPos + 1
                            output(outPos) = Asc(";")
                            outPos = outPos + 1
                            escapeNext = False
                        Else
                            output(outPos) = decodedByte
                            outPos = outPos + 1
                        End If
                    Else
                        ' On Error Resume Next holds only for this step. Non-hex characters after
                        ' "=" lose the "=" but stay in the text, and the search restarts from its
                        ' start.
                        On Error Resume Next
                        Dim sContent As String = ""
                        sContent = Chr(CInt("&H" & hexText))
                        If Err.Number <> 0 Then
                            Err.Clear()
                            If Len(sContent) = 0 Then
                                sContent = hexText
                            Else
                                sContent = " "
                            End If
                            If (Len(text) - position - 2) > 0 Then
                                text = Left(text, position - 1) & sContent & Right(text, text.Length - position - 2)
                            Else
                                If Right(text, 1) = "=" Then
                                    text = Left(text, position - 1) & sContent
                                Else
                                    text = Left(text, position - 1) & sContent & Right(text, 1)
                                End If
                            End If
                        Else
                            text = Left(text, position - 1) & sContent & Right(text, text.Length - position - 2)
                        End If
                        On Error GoTo 0
                    End If
                    position = InStr(1, text, "=")
                Loop
                If Len(text) > 0 Then
                    ' The text after the last escape is written as UTF-8, like the text before each.
                    chunk = System.Text.Encoding.UTF8.GetBytes(text)
                    If UBound(output) < outPos + chunk.Length Then ReDim Preserve output(UBound(output) + chunk.Length + 1)
                    For index = 0 To UBound(chunk)
                        output(outPos) = chunk(index)
                        outPos = outPos + 1
                    Next
                End If

                ' outPos counts the bytes written, so minus one it is the upper bound that trims
                ' output to exactly those bytes. When nothing was written, the array keeps one
                ' element, holding 0.
                If outPos >= 1 Then
                    outPos = outPos - 1
                End If
                ReDim Preserve output(outPos)
                DecodeToBytes = output
                Return DecodeToBytes
            Else
                ' Without any "=", the text is written as UTF-8. Empty text returns the
                ' one-element array from the initial ReDim, holding 0.
                If length > 0 Then
                    output = System.Text.Encoding.UTF8.GetBytes(text)
                End If
                DecodeToBytes = output
                Return DecodeToBytes
            End If
        End Function

        ''' <summary>
        ''' Both arguments are ByRef, so a lineLength of 0 is replaced by 100 in the caller's
        ''' variable too. The text is split on CRLF, and each line longer than lineLength gets a
        ''' soft break ("=" then CRLF) near every multiple of lineLength. Both decoders remove these
        ''' breaks again.
        ''' </summary>
        Public Function WrapLines(ByRef text As String, ByRef lineLength As Integer) As String
            Dim lineIndex As Integer
            Dim currentLength As Integer
            Dim markPos As Integer
            Dim column As Integer
            Dim tail As String

            If lineLength = 0 Then
                lineLength = 100
            End If

            Dim lines As String() = Split(text, vbCrLf)
            For lineIndex = 0 To UBound(lines)
                currentLength = Len(lines(lineIndex))
                If currentLength > lineLength Then
                    For column = lineLength To currentLength Step lineLength
                        ' Looks at the four characters ending at column, which with lineLength 76
                        ' are characters 73 to 76. If "=" is the third of these (markPos 3), the
                        ' line is cut after character 74, so the escape that starts at 75 moves
                        ' whole to the next line.
                        tail = Mid(lines(lineIndex), column - NUM_CHARS_TO_INSPECT + 1, NUM_CHARS_TO_INSPECT)
                        markPos = InStr(tail, "=")
                        If markPos > 0 Then
                            lines(lineIndex) = Left(lines(lineIndex), column - NUM_CHARS_TO_INSPECT - 1 + markPos) & "=" & Chr(13) & Mid(lines(lineIndex), column - NUM_CHARS_TO_INSPECT + markPos)
                        Else
                            ' No break is added when all that follows the column is a single "=".
                            If Mid(lines(lineIndex), column + 1) <> "=" Then
                                ' A bare CR stands in for the break so the line stays one array
                                ' element; it is turned into CRLF once all columns are processed.
                                lines(lineIndex) = Left(lines(lineIndex), column) & "=" & Chr(13) & Mid(lines(lineIndex), column + 1)
                            End If
                        End If
                    Next
                    lines(lineIndex) = Replace(lines(lineIndex), Chr(13), vbCrLf)
                End If
            Next
            WrapLines = Join(lines, vbCrLf)
        End Function
    End Module
End Namespace
