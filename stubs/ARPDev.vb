' Stand-in for the helper library that the mail server's pages use (see README).
Namespace ARPDev

    Public Module modStrings
        ''' <summary>One byte a character: the low byte of its code.</summary>
        Public Function ConvertStringToByteArrayEx(ByVal Text As String) As Byte()
            Return If(Text, "").Select(Function(c) CByte(AscW(c) And &HFF)).ToArray()
        End Function
    End Module

End Namespace

Namespace ARPDev.Core

    Public Module Helper
        ''' <summary>Writes "source: message" as one line to standard error.</summary>
        Public Sub LogErrorString(ByVal Message As String, ByVal Source As String)
            Console.Error.WriteLine(Source & ": " & Message)
        End Sub
    End Module

End Namespace
