Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
''' <summary>
''' Wrappers over the ANSI advapi32 registry calls. Every path that opens a key closes it again, on
''' failure as well as on success.
''' </summary>
Module Registry

    Public Const READ_CONTROL As Integer = &H20000
    Public Const KEY_QUERY_VALUE As Integer = &H1
    Public Const KEY_SET_VALUE As Integer = &H2
    Public Const KEY_CREATE_SUB_KEY As Integer = &H4
    Public Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Public Const KEY_NOTIFY As Integer = &H10
    Public Const KEY_CREATE_LINK As Integer = &H20
    ''' <summary>
    ''' Sum is &amp;H2003F (131135). It is declared Double and converted to Integer when passed as
    ''' samDesired.
    ''' </summary>
    Public Const KEY_ALL_ACCESS As Double = KEY_QUERY_VALUE + KEY_SET_VALUE + KEY_CREATE_SUB_KEY + KEY_ENUMERATE_SUB_KEYS + KEY_NOTIFY + KEY_CREATE_LINK + READ_CONTROL

    Public Const REG_OPENED_EXISTING_KEY As Integer = 2

    ''' <summary>
    ''' Sum is &amp;H20019: query, enumerate, notify and read-control.
    ''' </summary>
    Public Const KEY_READ As Integer = KEY_QUERY_VALUE + KEY_ENUMERATE_SUB_KEYS + KEY_NOTIFY + READ_CONTROL

    ''' <summary>
    ''' These hex literals are negative Integers, e.g. &amp;H80000002 = -2147483646, which matches
    ''' the signed 32-bit handle values.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001

    Public Const ERROR_SUCCESS As Short = 0
    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2
    Public Const REG_DWORD As Short = 4

    ''' <summary>
    ''' "A" entry points: strings are marshalled in the ANSI code page, so lengths given to these
    ''' calls count single-byte characters.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As Integer, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' Same entry point as RegSetValueEx, but the data is a DWORD passed by reference instead of a
    ''' string.
    ''' </summary>
    Private Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Integer, ByVal cbData As Integer) As Integer
    Private Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer

    ''' <summary>
    ''' KeyName is the key path and SubKeyRef is the value name. Returns True with KeyVal filled, or
    ''' False with KeyVal set to vbNullString.
    ''' </summary>
    Public Function GetKeyValue(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyRef As String, ByRef KeyVal As String) As Boolean
        Dim i As Integer
        Dim rc As Integer
        Dim hKey As Integer
        Dim KeyValType As Integer
        Dim tmpVal As String
        Dim KeyValSize As Integer
        '------------------------------------------------------------
        ' Retrieve the registry key value for the specified key.
        '------------------------------------------------------------
        rc = RegOpenKeyEx(KeyRoot, KeyName, 0, KEY_QUERY_VALUE, hKey) ' Open the specified key.
        '* Handle error from RegOpenKeyEx
        If rc <> ERROR_SUCCESS Then GoTo GetKeyError
        ' The call writes into this buffer, so it must be allocated first. A value larger than
        ' 1024 makes the query fail, and control goes to GetKeyError.
        tmpVal = New String(vbNullChar, 1024)
        '* Allocate room
        KeyValSize = 1024
        '* Mark variable's size
        rc = RegQueryValueEx(hKey, SubKeyRef, 0, KeyValType, tmpVal, KeyValSize)
        '* Retrieve the key's value
        '* Handle errors
        If rc <> ERROR_SUCCESS Then GoTo GetKeyError
        ' KeyValSize now holds the byte count actually written. For "abc" stored with its
        ' terminator it is 4; char 4 is a null, so 3 chars are kept.
        If KeyValSize > 0 AndAlso Asc(Mid(tmpVal, KeyValSize, 1)) = 0 Then
            '* Win95 adds null terminated string.
            tmpVal = Left(tmpVal, KeyValSize - 1)
            '* Null found, chop it off.
        Else
            tmpVal = Left(tmpVal, KeyValSize)
            '* Win98 doesn't null terminate, leave length alone.
        End If

        '* Handle various data types
        Select Case KeyValType
            ' Types not listed here leave KeyVal untouched, but the function still returns True.
            Case REG_SZ, REG_EXPAND_SZ
                KeyVal = tmpVal
            Case REG_DWORD
                ' A DWORD is stored low byte first, so walking from the last byte to the first
                ' puts the most significant byte first in the hex text.
                KeyVal = ""
                For i = Len(tmpVal) To 1 Step -1
                    KeyVal = KeyVal & Right("0" & Hex(Asc(Mid(tmpVal, i, 1))), 2)
                    '* Build value char by char.
                Next i
                ' The &h prefix makes the text read as a hex number, so "&h2A" comes back as "42".
                KeyVal = VB6.Format("&h" & KeyVal)
        End Select

        GetKeyValue = True
        '* Return success
        rc = RegCloseKey(hKey)
        '* Close the key.
        Exit Function

' hKey may still be 0 if the open failed; the close is attempted anyway and its result ignored.
GetKeyError:
        '* Cleanup after an error has occurred.
        KeyVal = vbNullString
        '* Set return val to empty string.
        GetKeyValue = False
        '* Return failure.
        rc = RegCloseKey(hKey)
        '* Close the key.

    End Function

    ''' <summary>
    ''' Deletes only the named value, not the key. Returns False if the key cannot be opened for
    ''' writing or the value is missing.
    ''' </summary>
    Public Function DeleteKeyValue(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyRef As String) As Boolean
        Dim rc As Integer
        Dim hKey As Integer

        rc = RegOpenKeyEx(KeyRoot, KeyName, 0, KEY_SET_VALUE, hKey)
        If rc <> ERROR_SUCCESS Then GoTo Errorhandler
        rc = RegDeleteValue(hKey, SubKeyRef)

        If rc <> ERROR_SUCCESS Then GoTo Errorhandler

        DeleteKeyValue = True
        rc = RegCloseKey(hKey)

        Exit Function


Errorhandler:

        DeleteKeyValue = False
        rc = RegCloseKey(hKey)

    End Function

    ''' <summary>
    ''' Creates the key if it is missing. When SubKeyRef is "&lt;CREATE&gt;" only the key is made
    ''' and no value is written.
    ''' </summary>
    Public Function SetKeyValue(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyRef As String, ByVal KeyVal As String) As Boolean
        '* Creates the Key "KeyRoot\KeyName\SubKeyRef", and pops KeyVal into place.
        Dim rc As Integer
        Dim hKey As Integer
        Dim cKeyValLen As Integer
        Dim lKeyValType As Integer

        rc = RegCreateKeyEx(KeyRoot, KeyName, 0, 0, 0, KEY_CREATE_SUB_KEY Or KEY_SET_VALUE, 0, hKey, 0)
        '* Create/Open key.
        '* Handle errors.
        If rc <> ERROR_SUCCESS Then GoTo SetKeyError

        If SubKeyRef <> "<CREATE>" Then
            ' KeyVal is ByVal, so the caller's string does not get this trailing null char.
            KeyVal = KeyVal & vbNullChar
            '* Null-terminate the string
            cKeyValLen = Len(KeyVal)
            '* Measure length AFTER the terminating null char has been added
            lKeyValType = REG_SZ
            '* Set the Key Value Type
            rc = RegSetValueEx(hKey, SubKeyRef, 0, lKeyValType, KeyVal, cKeyValLen)
            '* Handle errors
            If rc <> ERROR_SUCCESS Then GoTo SetKeyError
        End If

        SetKeyValue = True
        '* Return success
        rc = RegCloseKey(hKey)
        '* Close Key
        Exit Function


SetKeyError:
        '* Cleanup after an error has occured.
        SetKeyValue = False
        '* Return failure
        rc = RegCloseKey(hKey)

    End Function

    ''' <summary>
    ''' Same as SetKeyValue, but stores KeyVal as a 4-byte REG_DWORD.
    ''' </summary>
    Public Function SetKeyValueLong(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyRef As String, ByRef KeyVal As Integer) As Boolean
        '* Creates the Key "KeyRoot\KeyName\SubKeyRef", and pops KeyVal into place.
        Dim rc As Integer
        Dim hKey As Integer
        Dim cKeyValLen As Integer
        Dim lKeyValType As Integer

        rc = RegCreateKeyEx(KeyRoot, KeyName, 0, 0, 0, KEY_CREATE_SUB_KEY Or KEY_SET_VALUE, 0, hKey, 0)
        '* Create/Open key.
        '* Handle errors.
        If rc <> ERROR_SUCCESS Then GoTo SetKeyError

        If SubKeyRef <> "<CREATE>" Then
            cKeyValLen = 4
            '* Size of a DWORD value
            lKeyValType = REG_DWORD
            '* Set the Key Value Type
            rc = RegSetValueExLong(hKey, SubKeyRef, 0, lKeyValType, KeyVal, cKeyValLen)
            '* Handle errors
            If rc <> ERROR_SUCCESS Then GoTo SetKeyError
        End If

        SetKeyValueLong = True
        '* Return success
        rc = RegCloseKey(hKey)
        '* Close Key
        Exit Function


