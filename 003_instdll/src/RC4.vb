Option Strict Off
Option Explicit On


Module RC4
	
	''' <summary>
	''' Runs an RC4-style keystream over bytArray in place, XORing each byte with one keystream
	''' byte. Applying it twice with the same key therefore restores the original bytes, which is
	''' what DecryptRC4 relies on.
	''' </summary>
	Friend Sub EncryptRC4(ByRef bytArray() As Byte, ByRef btyKey() As Byte)
        Dim bytMask(255) As Byte
        Dim bytTMP(255) As Byte
        Dim i As Integer
        Dim B As Byte
        Dim KeyLen As Long
        Dim j As Integer

        j = 0
        ' KeyLen is the key's byte count, and an empty key skips the fill loop below.
        KeyLen = UBound(btyKey) + 1

        If KeyLen > 0 Then
            ' Repeats the key cyclically to fill 256 bytes; for example, a 3-byte key k0 k1 k2
            ' gives k0 k1 k2 k0 k1 and so on.
            For i = 0 To 255
                If j >= KeyLen Then j = 0
                bytTMP(i) = btyKey(j)
                j = j + 1
            Next i
        End If

        ' bytMask starts as the identity permutation 0..255, and since every later step only swaps
        ' entries, it stays a permutation.
        For i = 0 To 255
            bytMask(i) = i
        Next i

        j += 1

        For i = 0 To 255
            j = (j + bytMask(i) + bytTMP(i)) Mod 256
            B = bytMask(i)
            bytMask(i) = bytMask(j)
            bytMask(j) = B
        Next i

        ' Both indices restart at zero before the keystream is generated, one step per data byte.
        i = 0
        j = 0

        For n As Integer = 0 To UBound(bytArray)
            i = (i + 1) Mod 256
            j = (j + bytMask(i)) Mod 256
            B = bytMask(i)
            bytMask(i) = bytMask(j)
            bytMask(j) = B
            bytArray(n) = bytArray(n) Xor bytMask((bytMask(i) + bytMask(j) Mod 256) Mod 256)
        Next n
    End Sub
	
	Friend Sub DecryptRC4(ByRef bytArray() As Byte, ByRef btyKey() As Byte)
		EncryptRC4(bytArray, btyKey)
	End Sub
	
	''' <summary>
	''' Converts key and text to bytes with the system default code page, transforms them, then
	''' Base64-encodes the result so it can be stored as text.
	''' </summary>
	Private Function EncryptRC4(ByVal strInput As String, ByVal strKey As String) As String
		Dim btyKey() As Byte
		Dim bytArray() As Byte
		
		btyKey = System.Text.Encoding.Default.GetBytes(strKey)
		bytArray = System.Text.Encoding.Default.GetBytes(strInput)
		EncryptRC4(bytArray, btyKey)
		EncryptRC4 = Convert.ToBase64String(bytArray)
	End Function
	
	''' <summary>
	''' Reverses the string wrapper. FromBase64String throws FormatException on malformed input, and
	''' the bytes are read back with the same default code page.
	''' </summary>
	Private Function DecryptRC4(ByVal strInput As String, ByVal strKey As String) As String
		Dim btyKey() As Byte
		Dim bytArray() As Byte
		
		bytArray = Convert.FromBase64String(strInput)
		btyKey = System.Text.Encoding.Default.GetBytes(strKey)
		DecryptRC4(bytArray, btyKey)
		DecryptRC4 = System.Text.Encoding.Default.GetString(bytArray)
	End Function
	
End Module
