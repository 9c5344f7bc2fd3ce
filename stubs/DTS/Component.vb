' Stand-in for the host's barcode helpers of the till (DTS) library: Obtaza.Connect.DTS.Component.

Namespace Obtaza.Connect.DTS

    ''' <summary>
    ''' Barcode normalisation shared by every import. A module, so that files importing
    ''' Obtaza.Connect.DTS (or the type) call the two functions unqualified; keep it free of other members.
    ''' </summary>
    Public Module Component

        ''' <summary>
        ''' The barcode without its check digit; leading zeros stay (callers drop them with
        ''' DropLeadingZeroes, and look up the code as given first). An all-digit EAN-13 or EAN-8 code,
        ''' also zero-padded to 14 digits, whose last digit is its valid GS1 check digit loses that
        ''' digit; anything else comes back trimmed. Blank input gives "". Cleaning a cleaned code
        ''' changes nothing (what is left has 12 or 7 significant digits).
        ''' </summary>
        Public Function ClearBarCode(ByVal barCode As String) As String
            Dim code As String = If(barCode, String.Empty).Trim()
            If code.Length = 0 OrElse Not code.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Return code
            Dim significant As Integer = code.TrimStart("0"c).Length
            If significant <> 13 AndAlso significant <> 8 Then Return code
            Dim body As String = code.Substring(0, code.Length - 1)
            Return If(CheckDigit(body) = code(code.Length - 1), body, code)
        End Function

        ''' <summary>"00123" gives "123"; blank input gives "".</summary>
        Public Function DropLeadingZeroes(ByVal value As String) As String
            Return If(value, String.Empty).Trim().TrimStart("0"c)
        End Function

        ''' <summary>GS1 check digit: weights 3 and 1 alternate from the rightmost digit of the body.</summary>
        Private Function CheckDigit(ByVal body As String) As Char
            Dim sum As Integer = 0
            For i As Integer = 0 To body.Length - 1
                Dim digit As Integer = AscW(body(body.Length - 1 - i)) - AscW("0"c)
                sum += If(i Mod 2 = 0, 3 * digit, digit)
            Next
            Return ChrW(AscW("0"c) + (10 - sum Mod 10) Mod 10)
        End Function

    End Module

End Namespace