SetKeyError:
        '* Cleanup after an error has occured.
        SetKeyValueLong = False
        '* Return failure
        rc = RegCloseKey(hKey)

    End Function

    ''' <summary>
    ''' Removes a key and everything below it. Errors are not reported. Children go first because
    ''' RegDeleteKey cannot remove a key that still has subkeys.
    ''' </summary>
    Public Sub DeleteKey(ByVal KeyRoot As Integer, ByVal KeyName As String)
        Dim rc As Integer
        Dim hKey As Integer
        Dim i As Short

        '* Remove trailing slash, if it exists.
        If Right(KeyName, 1) = "\" Then KeyName = Left(KeyName, Len(KeyName) - 1)
        '* Delete all the subkeys under the unwanted key.
        Call DeleteSubkeys(KeyRoot, KeyName)

        ' Splits off the leaf: "Software\App\Old" gives parent "Software\App" and leaf "Old".
        i = InStrRev(KeyName, "\")

        ' No backslash means the key sits directly under the root, so it is deleted against the
        ' root handle.
        If i = 0 Then
            rc = RegDeleteKey(KeyRoot, KeyName)
        Else
            '* Obtain the handle for the parent of the key to be deleted.
            rc = RegOpenKeyEx(KeyRoot, Left(KeyName, i - 1), 0, KEY_ALL_ACCESS, hKey)
            If rc = ERROR_SUCCESS Then
                '* Perform the deletion.
                rc = RegDeleteKey(hKey, Mid(KeyName, i + 1))
                '* Close the parent's key handle.
                rc = RegCloseKey(hKey)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Depth-first delete of all descendants of KeyName; the key itself is kept.
    ''' </summary>
    Private Sub DeleteSubkeys(ByVal KeyRoot As Integer, ByVal KeyName As String)
        Dim rc As Integer
        Dim hKey As Integer
        Dim i As Integer
        Dim tmp As String
        Dim Subkeys As Collection
        Dim cchName As Integer
        Dim lpName As String

        rc = RegOpenKeyEx(KeyRoot, KeyName, 0, KEY_ALL_ACCESS, hKey)

        If rc = ERROR_SUCCESS Then
            '* Enumerate the Subkeys, and call DeleteSubkeys recursively,
            '* saving the subkey in a temp string.
            Subkeys = New Collection
            ' All names are collected before any are deleted, because deleting while enumerating
            ' would shift the indexes and skip keys.
            Do
                ' The buffer is rebuilt each pass because the previous call wrote into it.
                cchName = 256
                lpName = Space(cchName)
                rc = RegEnumKey(hKey, i, lpName, cchName)

                ' Any nonzero code ends the list, including running out of items.
                If rc <> ERROR_SUCCESS Then Exit Do

                i = i + 1

                ' The name ends at the first null char the API wrote.
                tmp = Left(lpName, InStr(lpName, vbNullChar) - 1)
                Call Subkeys.Add(tmp)
            Loop

            ' i is reused here; Collection indexes start at 1.
            For i = 1 To Subkeys.Count
                ' Recursing first empties the child, so the RegDeleteKey below can remove it.
                Call DeleteSubkeys(KeyRoot, KeyName & "\" & Subkeys.Item(i))
                rc = RegDeleteKey(hKey, CStr(Subkeys.Item(i)))
            Next i

            rc = RegCloseKey(hKey)
        End If

    End Sub

    Public Function CreateKey(ByVal hKey As Integer, ByVal KeyName As String) As Boolean
        Dim tmp As Integer
        Dim hNewKey As Integer

        If RegCreateKeyEx(hKey, KeyName, 0, 0, 0, 0, 0, hNewKey, tmp) = ERROR_SUCCESS Then
            CreateKey = (tmp = REG_OPENED_EXISTING_KEY)
            RegCloseKey(hNewKey)
        Else
            ' Failure raises error 1001 instead of returning a value.
            Err.Raise(1001, , "Unable to create the registry key")
        End If

    End Function
End Module
