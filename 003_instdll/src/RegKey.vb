Option Strict Off
Option Explicit On
Imports Microsoft.Win32
''' <summary>
''' Reads and writes registry values through Microsoft.Win32, picking the hive from an integer root
''' constant.
''' </summary>
Module RegKey
	''' <summary>
	''' These match the Win32 predefined key handle values. In every Select Case below, any other
	''' value falls through to HKEY_CURRENT_CONFIG.
	''' </summary>
	Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
	Public Const HKEY_CURRENT_USER As Integer = &H80000001
	Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
	Public Const HKEY_USERS As Integer = &H80000003
	
	''' <summary>
	''' Returns intDefault whenever the value can't be read. OpenSubKey returns Nothing for a
	''' missing key, so GetValue then throws and the empty Catch leaves the default in place. A
	''' stored value that can't convert to Integer also ends in the default.
	''' </summary>
	Public Function GetSettingNumeric(ByRef intRoot As Integer, ByRef strSubKey As String, ByRef strName As String, ByRef intDefault As Integer) As Integer
		Dim regSubKey As RegistryKey = Nothing
		
		GetSettingNumeric = intDefault
		Try
			Select Case intRoot
				Case HKEY_CLASSES_ROOT
					regSubKey = Registry.ClassesRoot.OpenSubKey(strSubKey)
				Case HKEY_CURRENT_USER
					regSubKey = Registry.CurrentUser.OpenSubKey(strSubKey)
				Case HKEY_LOCAL_MACHINE
					regSubKey = Registry.LocalMachine.OpenSubKey(strSubKey)
				Case HKEY_USERS
					regSubKey = Registry.Users.OpenSubKey(strSubKey)
				Case Else
					regSubKey = Registry.CurrentConfig.OpenSubKey(strSubKey)
			End Select
			' GetValue also yields the default when the key exists but has no value named strName.
			GetSettingNumeric = regSubKey.GetValue(strName, intDefault)
		Catch ex As Exception
		Finally
			' Running in Finally, this releases the key handle on both the success path and the
			' failure path.
			If Not regSubKey Is Nothing Then regSubKey.Close()
		End Try
	End Function
	
    ''' <summary>
    ''' Does the same lookup as GetSettingNumeric but returns text, so CStr turns a numeric stored
    ''' value into its string form.
    ''' </summary>
    Public Function GetSettingString(ByRef intRoot As Integer, ByRef strSubKey As String, ByRef strName As String, ByRef strDefault As Object) As String
        Dim regSubKey As RegistryKey = Nothing

        GetSettingString = strDefault
        Try
            Select Case intRoot
                Case HKEY_CLASSES_ROOT
                    regSubKey = Registry.ClassesRoot.OpenSubKey(strSubKey)
                Case HKEY_CURRENT_USER
                    regSubKey = Registry.CurrentUser.OpenSubKey(strSubKey)
                Case HKEY_LOCAL_MACHINE
                    regSubKey = Registry.LocalMachine.OpenSubKey(strSubKey)
                Case HKEY_USERS
                    regSubKey = Registry.Users.OpenSubKey(strSubKey)
                Case Else
                    regSubKey = Registry.CurrentConfig.OpenSubKey(strSubKey)
            End Select
            GetSettingString = CStr(regSubKey.GetValue(strName, strDefault))
        Catch ex As Exception
        Finally
            If Not regSubKey Is Nothing Then regSubKey.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes objValue, and CreateSubKey creates any missing keys along the path. Every failure,
    ''' such as lacking write access to the hive, is swallowed, so the caller gets no signal.
    ''' </summary>
    Public Sub SaveSettingValue(ByRef intRoot As Integer, ByRef strSubKey As String, ByRef strName As String, ByRef objValue As Object)
        Dim regSubKey As RegistryKey = Nothing
        Dim intPos As Integer

        Try
            'Chek whether the subkey is ill-formed
            intPos = InStr(strSubKey, CStr("\"), CompareMethod.Binary)
            ' Only the first separator is checked, and strSubKey is ByRef, so the caller's string
            ' changes. For example, "Software\\App" becomes "Software\App", and "Software\"
            ' becomes "Software".
            If intPos > 0 Then
                Dim strPart1 As String = Left(strSubKey, intPos - 1)
                Dim strPart2 As String = Mid(strSubKey, intPos + 1)

                If Left(strPart2, 1) = "\" Then strPart2 = Mid(strPart2, 2)
                If Len(strPart2) > 0 Then
                    strSubKey = strPart1 & "\" & strPart2
                Else
                    strSubKey = strPart1
                End If
            End If

            Select Case intRoot
                Case HKEY_CLASSES_ROOT
                    regSubKey = Registry.ClassesRoot.CreateSubKey(strSubKey)
                Case HKEY_CURRENT_USER
                    regSubKey = Registry.CurrentUser.CreateSubKey(strSubKey)
                Case HKEY_LOCAL_MACHINE
                    regSubKey = Registry.LocalMachine.CreateSubKey(strSubKey)
                Case HKEY_USERS
                    regSubKey = Registry.Users.CreateSubKey(strSubKey)
                Case Else
                    regSubKey = Registry.CurrentConfig.CreateSubKey(strSubKey)
            End Select
            ' SetValue picks the registry value kind from the .NET type of objValue.
            regSubKey.SetValue(strName, objValue)
        Catch ex As Exception
        Finally
            If Not regSubKey Is Nothing Then regSubKey.Close()
        End Try
    End Sub
End Module
