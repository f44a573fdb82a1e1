' Wraps the Windows CE registry API in Coredll.dll through P/Invoke, plus one network-disconnect
' call. Keys travel as raw Integer handles: OpenKey or CreateKey yields a handle, the QueryValue
' and SetValue functions read or write named values under it, and CloseKey releases it. The shared
' Const type codes tie writes to reads, since each query checks the stored type before converting
' bytes. Most failures surface as message boxes and False or default returns rather than
' exceptions, so callers must check return values themselves.
Imports System.Runtime.InteropServices

Module Module1
    Public Class Registry

#Region "P/invoke Wrappers"
        Private Declare Function RegOpenKeyExW Lib "Coredll.dll" ( _
                        ByVal hKey As Integer, _
                        ByVal lpSubKey As String, _
                        ByVal ulOptions As Integer, _
                        ByVal samDesired As Integer, _
                        ByRef phkResult As Integer) As Integer

        Private Declare Function RegCreateKeyExW Lib "Coredll.dll" ( _
                        ByVal hKey As Integer, _
                        ByVal lpSubKey As String, _
                        ByVal lpReserved As Integer, _
                        ByVal lpClass As String, _
                        ByVal dwOptions As Integer, _
                        ByVal samDesired As Integer, _
                        ByRef lpSecurityAttributes As Integer, _
                        ByRef phkResult As Integer, _
                        ByRef lpdwDisposition As Integer) As Integer

        Private Declare Function RegQueryValueExW Lib "Coredll.dll" ( _
                        ByVal hKey As Integer, _
                        ByVal lpValueName As String, _
                        ByVal lpReserved As Integer, _
                        ByRef lpType As Integer, _
                        ByVal lpData() As Byte, _
                        ByRef lpcbData As Integer) As Integer

        Private Declare Function RegSetValueExW Lib "Coredll.dll" ( _
                        ByVal hKey As Integer, _
                        ByVal lpValueName As String, _
                        ByVal lpReserved As Integer, _
                        ByVal lpType As Integer, _
                        ByVal lpData() As Byte, _
                        ByVal lpcbData As Integer) As Integer

        Private Declare Function WNetCancelConnection2 Lib "Coredll.dll" ( _
                         ByVal lpName As String, _
                         ByVal dwFlags As Integer, _
                         ByVal fForce As Boolean) As Integer

        Private Declare Function RegCloseKey Lib "Coredll.dll" ( _
            ByVal hKey As Integer) As Integer

#End Region

#Region "Registry Enums and Constants"
        ''' <summary>
        ''' Registry value type codes, passed as lpType when writing and compared with the type
        ''' RegQueryValueExW reports when reading.
        ''' </summary>
        Const REG_SZ = 1 ' unicode nul terminated string
        Const REG_EXPAND_SZ = 2 ' unicode nul terminated string
        Const REG_BINARY = 3 ' Free form binary
        Const REG_DWORD = 4 ' 32-bit number

        ''' <summary>
        ''' The predefined root handles have the high bit set, so CInt stores them as negative
        ''' Integers, such as -2147483648 for HKEY_CLASSES_ROOT.
        ''' </summary>
        Public Enum RootKey As Integer
            HKEY_CLASSES_ROOT = CInt(&H80000000)
            HKEY_CURRENT_USER = CInt(&H80000001)
            HKEY_LOCAL_MACHINE = CInt(&H80000002)
            HKEY_USERS = CInt(&H80000003)
        End Enum

        ''' <summary>
        ''' Mirrors the values RegCreateKeyExW writes to lpdwDisposition, so the raw Integer can be
        ''' assigned straight to this type.
        ''' </summary>
        Enum KeyDisposition As Integer
            REG_CREATED_NEW_KEY = 1
            REG_OPENED_EXISTING_KEY = 2
        End Enum

