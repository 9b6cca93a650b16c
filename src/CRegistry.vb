' Wraps the Windows registry API so that callers can open or create one key, read and write string
' and DWORD values in it, and list or delete its subkeys and values. OpenKey stores the native
' handle in m_hKey, and every other public member acts on that handle, so OpenKey must succeed
' first. CloseKey releases the handle. FindFirst and FindNext share m_index as the enumeration
' cursor. Errors from the delete and enumeration members are shown in message boxes, not raised to
' the caller.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Collections.Specialized


Friend Class CRegistry
	''' <summary>
	''' The "A" entry points are the ANSI versions, so strings are marshalled as single-byte text.
	''' </summary>
	Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
	Private Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
	Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
	''' <summary>
	''' These three declarations alias the same function so that the data argument can be a string
	''' buffer, an Integer passed by reference, or a zero pointer for querying size and type only.
	''' </summary>
	Private Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
	Private Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
	Private Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
	Private Declare Function RegSetValueExString Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer
	Private Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
	Private Declare Function RegEnumKeyEx Lib "advapi32.dll" Alias "RegEnumKeyExA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByRef lpftLastWriteTime As FILETIME) As Integer
	Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
	Private Declare Function SHDeleteKey Lib "shlwapi.dll" Alias "SHDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
	Private Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" (ByVal hKey As IntPtr, ByVal dwIndex As Integer, ByVal lpValueName As StringBuilder, ByRef lpcValueName As Integer, ByVal lpReserved As IntPtr, ByVal lpType As IntPtr, ByVal lpData As IntPtr, ByVal lpcbData As IntPtr) As Integer
	Private Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer


	''' <summary>
	''' These are the only two value types that SetValueEx and QueryValueEx handle.
	''' </summary>
	Const REG_SZ As Integer = 1
	Const REG_DWORD As Integer = 4

	Const HKEY_CLASSES_ROOT As Integer = &H80000000
	Const HKEY_CURRENT_USER As Integer = &H80000001
	Const HKEY_LOCAL_MACHINE As Integer = &H80000002
	Const HKEY_USERS As Integer = &H80000003

	Const ERROR_NONE As Short = 0
	Const ERROR_BADDB As Short = 1
	Const ERROR_BADKEY As Short = 2
	Const ERROR_CANTOPEN As Short = 3
	Const ERROR_CANTREAD As Short = 4
	Const ERROR_CANTWRITE As Short = 5
	Const ERROR_OUTOFMEMORY As Short = 6
	Const ERROR_ARENA_TRASHED As Short = 7
	Const ERROR_ACCESS_DENIED As Short = 8
	Const ERROR_INVALID_PARAMETERS As Short = 87
	Const ERROR_NO_MORE_ITEMS As Short = 259

	Const KEY_ALL_ACCESS As Integer = &H3F
	Const REG_OPTION_NON_VOLATILE As Short = 0
	Const REG_CREATED_NEW_KEY As Short = &H1

	Private Structure FILETIME
		Dim dwLowDateTime As Integer
		Dim dwHighDateTime As Integer
	End Structure

	''' <summary>
	''' The path OpenKey uses when it is given an empty key name.
	''' </summary>
	Private m_defaultKey As String

	Private m_newKey As Boolean

	Private m_keyIsOpen As Boolean
	''' <summary>
	''' Native handle filled by OpenKey and used by every read, write, enumeration and delete.
	''' </summary>
	Private m_hKey As Integer
	''' <summary>
	''' Position of the next subkey that FindNext reads.
	''' </summary>
	Private m_index As Integer
	''' <summary>
	''' Writes a value of a type chosen by lType. Any other type matches no case, and the function
	''' then returns 0.
	''' </summary>
	Private Function SetValueEx(ByVal hKey As Integer, ByRef sValueName As String, ByRef lType As Integer, ByRef vValue As Object) As Integer
		Dim lValue As Integer
		Dim sValue As String
		Select Case lType
			Case REG_SZ
				' The terminator is appended so that the byte count includes it: "abc" becomes
				' four characters and is written with cbData 4.
				sValue = vValue & vbNullChar
				SetValueEx = RegSetValueExString(hKey, sValueName, 0, lType, sValue, Len(sValue))
			Case REG_DWORD
				' With Option Strict Off, the Object is converted to Integer at run time, and a
				' non-numeric value raises an error here.
				lValue = vValue
				SetValueEx = RegSetValueExLong(hKey, sValueName, 0, lType, lValue, 4)
		End Select
	End Function
	''' <summary>
	''' Reads a REG_SZ or REG_DWORD value into vValue and returns the API result, or -1 when the
	''' query fails or the type is unsupported.
	''' </summary>
	Private Function QueryValueEx(ByVal lhKey As Integer, ByVal szValueName As String, ByRef vValue As Object) As Integer
		Dim cch As Integer
		Dim lrc As Integer
		Dim lType As Integer
		Dim lValue As Integer
		Dim sValue As String

		On Error GoTo QueryValueExError

		' Determine the size and type of data to be read
		lrc = RegQueryValueExNULL(lhKey, szValueName, 0, lType, 0, cch)
		' This first call passes no data buffer, so it only fills lType and the required size cch.
		If lrc <> ERROR_NONE Then
			lrc = -1
			QueryValueEx = lrc
		End If

		Select Case lType
			' For strings
			Case REG_SZ:
				' For a stored "abc", cch is 4 because it counts the terminator, so the buffer
				' holds four nulls.
				sValue = New String(vbNullChar, cch)
				lrc = RegQueryValueExString(lhKey, szValueName, 0, lType, sValue, cch)
				If lrc = ERROR_NONE Then
					' Drops the terminator: Left of the 4-character buffer to 3 gives "abc".
					vValue = Left(sValue, cch - 1)
				Else
					vValue = Nothing
				End If
				' For DWORDS
			Case REG_DWORD:
				' cch from the size query is passed back as the buffer size, which is 4 for a
				' DWORD.
				lrc = RegQueryValueExLong(lhKey, szValueName, 0, lType, lValue, cch)
				If lrc = ERROR_NONE Then vValue = lValue
			Case Else
				'all other data types not supported
				lrc = -1
		End Select

QueryValueExExit:
		QueryValueEx = lrc

		Exit Function

' Any run-time error skips the rest and returns whatever lrc held at that point.
QueryValueExError:
		Resume QueryValueExExit
	End Function

	Private Sub Class_Initialize()
		m_defaultKey = "Software\Microsoft\Office\"
		m_newKey = False
		m_keyIsOpen = False
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize()
	End Sub
	Private Sub Class_Terminate()
		If m_keyIsOpen Then
			RegCloseKey(m_hKey)
			m_keyIsOpen = False
		End If
	End Sub

	''' <summary>
	''' Closes the handle only if OpenKey succeeded, so calling this twice is harmless.
	''' </summary>
	Public Sub CloseKey()
		If m_keyIsOpen Then
			RegCloseKey(m_hKey)
			m_keyIsOpen = False
		End If
	End Sub

	''' <summary>
	''' Any result other than -1 is treated as success, so the default is used only on that code.
	''' </summary>
	Public Function GetLong(ByRef name As String, Optional ByRef defaultValue As Integer = 0) As Integer
		Dim val As Object
		val = Nothing
		Dim res As Integer

		res = QueryValueEx(m_hKey, name, val)
		If res = -1 Then
			GetLong = defaultValue
		Else
			GetLong = val
		End If
	End Function

	''' <summary>
	''' Returns "not found" when the value is missing, unless the caller passes another default.
	''' </summary>
	Public Function GetString(ByRef name As String, Optional ByRef defaultValue As String = "not found") As String
		Dim val As Object
		val = Nothing
		Dim res As Integer

		res = QueryValueEx(m_hKey, name, val)
		If res = -1 Then
			GetString = defaultValue
		Else
			GetString = val
		End If

	End Function

	''' <summary>
	''' RegCreateKeyEx opens the key, or creates it if it is absent, under HKEY_CURRENT_USER unless
	''' another root is passed. It returns the API result, with 0 meaning success.
	''' </summary>
	Public Function OpenKey(Optional ByRef keyName As String = "", Optional ByRef hKey As Integer = HKEY_CURRENT_USER, Optional ByRef samDesired As Integer = KEY_ALL_ACCESS) As Integer
		Dim disposition As Integer
		Dim keyPath As String
		If keyName = "" Then
			keyPath = m_defaultKey
		Else
			keyPath = keyName
		End If
		OpenKey = RegCreateKeyEx(hKey, keyPath, 0, 0, REG_OPTION_NON_VOLATILE, samDesired, 0, m_hKey, disposition)
		If OpenKey = ERROR_NONE Then
			' m_newKey is only ever set to True here, so once a key was created IsNewKey keeps
			' returning True for this instance.
			If disposition = REG_CREATED_NEW_KEY Then m_newKey = True
			m_keyIsOpen = True
		End If
	End Function

	Public Function IsNewKey() As Boolean
		Return m_newKey
	End Function

	Public Property DefaultKey() As String
		Get
			Return m_defaultKey
		End Get
		Set(ByVal Value As String)
			m_defaultKey = Value
		End Set
	End Property
	Public Function PutLong(ByRef name As String, ByRef value As Integer) As Integer
		PutLong = SetValueEx(m_hKey, name, REG_DWORD, value)
	End Function

	Public Function PutString(ByRef name As String, ByRef value As String) As Integer
		PutString = SetValueEx(m_hKey, name, REG_SZ, value)
	End Function

	''' <summary>
	''' Restarts subkey enumeration at index 0 and leaves m_index at 1 for the next FindNext call.
	''' It returns an empty string when there are no subkeys.
	''' </summary>
	Public Function FindFirst() As String
		Dim res As Integer
		Dim subKeyName As String
		Dim nameLength As Integer
		Dim ft As FILETIME

		FindFirst = ""
		subKeyName = Space(256)
		m_index = 0
		' The buffer holds 256 characters, and nameLength tells the API its capacity. On return
		' nameLength is the name length without the null.
		nameLength = 255

		res = RegEnumKeyEx(m_hKey, m_index, subKeyName, nameLength, 0, "", 0, ft)

		' On return, nameLength holds the name length. For "Addins" it is 6, so Left trims the
		' space padding to "Addins".
		If res = ERROR_NONE Or res = 234 Then FindFirst = Left(subKeyName, nameLength)
		m_index = m_index + 1

	End Function

	''' <summary>
	''' Returns the subkey at m_index and advances the cursor. An empty string means the enumeration
	''' failed, usually because the end of the list was reached.
	''' </summary>
	Public Function FindNext(Optional ByRef index As Integer = -1) As String
		Dim res As Integer
		Dim subKeyName As String
		Dim nameLength As Integer
		Dim ft As FILETIME
		FindNext = ""


		' Passing an index repositions the cursor, which allows random access or restarting from
		' any point.
		If Not (index = -1) Then m_index = index
		subKeyName = Space(256)
		nameLength = 255
		res = RegEnumKeyEx(m_hKey, m_index, subKeyName, nameLength, 0, "", 0, ft)
		m_index = m_index + 1

		' The cursor advances even when the call fails, so repeated calls past the end keep
		' returning "".
		If res = ERROR_NONE Or res = 234 Then FindNext = Left(subKeyName, nameLength)
	End Function

	''' <summary>
	''' SHDeleteKey removes the subkey of the open key together with all of its subkeys. On failure
	''' it shows a message and returns False.
	''' </summary>
	Public Function DeleteKey(ByRef subKey As String) As Boolean
		On Error GoTo ErrTrap
		DeleteKey = False
		Dim Result As Integer

		Result = SHDeleteKey(m_hKey, subKey)
		If Result = ERROR_NONE Then
			Return True
		Else
			MsgBox("Error " & CStr(Err.LastDllError) & " occurred deleting key " & subKey & ".  Continuing...", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
			Err.Clear()
		End If
		Exit Function

ErrTrap:
		MsgBox("Error occurred deleting registry key '" & subKey & "' " & " Reason: " & Err.Description & vbCrLf & "Continuing...", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
		Err.Clear()
	End Function

	''' <summary>
	''' Collects the names of all values in the open key, stopping at the first non-zero result from
	''' RegEnumValue. The result is an empty array when the key has no values.
	''' </summary>
	Public Function GetValueNames() As String()
		Dim count As Integer
		Dim retVal As Integer
		Dim sb As New System.Text.StringBuilder(256)
		Dim nameLen As Integer
		Dim sc As New StringCollection()
		Dim res() As String = New String() {}

		On Error GoTo ErrTrap

		While True
			' The API overwrites nameLen with the length of the name it returned, so the buffer
			' capacity must be reset before each call.
			nameLen = 256
			retVal = RegEnumValue(m_hKey, count, sb, nameLen, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
			If retVal <> ERROR_NONE Then
				Exit While
			End If
			sc.Add(sb.ToString())

			count += 1
		End While

		' Without this, the empty array created above is returned unchanged.
		If sc.Count > 0 Then
			ReDim res(sc.Count - 1)
			sc.CopyTo(res, 0)
		End If

		Return res
ErrTrap:
		MsgBox("Error get value names " & " Reason: " & Err.Description & vbCrLf & "Continuing...", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
		Err.Clear()
	End Function

	''' <summary>
	''' Deletes one named value from the open key. It returns True on success, or shows a message
	''' and returns False.
	''' </summary>
	Public Function DeleteValue(ByRef [Value] As String) As Boolean
		On Error GoTo ErrTrap
		DeleteValue = False
		Dim Result As Integer

		Result = RegDeleteValue(m_hKey, Value)
		If Result = ERROR_NONE Then
			Return True
		Else
			MsgBox("Error " & CStr(Err.LastDllError) & " occurred deleting key " & [Value] & ".  Continuing...", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
			Err.Clear()
		End If
		Exit Function

ErrTrap:
		MsgBox("Error occurred deleting registry key '" & [Value] & "' " & " Reason: " & Err.Description & vbCrLf & "Continuing...", MsgBoxStyle.OkOnly, "Elneto Software Uninstall Add-Ins Tool")
		Err.Clear()
	End Function
End Class
