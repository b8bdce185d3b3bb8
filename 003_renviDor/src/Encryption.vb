''' <summary>
''' Turns a positive integer into a 16-digit numeric token and back again. Encrypt writes the input
''' times nine, pads it with random digits to 13 characters, then appends the product's length as
''' two digits and the CheckCode digit of the input. Decrypt reads those trailing fields to cut the
''' product back out and divides it by nine. It returns 0 unless the recomputed check digit matches
''' the last character.
''' </summary>
Public Class Encryption
    Public Shared Function Encrypt(ByVal sInput As Integer) As String
        If sInput < 1 Then
            Return CType(0, String)
        End If
        Dim sNewNr As Integer = sInput * 9
        If sNewNr.ToString.Length > 13 Then
            Return CType(0, String)
        End If
        Dim LenOfInput As Integer = sNewNr.ToString.Length
        Dim xStr, result, sLen As String
        If LenOfInput.ToString.Length = 1 Then
            sLen = "0" & LenOfInput.ToString
        Else
            sLen = LenOfInput.ToString
        End If
        xStr = CheckCode(sInput).ToString
        result = sNewNr.ToString
        Dim r As Random = New Random()
        Dim aRand As Integer
        ' Padding stops at exactly 13 characters, so input 5 gives product 45, then eleven random
        ' digits, then "02" and check digit 5: a 16-character token that Decrypt accepts.
        Do While result.Length <> 13
            aRand = r.Next(0, 9)
            result = result & aRand.ToString
            aRand = 0
        Loop
        Return result & sLen & xStr
    End Function
    Public Shared Function rannr() As Integer
        Dim r As Random = New Random()
        Dim aRand As Integer = r.Next(0, 9)
        Return aRand
    End Function
    Public Shared Function CheckCode(ByVal sNr As Integer) As Integer
        Dim i As Integer = sNr
        ' Subtracting nine until the value drops below ten leaves the digit sum mod nine, with 9
        ' standing for multiples of nine; for example 23 becomes 14, then 5.
        Do While i >= 10
            i = i - 9
        Loop
        Return i
    End Function
    Public Shared Function Decrypt(ByVal DigitASstring As String) As Integer
        If DigitASstring.ToString.Length <> 16 Then
            Return 0
        End If
        If Not IsNumeric(DigitASstring) Then
            Return 0
        End If
        Dim Securenr, Nr, NrOfChars As Integer
        Nr = 0
        NrOfChars = CType(DigitASstring.Substring(DigitASstring.Length - 1, 1), Int32)
        Dim Len As Integer = CType(DigitASstring.Substring(DigitASstring.Length - 3, 2), Int32)
        Securenr = CType(DigitASstring.Substring(0, Len), Int32)
        Nr = CType(Securenr / 9, Integer)
        Dim x As Integer = CheckCode(Nr)
        If x = NrOfChars Then
            Nr = Nr
        Else
            Nr = 0
        End If
        Return Nr
    End Function

End Class
