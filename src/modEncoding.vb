Imports System.Xml
Imports CylaTia.Administration

''' <summary>
''' Header MIME encoding and decoding, charset conversion, and folder-name encoding in the style of
''' RFC 3501 section 5.1.3.
''' </summary>
Public Module modEncoding

    Private Const ASCII_A As Long = Asc("A")
    Private Const ASCII_Z As Long = Asc("Z")
    Private Const ASCII_LC_a As Long = Asc("a")
    Private Const ASCII_LC_z As Long = Asc("z")
    Private Const ASCII_0 As Long = Asc("0")
    Private Const ASCII_9 As Long = Asc("9")
    Private Const ASCII_Plus As Long = Asc("+")
    Private Const ASCII_Slash As Long = Asc("/")

    ''' <summary>
    ''' Names are matched whole and without regard to case by IsMultiByteCharset.
    ''' </summary>
    Private Const MULTIBYTE_CHARSET_LIST As String = "BIG5,UTF-8,GB2312,X-CNS11643-1,X-CNS11643-2,EUC-JP,EUC-KR,X-EUC-TW,ISO-2022-JP,ISO-2022-KR,KOI8-R"

    ''' <summary>
    ''' -1 means the setting has not been read yet. UseFolderEncoding fills it once and then keeps
    ''' it for the life of the process.
    ''' </summary>
    Public iFolderEncodingMode As Integer = -1


    ' Returns true if <CharVal> is a base64 char
    Public Function IsB64Char(ByVal CharVal As Long) As Boolean
        ' Only the base64 alphabet counts; '=' padding and '-' are not base64 chars here.
        IsB64Char = (CharVal >= ASCII_A And CharVal <= ASCII_Z) Or (CharVal >= ASCII_LC_a And _
            CharVal <= ASCII_LC_z) Or (CharVal >= ASCII_0 And CharVal <= ASCII_9) Or (CharVal = ASCII_Plus) Or (CharVal = ASCII_Slash)
    End Function

    Public Function EncodeJSSafeString(ByRef InString As String) As String

        ' Apostrophes and quotes become the HTML entities &#39; and &#34;; backslashes and line
        ' breaks take their script escapes.
        EncodeJSSafeString = Replace(Replace(Replace(Replace(Replace(InString, "\", "\\"), "'", "&#39;"), """", "&#34;"), vbCr, "\r"), vbLf, "\n")

    End Function


    ''' <summary>
    ''' Uses private ";name;" tokens rather than XML entities. UnEncodeXMLString maps the same
    ''' tokens back.
    ''' </summary>
    Public Function EncodeXMLString(ByRef InString As String) As String
        Dim tmp As String
        ' FIX THE CONTROL CHARACTERS FIRST
        tmp = Replace(InString, ":", ";colon;")
        tmp = Replace(tmp, "&", ";amp;")
        tmp = Replace(tmp, "@", ";at;")
        tmp = Replace(tmp, "<", ";lt;")
        tmp = Replace(tmp, ">", ";gt;")
        EncodeXMLString = tmp
    End Function
    Public Function UnEncodeXMLString(ByRef InString As String) As String
        Dim tmp As String
        tmp = Replace(InString, ";colon;", ":")
        tmp = Replace(tmp, ";amp;", "&")
        tmp = Replace(tmp, ";at;", "@")
        tmp = Replace(tmp, ";lt;", "<")
        tmp = Replace(tmp, ";gt;", ">")
        UnEncodeXMLString = tmp
    End Function
    ''' <summary>
    ''' Left-pads with zeros up to MaxLen. For example, ("42", 5) gives "00042". Input already
    ''' MaxLen long or longer comes back unchanged, not cut.
    ''' </summary>
    Public Function ZeroPrefixString(ByVal InString As String, ByVal MaxLen As Integer) As String

        Dim Delta As Integer
        Delta = MaxLen - Len(InString)
        If (Delta > 0) Then
            ZeroPrefixString = Replace(Space(Delta) & InString, " ", "0")
        Else
            ZeroPrefixString = InString
        End If

    End Function

    Public Function GetXMLNodeText(ByRef XMLNode As XmlElement) As String

        ' If XMLNode is Nothing, the error is swallowed and the result is Nothing rather than "".
        On Error Resume Next

        GetXMLNodeText = XMLNode.InnerText

    End Function
    Public Function StringNeedsEncoding(sHeader As String) As Boolean
        ' This checks whether a string requires encoding, for web, and ain reality all email headers of they contain anything other than unaccented
        ' 7 bit old ASCII
        Dim bNeedsEncoding As Boolean
        Dim Ind As Long
        bNeedsEncoding = False
        For Ind = 1 To Len(sHeader)
            ' Only codes above 128 or below 32 count, so code 128 itself does not. CR and LF are
            ' allowed but tab is not. An empty string gives False.
            If (AscW(Mid(sHeader, Ind, 1)) > 128 Or AscW(Mid(sHeader, Ind, 1)) < 32) And (AscW(Mid(sHeader, Ind, 1)) <> 10 And AscW(Mid(sHeader, Ind, 1)) <> 13) Then
                bNeedsEncoding = True
                Exit For
            End If
        Next

        StringNeedsEncoding = bNeedsEncoding
    End Function
    ''' <summary>
    ''' Produces a single Q-encoded word, "=?charset?Q?data?=". Nothing gives "". Text that needs no
    ''' encoding is returned unchanged.
    ''' </summary>
    Public Function EncodeMIMEHeader(sHeader As String, sHeaderCharset As String) As String
        'This function MIME encodes the string supplied if any characters are other than
        'old ASCII and there are no '=?'
        ' If it does not require encoding, this function will return the string unchanged
        Dim bNeedsEncoding As Boolean

        If (IsNothing(sHeader)) Then
            EncodeMIMEHeader = ""
            Exit Function
        End If
        bNeedsEncoding = False

        If (sHeaderCharset.Length > 0) Then
            ' THIS CHARSET NEEDS ENCODING
            If (IsMultiByteCharset(sHeaderCharset)) Then
                bNeedsEncoding = True
            End If
        End If
        bNeedsEncoding = StringNeedsEncoding(sHeader)
        ' Any "=?" is taken to mean the text is already encoded, so it is returned as given and
        ' never encoded twice.
        If InStr(1, sHeader, "=?") > 0 Then
            bNeedsEncoding = False
        End If

        ' GET THE HEADER CHARSET
        If bNeedsEncoding Then
            If Len(sHeaderCharset) = 0 Then
                sHeaderCharset = "UTF-8"
            End If
        Else
            If Len(sHeaderCharset) = 0 Then
                sHeaderCharset = "iso-8859-1"
            End If
        End If
        If bNeedsEncoding = False Then
            EncodeMIMEHeader = sHeader
            Exit Function
        End If
        ' GetEncoding throws for an unknown charset name, and nothing here catches it.
        Dim oEncoding = System.Text.Encoding.GetEncoding(sHeaderCharset)

        Dim Bytes As Byte() = oEncoding.GetBytes(sHeader)

        ' An empty byte array returns the input unchanged, not an empty encoded word.
        If Bytes.Length > 0 Then
            ' Q encoding writes spaces as underscores; DecodeMIMEHeader turns them back into
            ' spaces.
            EncodeMIMEHeader = "=?" & sHeaderCharset & "?Q?" & Replace(AdminErrors.QuotedPrintable.EncodeBytes(Bytes, False), " ", "_") & "?="
        Else
            EncodeMIMEHeader = sHeader
        End If

    End Function
    Public Function LocalizeStringToByteArray(sCharset As String, ByteArray As Byte()) As Byte()
        ' If sCharset is unknown, GetString fails and sString stays Nothing, so the original bytes
        ' are returned without conversion.
        On Error Resume Next
        ' This function takes a string for a charset, and a string
        ' The idea is that you decode the byte arrayINTO UTF and THEN into various encodings
        ' The purpose is that the Response job can put the post through as well, and now we
        ' have a charset to encode to for the body (whatever that is .. )
        Dim oCodepage As System.Text.Encoding
        Dim oUTF8 As System.Text.Encoding


        Dim sString As String
        oCodepage = System.Text.Encoding.GetEncoding(sCharset)
        ' Windows-1252 is a superset of ISO-8859-1, so bytes 0x80 to 0x9F decode to printable
        ' characters instead of control codes.
        If sCharset.ToUpper = "ISO-8859-1" Then
            oCodepage = System.Text.Encoding.GetEncoding("Windows-1252")
        End If

        oUTF8 = System.Text.Encoding.UTF8

        ' Convert it to UTF8 as a string
        sString = oCodepage.GetString(ByteArray)

        ' Convert it from UTF8 into a byte array
        If (Not sString Is Nothing) Then
            Dim byteArrayQ() As Byte
            ' Encoding had no characters in in (fe) and therefore
            ' produced a 0 char array for output.
            byteArrayQ = System.Text.Encoding.Convert(oCodepage, oUTF8, ByteArray)
            LocalizeStringToByteArray = byteArrayQ

        Else
            LocalizeStringToByteArray = ByteArray
        End If
    End Function
    Public Function LocalizeStringToUTFString(sCharset As String, ByteArray As Byte()) As String

        Dim p() As Byte = LocalizeStringToByteArray(sCharset, ByteArray)
        ' When conversion was skipped, the raw bytes are read as UTF-8 here.
        LocalizeStringToUTFString = System.Text.Encoding.UTF8.GetString(p)

    End Function
    ''' <summary>
    ''' Q- and B-encoded words are decoded. sHeaderCharset is passed ByRef and ends up holding the
    ''' charset of the last encoded word seen. A header with no "=?" is returned trimmed.
    ''' </summary>
    Public Function DecodeMIMEHeader(ByRef sHeader As String, ByRef sHeaderCharset As String) As String

        Dim sOut As String
        Dim nStart As Integer
        Dim nNext As Integer
        Dim sCharset As String
        Dim nInnerStart As Integer
        Dim sEncoding As String
        nStart = 0
        sOut = ""
        Dim sData As String
        ' Removes extraneous spaces
        Dim sWork As String


        sWork = Trim(sHeader)
        sWork = Mid(sWork, nStart + 1)
        nInnerStart = InStr(nStart + 1, sWork, "=?")
        If nInnerStart = 0 Then

            DecodeMIMEHeader = sOut & Mid(sWork, 1)
            Exit Function

        End If
        Dim nMAX_Loop As Integer
        Dim nLoops As Integer
        ' Stops after 100 encoded words so that malformed input cannot keep the loop running.
        nMAX_Loop = 100
        nLoops = 0
        On Error Resume Next
        While nInnerStart > 0
            nLoops = nLoops + 1
            If nLoops > nMAX_Loop Then
                sOut = sOut & Mid(sWork, 1)
                Exit While
            End If

            nStart = InStr(nInnerStart, sWork, "?=")
            If nStart > nInnerStart Then

                ' First, get the charset and encoding
                sCharset = LCase(AdminErrors.MimeHelpers.GetSplitPart(Mid(sWork, nInnerStart), "?", 2))
                ' The lowercased charset is written back to the caller's variable through ByRef.
                sHeaderCharset = sCharset

                sEncoding = LCase(AdminErrors.MimeHelpers.GetSplitPart(Mid(sWork, nInnerStart), "?", 3))

                sData = AdminErrors.MimeHelpers.GetSplitPart(Mid(sWork, nInnerStart), "?", 4)

                If (nStart = nInnerStart - 1 + 4 + Len(sCharset) + Len(sEncoding)) Then
                    nStart = InStr(nStart + 1, sWork, "?=")
                    If nStart <= nInnerStart Then
                        Return ""  ' no error out for invalid mime 
                    End If

                End If

                nNext = nStart + Len(sData) + 3

                Dim sDecoded As String


                ' sEncoding was lowercased above, so it is compared in upper case. If QP decoding
                ' returns Nothing, the raw data text is kept.
                If UCase(sEncoding) = "Q" Then
                    ' In a Q word "_" stands for a space.
                    Dim q() As Byte = AdminErrors.QuotedPrintable.DecodeToBytes(Replace(sData, "_", " "), False)
                    If q Is Nothing Then
                        sDecoded = sData
                    Else
                        sDecoded = LocalizeStringToUTFString(sCharset, q)
                    End If
                    ' Convert it to UTF-8 because we do not care ( much )
                    sOut = sOut & Left(sWork, nInnerStart - 1) & sDecoded

                Else
                    ' B payloads are base64; any other encoding keeps the payload text as it stands.
                    If UCase(sEncoding) = "B" Then
                        ' Under Resume Next, a payload that is not base64 is kept as it stands.
                        sDecoded = sData
                        sDecoded = LocalizeStringToUTFString(sCharset, Convert.FromBase64String(sData))
                        sOut = sOut & Left(sWork, nInnerStart - 1) & sDecoded
                    Else
                        sOut = sOut & Left(sWork, nInnerStart - 1) & sData
                    End If
                End If


                ' Set out to point at the start of the work
                sWork = Mid(sWork, nStart + 2)
                nInnerStart = InStr(1, sWork, "=?")
                ' If there is nothing else
                If nInnerStart <= 0 Then
                    sOut = sOut + sWork
                    Exit While
                End If

            Else
                sOut = sOut + sWork
                Exit While
            End If

        End While

        ' DEAL WITH THE TOKENS

        DecodeMIMEHeader = sOut
    End Function


    ' <-- RFC 3501 ENCODING FUNCTIONS -->

    ' * Folder names .. which are not really MIME encoded but
    ' * capable of characters outside US-ASCII can be passed to the client in the
    ' * way outlined in the RFC Draft #3501 ( Section 5.1.3 )
    ' * This is important, since not ALL of sHeaders ultimately passed will be MIME encoded
    ' * strings!!
    ' *

    Private Function EncodeBase64_UTF16(ByVal Str As String) As String
        ' Encodes the input string in the charset UTF-16
        Dim sVal As String

        Try
            ' Modified base64 over UTF-16 big-endian with the '=' padding removed. For example,
            ' "é" (U+00E9) gives bytes 00 E9, then "AOk=", then "AOk".
            Dim utf16Data As Byte() = System.Text.Encoding.BigEndianUnicode.GetBytes(Str.ToCharArray)
            sVal = System.Convert.ToBase64String(utf16Data)
        Catch ex As Exception
            ' If encoding fails, the input text is returned as it is.
            sVal = Str
        End Try

        ' Trim off any '=' signs at the end
        If Right(sVal, 1) = "=" Then
            While Right(sVal, 1) = "="
                sVal = Mid(sVal, 1, Len(sVal) - 1)
            End While
        End If

        EncodeBase64_UTF16 = sVal
    End Function



    Private Function DecodeBase64_UTF16(ByVal Str As String) As String
        ' Decodes the input string in the charset UTF-16

        Dim sVal As String
        Dim byteArray As Byte()

        ' Padding is restored before decoding because the encoder strips it. For example, "AOk"
        ' becomes "AOk=".
        Str = Pad_Base64(Str)


        Try
            byteArray = System.Convert.FromBase64CharArray(Str.ToCharArray, 0, Str.ToCharArray.Length)
            sVal = System.Text.Encoding.BigEndianUnicode.GetString(byteArray)
        Catch ex As Exception
            sVal = Str
        End Try


        DecodeBase64_UTF16 = sVal
    End Function

    ' * Converts a IMAP Folder name with special characters to
    ' * a UTF16-String
    ' * Updated 20031120
    ' *
    Public Function RFC3501_DecodeMailbox(ByVal Str As String) As String

        If Not UseFolderEncoding() Then Return Str

        Dim base64Data As String
        Dim base64Mode As Boolean
        Dim nLoop As Long
        Dim nCharVal As Integer
        Dim sTmpVal As String
        Dim nLen As Long

        base64Data = ""

        sTmpVal = ""

        nLen = Len(Str)

        base64Mode = False
        For nLoop = 1 To nLen
            nCharVal = AscW(Mid(Str, nLoop, 1))
            If (nCharVal = Asc("&")) Then
                If base64Mode Then
                    ' Reset
                    Return Str
                End If
                ' "&-" stands for a literal '&'. Skipping the '-' keeps it from being read as a
                ' shift end.
                If Mid(Str, nLoop + 1, 1) = "-" Then
                    sTmpVal = sTmpVal & "&"
                    nLoop = nLoop + 1
                Else
                    base64Mode = True
                End If

            Else
                If base64Mode Then
                    ' Rule out '-' as a valid Base64 char
                    If Mid(Str, nLoop, 1) = "-" Then
                        ' decode the data so far, and append to the output buffer
                        sTmpVal = sTmpVal & DecodeBase64_UTF16(base64Data)
                        base64Mode = False
                        base64Data = ""
                    Else
                        ' Different from RFC 2060 ..
                        If IsB64Char(nCharVal) Then
                            base64Data = base64Data & Chr(nCharVal)
                        Else
                            ' '#' stands for '/', reversing the swap made by
                            ' RFC3501_EncodeMailbox.
                            If nCharVal = Asc("#") Then
                                base64Data = base64Data & "/"
                            Else
                                Return Str
                            End If
                        End If
                    End If
                Else
                    ' Try casting back
                    sTmpVal = sTmpVal & ChrW(nCharVal)
                End If
            End If
        Next
        If base64Mode Then
            Return Str
        End If
        RFC3501_DecodeMailbox = sTmpVal
    End Function

    ' *
    ' * Converts a non-US-ASCII string to the non-US-ASCII with & variations as prescribed in
    ' * Section 5.1.3 (Mailbox International Naming Convention) in RFC 3501 with draft extensions
    ' * - REPLACE "/" ( solidus, stroke ) with "#"
    ' * - REPLACE "&" with "&-"
    ' *
    Public Function RFC3501_EncodeMailbox(ByVal Str As String) As String

        If Not UseFolderEncoding() Then Return Str


        Dim base64Mode As Boolean
        Dim nLoop As Long
        Dim nCharVal As Integer
        Dim sTmpVal As String
        Dim nLen As Long

        RFC3501_EncodeMailbox = ""

        sTmpVal = ""

        nLen = Str.Length


        base64Mode = False
        For nLoop = 1 To nLen
            ' Strings index from zero, while the loop counts from 1.
            nCharVal = AscW(Str(nLoop - 1))
            If (nCharVal = Asc("&")) And Not base64Mode Then
                RFC3501_EncodeMailbox = RFC3501_EncodeMailbox & "&-"
            Else
                ' Base64!
                If nCharVal > 127 Then
                    sTmpVal = sTmpVal & Str(nLoop - 1)
                    base64Mode = True
                Else
                    If (base64Mode) Then
                        ' '/' is swapped for '#' in the base64 text, so it cannot be taken as a
                        ' folder separator.
                        RFC3501_EncodeMailbox = RFC3501_EncodeMailbox & "&" & Replace(EncodeBase64_UTF16(sTmpVal), "/", "#") & "-"
                        sTmpVal = ""
                        base64Mode = False
                    End If

                    RFC3501_EncodeMailbox = RFC3501_EncodeMailbox & Replace(Chr(nCharVal), "&", "&-")

                End If

            End If

        Next
        If (base64Mode) Then
            RFC3501_EncodeMailbox = RFC3501_EncodeMailbox & "&" & Replace(EncodeBase64_UTF16(sTmpVal), "/", "#") & "-"
        End If


    End Function

    Private Function Pad_Base64(ByVal sText As String) As String
        Dim nLen As Long
        Dim nMod As Long
        nLen = Len(sText)
        ' Length mod 4 of 3 gets "=". Lengths of mod 2 and mod 1 get "==".
        nMod = nLen Mod 4
        If (nMod = 0) Then
            Return sText
        Else

            If (nLen + 1) Mod 4 = 0 Then
                Return sText & "="
            End If
            Return sText & "=="
        End If
    End Function

    Private Function IsMultiByteCharset(sCharset As String) As Boolean
        ' Wrapping both sides in commas forces a whole-name match, so "UTF-8" matches but "UTF"
        ' does not.
        If InStr(("," & MULTIBYTE_CHARSET_LIST & ","), ("," & sCharset & ","), CompareMethod.Text) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ' Check a string to see if it has any data which is not within the ASCII range
    Public Function HasExtendedChars(ByVal Data As String) As Boolean
        Dim lc As Integer
        Dim lv As Integer

        ' An empty string gives False.
        For lc = 1 To Data.Length
            lv = AscW(Data(lc - 1))
            If lv > &H7F Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function UseFolderEncoding() As Boolean
        If iFolderEncodingMode = -1 Then
            ' The registry is read only on the first call. A result of -1 is then treated as 1
            ' (enabled).
            iFolderEncodingMode = RegistryAccess.GetRegistryLong( _
                "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", _
                "Folder Encoding Mode", 0, "")

            If iFolderEncodingMode = -1 Then
                iFolderEncodingMode = 1
            End If

        End If

        ' 0 = auto/microsoft, 1 = manual
        If iFolderEncodingMode = 1 Then
            Return True
        ElseIf iFolderEncodingMode = 0 Then
            Return False
        End If

    End Function

End Module
