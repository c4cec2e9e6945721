Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Module Trial
	
	Private Function strByteToHex(ByVal bytCode As Byte) As String
		
		Dim strHex As String
		strHex = Hex(bytCode)
		If strHex.Length <= 1 Then
			strHex = "0" & strHex
		End If
		strByteToHex = strHex
		
	End Function
	
    '
    ' EncodeDate
    '
    ' Entry:    strInput - ASCII string to encode
    '           strKey   - Key to encrypt with
    '
    ' Exit:     Returns hex string of encoded data
    '
    ' Notes:    Encode the given string using RC4
    '           The result is 30 bytes long: 2 random bytes at the head,
    '           then the encoded data, then random padding.
    Friend Function strEncodeDate(ByVal strInput As String, ByVal strKey As String) As String

        Dim bytName() As Byte
        Dim bytKey() As Byte
        Dim bytPad(29) As Byte
        Dim i As Short

        '
        '  Get 30 random PADDING bytes
        '
        Randomize()
        For i = 0 To 29
            bytPad(i) = Int(255 * Rnd() + 1)
        Next i

        '
        '  Get the key and string to encrypt
        '
        bytName = System.Text.Encoding.Default.GetBytes(strInput)
        bytKey = System.Text.Encoding.Default.GetBytes(strKey)

        '
        ' Encode the string using RC4
        '
        EncryptRC4(bytName, bytKey)

        '
        '  Place the encoded data after the first 2 random bytes
        '
        For i = 0 To UBound(bytName)
            bytPad(i + 2) = bytName(i)
        Next i

        strEncodeDate = ""
        For i = 0 To 29
            strEncodeDate = strEncodeDate & strByteToHex(bytPad(i))
        Next i
    End Function

    '
    ' DecodeDate
    '
    ' Entry:    strInput - hex string to decode
    '           strKey   - Key to decrypt with
    '
    ' Exit:     Returns original ASCII string
    '
    ' Notes:    Decode the given string from an encoded version that used
    '           strEncodeDate()
    '           The 2 random bytes at the head of the string are skipped,
    '           and the following 14 bytes are decrypted and returned
    Function strDecodeDate(ByVal strInput As String, ByVal strKey As String) As String
        Dim bytName() As Byte
        Dim bytKey() As Byte
        Dim nLoop As Short
        Dim nLen As Short
        Dim strValue As String
        Dim strAdjust As String
        strAdjust = strInput.Substring(4, 28)

        '
        '  Find out how many bytes we really have
        '
        nLen = strAdjust.Length / 2
        ReDim bytName(nLen - 1)

        '
        ' Extract the actual string from the given string
        '
        For nLoop = 0 To nLen - 1
            strValue = strAdjust.Substring(nLoop * 2, 2)
            bytName(nLoop) = CShort("&H" & strValue)
        Next nLoop

        '
        ' Get the key
        '
        bytKey = System.Text.Encoding.Default.GetBytes(strKey)

        '
        ' Decrypt!
        '
        DecryptRC4(bytName, bytKey)

        strDecodeDate = System.Text.Encoding.Default.GetString(bytName)
    End Function

    '
    ' EncodeDate2
    '
    ' Entry:    strInput - ASCII string to encode
    '           strKey   - Key to encrypt with
    '
    ' Exit:     Returns base64 string of encoded data
    '
    ' Notes:    Encode the given string using RC4
    Public Function strEncodeDate2(ByVal strInput As String, ByVal strKey As String) As String

        Dim bytName() As Byte
        Dim bytKey() As Byte
        Dim i As Short

        '
        '  Get the key and string to encrypt
        '
        bytName = System.Text.Encoding.Default.GetBytes(strInput)
        For i = 0 To UBound(bytName)
            bytName(i) = bytName(i) Or &H80
        Next i
        bytKey = System.Text.Encoding.Default.GetBytes(strKey)

        '
        ' Encode the string using RC4
        '
        EncryptRC4(bytName, bytKey)

        strEncodeDate2 = System.Convert.ToBase64String(bytName)

    End Function

    '
    ' DecodeDate2
    '
    ' Entry:    strInput - base64 string to decode
    '           strKey   - Key to decrypt with
    '
    ' Exit:     Returns original ASCII string
    ' 
    Public Function strDecodeDate2(ByVal strInput As String, ByVal strKey As String) As String
        Dim bytName() As Byte
        Dim bytKey() As Byte
        Dim i As Short
        '
        ' Extract the actual string from the given string
        '
        bytName = System.Convert.FromBase64String(strInput)

        '
        ' Get the key
        '
        bytKey = System.Text.Encoding.Default.GetBytes(strKey)

        '
        ' Decrypt!
        '
        DecryptRC4(bytName, bytKey)
        For i = 0 To UBound(bytName)
            bytName(i) = bytName(i) And (Not &H80)
        Next i

        strDecodeDate2 = System.Text.Encoding.Default.GetString(bytName)
    End Function

    Friend Function SaveInstallDate(ByVal strProductName As String, ByVal strInput As String) As Boolean

        Dim objRegKey As RegistryKey = Nothing
        Dim Result As Boolean = False

        Try

            objRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\VelneFen\" + strProductName + "\Install")
            If (objRegKey Is Nothing) Then
                objRegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\VelneFen\" + strProductName + "\Install")
                If (objRegKey IsNot Nothing) Then
                    objRegKey.SetValue("Date", strInput)
                    Result = True
                End If
            End If
        Catch e As Exception

        Finally
            If (objRegKey IsNot Nothing) Then objRegKey.Close()
        End Try

        Return Result
    End Function
End Module