#End Region
        Public Shared Function DisConnect(ByVal host As String) As Integer
            ' Passes flags 0 and fForce True and returns the API's result code unchanged, with no
            ' message box on failure.
            DisConnect = WNetCancelConnection2(host, 0, True)
        End Function

        Public Shared Function OpenKey(ByVal RootKey As RootKey, ByVal SubKey As String) As Integer
            Dim Result As Integer = 0

            Dim ErrCode As Integer = 0
            Try
                ' Only the handle reaches the caller; if the call throws, Result keeps its initial
                ' 0.
                ErrCode = RegOpenKeyExW(RootKey, SubKey, 0, 0, Result)
            Catch e As Exception
                MsgBox("Exception opening key: " & e.Message)
            End Try
            Return Result
        End Function

        Public Shared Function CreateKey(ByVal RootKey As RootKey, _
                            ByVal SubKey As String, _
                            ByVal KeyClass As String, _
                            ByRef Disposition As KeyDisposition) As Integer
            Dim Result As Integer = 0
            Dim lpdwDisposition As Integer = 0
            Dim lpSecurityAttributes As Integer = 0

            Dim ErrCode As Integer = 0
            Try
                ErrCode = RegCreateKeyExW(RootKey, SubKey, 0, KeyClass, 0, 0, lpSecurityAttributes, Result, lpdwDisposition)
            Catch e As Exception
                MsgBox("Exception creating key: " & e.Message)
            End Try

            ' Disposition is written only on success, so on failure the caller's variable keeps
            ' whatever it held before.
            If (ErrCode <> 0) Then
                MsgBox("Failed to create key: " & ErrCode.ToString)
            Else
                'Return the disposition of the key
                Disposition = lpdwDisposition
            End If

            ' The handle is returned even after a failure message, so callers must treat 0 as no
            ' key.
            CreateKey = Result

        End Function

        Public Shared Function QueryValueInteger(ByVal hKey As Integer, ByVal ValueName As String) As Integer

            Dim nDataType As Integer = 0
            Dim nDataLen As Integer = 0
            Dim lpByte() As Byte = Nothing

            ' The first call passes no buffer, so it only reports the value's type and byte length
            ' into nDataType and nDataLen.
            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            ' ReDim takes an upper bound, so the buffer has nDataLen + 1 bytes; a 4-byte DWORD
            ' gets a 5-byte array.
            ReDim lpByte(nDataLen)

            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            ' Any other type, or a missing value, gives 0, so a stored 0 cannot be told apart from
            ' no value.
            If (nDataType = REG_DWORD) Then
                ' Reads the first four bytes in the platform's byte order, matching how
                ' SetValueInteger writes them with BitConverter.
                Return System.BitConverter.ToInt32(lpByte, 0)
            End If
            Return 0

        End Function

        Public Shared Function QueryValueBinary(ByVal hKey As Integer, ByVal ValueName As String) As Byte()

            Dim nDataType As Integer = 0
            Dim nDataLen As Integer = 0
            Dim lpByte() As Byte = Nothing

            ' For a missing value nDataLen stays 0, so the ReDim below makes an empty array with
            ' upper bound -1.
            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            ' The buffer holds exactly the nDataLen bytes stored.
            ReDim lpByte(nDataLen - 1)

            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            ' Any other type gives Nothing.
            If (nDataType = REG_BINARY) Then
                Return lpByte
            End If
            Return Nothing

        End Function

        Public Shared Function QueryValueString(ByVal hKey As Integer, ByVal ValueName As String) As String

            Dim nDataType As Integer = 0
            Dim nDataLen As Integer = 0
            Dim lpByte() As Byte = Nothing

            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            ReDim lpByte(nDataLen)

            RegQueryValueExW(hKey, ValueName, 0, nDataType, lpByte, nDataLen)

            If (nDataType = REG_SZ) Or (nDataType = REG_EXPAND_SZ) Then
                ' Decodes exactly the reported byte count as UTF-16, two bytes per character,
                ' ignoring the spare slot ReDim added.
                Return System.Text.Encoding.Unicode.GetString(lpByte, 0, nDataLen)
            End If
            ' Other types or a missing value give an empty string, not Nothing.
            Return ""

        End Function

        Public Shared Function SetValueInteger(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value As Integer) As Boolean
            ' GetBytes yields four bytes in the platform's byte order; on little-endian hardware 1
            ' becomes 01 00 00 00.
            Dim lpByte() As Byte = BitConverter.GetBytes(Value)
            Dim ErrCode As Integer = 0

            Try
                ' The length is taken from the array, so the stored size is always 4 bytes for
                ' REG_DWORD.
                ErrCode = RegSetValueExW(hKey, ValueName, 0, REG_DWORD, lpByte, lpByte.GetLength(0))
                If (ErrCode <> 0) Then
                    MsgBox("Failed to set value: " & ErrCode.ToString)
                    Return False
                End If
            Catch e As Exception
                MsgBox("Exception setting value: " & e.Message)
                Return False
            End Try
            Return True

        End Function

        Public Shared Function SetValueString(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value As String) As Boolean

            Dim lpByte(System.Text.Encoding.Unicode.GetByteCount(Value) + 1) As Byte 'This includes the null character at the end
            Dim ErrCode As Integer = 0

            lpByte = System.Text.Encoding.Unicode.GetBytes(Value)
            If lpByte.Length > 0 Then lpByte(lpByte.GetUpperBound(0)) = 0
            Try
                ' Written as REG_SZ, and the byte count is the length of the array GetBytes
                ' returned.
                ErrCode = RegSetValueExW(hKey, ValueName, 0, REG_SZ, lpByte, lpByte.GetLength(0))
                If (ErrCode <> 0) Then
                    MsgBox("Failed to set value: " & ErrCode.ToString)
                    Return False
                End If
            Catch e As Exception
                MsgBox("Exception setting value: " & e.Message)
                Return False
            End Try
            Return True

        End Function

        Public Shared Function SetValueBinary(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value() As Byte) As Boolean
            Dim ErrCode As Integer
            Try
                ' If Value is Nothing, GetLength throws, and the Catch below shows a message and
                ' returns False.
                ErrCode = RegSetValueExW(hKey, ValueName, 0, REG_BINARY, Value, Value.GetLength(0))
                If (ErrCode <> 0) Then
                    MsgBox("Failed to set value key: " & ErrCode.ToString)
                    Return False
                End If
            Catch e As Exception
                MsgBox("Exception setting value: " & e.Message)
                Return False
            End Try
            Return True
        End Function

        Public Shared Function CloseKey(ByRef hKey As Integer) As Boolean

            ' On failure the handle is left unchanged, so the caller still holds it and can try
            ' again.
            Dim ErrCode As Integer = RegCloseKey(hKey)
            If ErrCode <> 0 Then
                Return False
            Else
                ' Zeroing the caller's ByRef variable keeps it from still holding the closed
                ' handle.
                hKey = 0
                Return True
            End If

        End Function

        Public Shared Function RootNameToValue(ByVal KeyName As String) As RootKey
            ' Compares against each enum member's name, case-sensitively, so only text such as
            ' "HKEY_LOCAL_MACHINE" matches; any other input falls through and returns the enum
            ' default 0, which is none of the roots.
            If KeyName.Equals(RootKey.HKEY_LOCAL_MACHINE.ToString) Then
                Return RootKey.HKEY_LOCAL_MACHINE
            ElseIf KeyName.Equals(RootKey.HKEY_CLASSES_ROOT.ToString) Then
                Return RootKey.HKEY_CLASSES_ROOT
            ElseIf KeyName.Equals(RootKey.HKEY_CURRENT_USER.ToString) Then
                Return RootKey.HKEY_CURRENT_USER
            ElseIf KeyName.Equals(RootKey.HKEY_USERS.ToString) Then
                Return RootKey.HKEY_USERS
            End If
        End Function

    End Class

End Module
