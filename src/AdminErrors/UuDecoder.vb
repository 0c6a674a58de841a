Namespace AdminErrors
Module UuDecoder

    Private Const PortionSize As Short = 45
    Private Const BufLen As Short = 1024
    ''' <summary>
    ''' These fields are Shared module state, so one uuencoded stream at a time must be fed through
    ''' ProcessSection, in order.
    ''' </summary>
    Private strInputBuffer As String
    Private lngBytesToRead As Integer
    Private strOutputBuffer As String
    Private Reading As Boolean

    Public Function DecodeLine(ByVal strEncodedLine As String) As String
        Dim strOrigString As String = String.Empty
        Dim b1, b2, b3, b4 As Short
        Dim bytDecoded(), bytEncoded(), bytOutput() As Byte

        Dim strPadding As Object = Space(Asc(Left(strEncodedLine, 1)) - 32)
        strEncodedLine = Mid(strEncodedLine, 2)

        ReDim bytDecoded(2)
        ReDim bytEncoded(Len(strEncodedLine))
        ' Every group of four characters gives three bytes, so a last group may run two bytes past
        ' the count.
        ReDim bytOutput(Len(strPadding) + 2)

        ' One byte for each character, so iPos indexes both.
        PackBytes(strEncodedLine, bytEncoded)

        ' decode the string
        For iPos As Short = 0 To Len(strEncodedLine) - 1 Step 4
            'Set b1 to the decimal representation of the 6-bit grouping
            b1 = bytEncoded(iPos) - 32
            b2 = bytEncoded(iPos + 1) - 32
            b3 = bytEncoded(iPos + 2) - 32
            b4 = bytEncoded(iPos + 3) - 32

            ' special handling of pad chars
            ' we need to do this to maintain 3 byte boundaries
            If b1 = (Asc("`") - 32) Then b1 = 0
            If b2 = (Asc("`") - 32) Then b2 = 0
            If b3 = (Asc("`") - 32) Then b3 = 0
            If b4 = (Asc("`") - 32) Then b4 = 0

            ' this is erroneous data, so set it to null
            If b1 < 0 Then b1 = 0
            If b2 < 0 Then b2 = 0
            If b3 < 0 Then b3 = 0
            If b4 < 0 Then b4 = 0

            'The first 6-bit grouping becomes the first 6 bits of the first byte
            'The first 2 bits of the second 6-bit grouping become the last 2 bits of the first byte

            bytDecoded(0) = CByte((b1 * 4) + (b2 \ 16))

            'The last 4 bits of the second 6-bit grouping become the first 4 bits of the second byte
            'The first 4 bits of the third 6-bit grouping become the last 4 bits of the second byte

            bytDecoded(1) = CByte(((b2 Mod 16) * 16) + (b3 \ 4))

            'The last 2 bits of the third 6-bit grouping become the first 2 bits of the third byte
            'The fourth 6-bit grouping becomes the last 6 bits of the third byte
            bytDecoded(2) = CByte(((b3 Mod 4) * 64) + b4)
            Array.Copy(bytDecoded, 0, bytOutput, CInt(iPos / 4 * 3), 3)
        Next

        UnpackBytes(bytOutput, strOrigString)
        Return Left(strOrigString, Len(strPadding))
    End Function


    ''' <summary>
    ''' Returns False while no "begin" line has been seen. After that, each call appends input and
    ''' decodes every complete line into strOutputBuffer until an "end" line resets Reading.
    ''' </summary>
    Public Function ProcessSection(ByVal Line As String, Optional ByVal Part As String = "") As Boolean

        Dim Portion As Integer
        Dim Result As String = ""

        If Not (Reading) Then
            ' Drops leading characters one at a time until "begin", in any case, starts the text or
            ' five or fewer characters remain.
            Do While Not (LCase(Left(Line, 5)) = "begin") And (Len(Line) > 5)      'rausforschen, wo der Decodervorspann losgeht
                Line = Right(Line, Len(Line) - 1)
            Loop
            If Not (LCase(Left(Line, 5)) = "begin") Then ProcessSection = False : Exit Function      'war keine kodierte Zeile
            ' Removes the begin header line only when a CR follows it; otherwise the header stays
            ' in the buffer.
            GetLine(Line, Result)         'erste Linie auslesen und aufbereiten => Portionsgröße

            lngBytesToRead = 1            'Anzahl der zusammenhängend kodierten Bytes
            Reading = True                'wir fanden die erste kodierte Zeile

        End If

        If Reading Then                'es handelt sich um den decodierbaren Abschnitt, der uns zugänglich ist

            strInputBuffer = strInputBuffer & Line                'zum bereits "bestehenden" Inputbuffer hinzufügen

            ' Only CR-terminated lines are decoded. A trailing partial line waits in
            ' strInputBuffer for the next call.
            Do While (InStr(strInputBuffer, vbCr) <> 0)
                'laufend die einzelnen kodierten Zeilen abgreifen
                GetLine(strInputBuffer, Result)            'nächste Zeile zu decodieren
                If LCase(Left(Result, 3)) = "end" Then  'Ende
                    Reading = False
                    ProcessSection = True
                    lngBytesToRead = 1         'fertig, für die Zukunft vorbereiten
                    Exit Function              'hier ist Schluß :)
                End If

                ' The first character holds the byte count plus 32; "M" (77) means 45 bytes.
                Portion = Asc(Left(Result, 1)) - 32         'Portionsgröße
                Result = Right(Result, Len(Result) - 1)
                ' Lines of two or fewer data characters are skipped.
                If Len(Result) > 2 Then
                    strOutputBuffer = strOutputBuffer & DecodeChunk(Result, Portion)
                Else
                    ' ignore short lines -- usually pot fodder
                End If
            Loop
            ProcessSection = True
        End If


    End Function


    ' iLength is the number of characters you want the output to be
    '
    Public Function DecodeChunk(ByVal lContent As String, ByVal iLength As Integer) As String
        Dim strOutput As String = String.Empty
        Dim i As Integer
        Dim bytDecoded() As Byte
        Dim bytEncoded() As Byte

        i = 0
        bytEncoded = Nothing
        bytDecoded = Nothing

        PackBytes(lContent, bytEncoded)

        ReDim bytDecoded(Len(lContent) / 4 * 3)

        ' Whole groups of four only; a short last group is left out.
        For i = 0 To (Len(lContent) \ 4) - 1
            ' first, trans-code all the 96... these are only there to
            ' pad out short lines... 96 is like SPACE
            ' so trans-coding these to SPACE is acceptable
            If (bytEncoded(i * 4 + 0) = 96) Then bytEncoded(i * 4 + 0) = 32
            If (bytEncoded(i * 4 + 1) = 96) Then bytEncoded(i * 4 + 1) = 32
            If (bytEncoded(i * 4 + 2) = 96) Then bytEncoded(i * 4 + 2) = 32
            If (bytEncoded(i * 4 + 3) = 96) Then bytEncoded(i * 4 + 3) = 32
            ' "0V%T" decodes to "Cat". Here (48-32)*4 + (86-32)\16 = 64 + 3 = 67, which is "C".
            bytDecoded(i * 3 + 0) = CByte(((bytEncoded(i * 4 + 0) - 32) * 4) + ((bytEncoded(i * 4 + 1) - 32) \ 16))
            ' Mod on the raw code is safe because 32 is a multiple of 16 and of 4: 86 Mod 16 = 54
            ' Mod 16 = 6, and 6*16 + (37-32)\4 = 97, which is "a".
            bytDecoded(i * 3 + 1) = CByte(((bytEncoded(i * 4 + 1) Mod 16) * 16) + ((bytEncoded(i * 4 + 2) - 32) \ 4))
            bytDecoded(i * 3 + 2) = CByte(((bytEncoded(i * 4 + 2) Mod 4) * 64) + (bytEncoded(i * 4 + 3) - 32))
        Next

        UnpackBytes(bytDecoded, strOutput)

        Return Left(strOutput, iLength)
    End Function

    ''' <summary>
    ''' Skips one leading CR and one LF, then moves the text up to the next CR into strResult. A
    ''' single LF after it is also removed. Without a CR, nothing changes.
    ''' </summary>
    Private Sub GetLine(ByRef strLines As String, ByRef strResult As String)
        If InStr(strLines, vbCr) <> 0 Then
            If Left(strLines, 1) = vbCr Then strLines = Right(strLines, Len(strLines) - 1)           'diese Blödheit rausreißen
            If Left(strLines, 1) = vbLf Then strLines = Right(strLines, Len(strLines) - 1)           'die zweite

            strResult = ""
            strResult = Left(strLines, InStr(strLines, vbCr) - 1)           'erste Linie auslesen und aufbereiten
            strLines = Right(strLines, Len(strLines) - InStr(strLines, vbCr))            'nächste Linie verarbeitbar machen
            If Left(strLines, 1) = vbLf Then strLines = Right(strLines, Len(strLines) - 1)            'Zeilen die ne Leerzeile als Trenner haben brauchen das

        End If
    End Sub

    Public Sub PackBytes(ByVal strIn As String, ByRef bytOut As Byte())

        ' Empty input leaves bytOut unchanged, so it stays Nothing in DecodeChunk.
        If Len(strIn) = 0 Then Exit Sub

        Dim lngLen As Integer = Len(strIn)
        ReDim bytOut(lngLen - 1)
        System.Text.Encoding.GetEncoding(28591).GetBytes(strIn, 0, lngLen, bytOut, 0)

    End Sub

    Public Sub UnpackBytes(ByRef bytByte() As Byte, ByRef strOut As String)

        ' Arrays that do not start at index 0 leave strOut unchanged. Otherwise the string gets
        ' one character per byte.
        If LBound(bytByte) > 0 Then Exit Sub
        Dim lngLen As Integer = UBound(bytByte) + 1
        strOut = System.Text.Encoding.GetEncoding(28591).GetString(bytByte, 0, lngLen)

    End Sub

    Private Declare Sub MoveMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByRef hpvDest As Long, _
                               ByRef hpvSource As Long, _
                                      ByVal cbCopy As Integer)

    Private Declare Sub RtlMoveMemory Lib "kernel32" ( _
       ByVal Destination As Integer, _
       ByVal Source As Integer, _
       ByVal Length As Integer _
       )

    Private Function Bits(ByVal iBits As Short) As String
        ' A zero group is written as a backquote, not a space. DecodeChunk maps it back to value
        ' 0.
        If iBits = 0 Then
            Bits = "`"             'special pad handling: empty 6 bit groups get "`" so we can tell 'em apart later
        Else
            iBits += 32            'Convert the bit in its printable representation
            Bits = Chr(iBits)
        End If
    End Function


End Module
End Namespace
