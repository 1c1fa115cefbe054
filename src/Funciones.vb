' Wraps native coredll.dll calls for two jobs: triggering a soft reset of the device through a
' kernel I/O control code, and reading and writing registry values. SystemReset builds the control
' code with CTL_CODE and hands it to KernelIoControl with no buffers. The public Registry helpers
' convert integers and strings to and from byte arrays and route every read or write through the
' private GetValue and SetValue. Those two open a key, call the native function and close the
' handle. SetValue only opens an existing key, so CreateKey must run first when the key may be
' absent.
Imports System.Runtime.InteropServices

Public Class SystemReset

    Public Const FILE_DEVICE_HAL As Integer = &H101
    Public Const FILE_DEVICE_CONSOLE As Integer = &H102
    Public Const FILE_DEVICE_PSL As Integer = &H103
    Public Const METHOD_BUFFERED As Integer = &H0
    Public Const METHOD_IN_DIRECT As Integer = &H1
    Public Const METHOD_OUT_DIRECT As Integer = &H2
    Public Const METHOD_NEITHER As Integer = &H3
    Public Const FILE_ANY_ACCESS As Integer = &H0
    Public Const FILE_READ_ACCESS As Integer = &H1
    Public Const FILE_WRITE_ACCESS As Integer = &H2


    ''' <summary>
    ''' Native entry point; the ByRef count receives how many bytes were written to the output
    ''' buffer.
    ''' </summary>
    <DllImport("Coredll.dll")> _
    Public Shared Function KernelIoControl(ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf As IntPtr, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer
    End Function

    ''' <summary>
    ''' Packs four fields into one code: device type from bit 16 up, access in bits 14 and 15,
    ''' function from bit 2 up, and method in the low two bits. For example, &amp;H101 with function
    ''' 15, method 0 and access 0 gives &amp;H01010000 Or &amp;H3C, which is &amp;H0101003C.
    ''' </summary>
    Public Shared Function CTL_CODE(ByVal DeviceType As Integer, ByVal func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        Return ((DeviceType << 16) Or (Access << 14) Or (func << 2) Or Method)
    End Function

    Public Shared Sub HazSoftReset()
        Dim lpBytesReturned As Integer = 0
        Dim SoftReset As Integer = CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS)
        ' No buffers are passed, so both sizes are zero, and the returned status is not checked.
        KernelIoControl(SoftReset, System.IntPtr.Zero, 0, System.IntPtr.Zero, 0, lpBytesReturned)
    End Sub

End Class

Public Class Registry

    ''' <summary>
    ''' The enum value is passed directly as the hKey argument of the native calls.
    ''' </summary>
    Public Enum RootKey As Integer
        ClassesRoot = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
    End Enum

    Public Const REG_DWORD As Integer = 4
    Public Const REG_SZ As Integer = 1
    Public Const KEY_ALL_ACCESS As Integer = &H3F

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the subkey, or opens it if present, with full access, then closes the handle at
    ''' once. The native result code is returned, and zero means success; the disposition output is
    ''' not used.
    ''' </summary>
    Public Shared Function CreateKey(ByVal rootKey As RootKey, ByVal keyName As String) As Long

        Dim handleToKey As Integer
        Dim lDisposition As Integer = 0

        CreateKey = WinApi.RegCreateKeyEx(rootKey,
         keyName,
         0,
         Nothing,
         0,
         KEY_ALL_ACCESS,
         0,
         handleToKey,
         lDisposition
         )
        WinApi.RegCloseKey(handleToKey)
    End Function

    Public Shared Function GetString(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As String

        Dim value As String = ""
        Try

            ' GetValue returns Nothing when the key cannot be opened or the value reports a size
            ' of zero.
            Dim dataString As Byte() = GetValue(rootKey, keyName, valueName)
            If dataString IsNot Nothing Then
                ' Registry text is UTF-16, so the bytes are decoded as Unicode, less the terminating null.
                value = System.Text.Encoding.Unicode.GetString(dataString, 0, dataString.Length).TrimEnd(ChrW(0))
            End If
        Catch
        End Try
        Return value
    End Function

    Public Shared Function SetInt(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String, ByVal valor As Integer) As Integer

        Dim dataInt As Byte() = Nothing
        Try
            ' GetBytes yields four bytes in machine byte order, which are stored as a REG_DWORD.
            dataInt = BitConverter.GetBytes(valor)
            SetInt = SetValue(rootKey, keyName, valueName, dataInt, REG_DWORD)
        Catch
        End Try
    End Function

    Public Shared Function GetInt(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As Integer

        Dim value As Integer = 0
        Try

            Dim dataInt As Byte() = GetValue(rootKey, keyName, valueName)
            If dataInt IsNot Nothing Then
                ' Reads the first four bytes; on a little-endian device the stored bytes 05 00 00
                ' 00 give 5. A value shorter than four bytes makes ToInt32 throw, and the Catch
                ' leaves the result at 0.
                value = BitConverter.ToInt32(dataInt, 0)
            End If
        Catch
        End Try
        Return value
    End Function

    Private Shared Function SetValue(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String, ByVal data As Byte(), ByVal dataType As Integer) As Long
        Dim handleToOpenKey As Integer = 0

        Dim lResult As Long

        Try

            ' Opens without creating, so a missing key gives a nonzero result, which skips the
            ' write and is returned unchanged.
            lResult = WinApi.RegOpenKeyEx(rootKey, keyName, 0, KEY_ALL_ACCESS, handleToOpenKey)
            If lResult = 0 Then
                Dim datasize As Integer = data.GetLength(0)
                ' An empty array writes nothing, and the successful open result of zero is
                ' returned.
                If datasize <> 0 Then
                    lResult = WinApi.RegSetValueEx(handleToOpenKey, valueName, 0, dataType, data, datasize)
                End If
            End If
        Finally
            WinApi.RegCloseKey(handleToOpenKey)
        End Try
        Return lResult
    End Function


    Private Shared Function GetValue(ByVal rootKey As RootKey, ByVal keyName As String, ByVal valueName As String) As Byte()
        Dim data As Byte() = Nothing
        Dim handleToOpenKey As Integer = 0
        Dim datasize As Integer
        Dim lpType As Integer
        Try

            ' If the key fails to open, data stays Nothing and the handle stays zero.
            If WinApi.RegOpenKeyEx(rootKey, keyName, 0, 0, handleToOpenKey) = 0 Then

                datasize = 0

                ' This first call passes no buffer, so it only reports the value's byte size in
                ' datasize.
                WinApi.RegQueryValueEx(handleToOpenKey, valueName, 0, lpType, Nothing, datasize)

                If datasize <> 0 Then
                    ' The array is sized to exactly the reported byte count, and the second query
                    ' fills it.
                    data = New Byte(datasize - 1) {}
                    WinApi.RegQueryValueEx(handleToOpenKey, valueName, 0, lpType, data, datasize)
                End If
            End If
        Finally
            ' A zero handle means the open failed, so there is nothing to close.
            If handleToOpenKey <> 0 Then
                WinApi.RegCloseKey(handleToOpenKey)
            End If
        End Try

        Return data
    End Function

    ''' <summary>
    ''' Handles are passed as Integer, and each function returns a native status code, where zero
    ''' means success.
    ''' </summary>
    Public Class WinApi

        <DllImport("coredll.dll")>
        Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
        End Function

        <DllImport("coredll.dll")>
        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer
        End Function

        <DllImport("coredll.dll")> _
        Public Shared Function RegQueryValueEx(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Byte(), ByRef lpcbData As Integer) As Integer
        End Function

        <DllImport("coredll.dll")>
        Public Shared Function RegSetValueEx(ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByVal lpType As Integer, ByVal lpData As Byte(), ByVal lpcbData As Integer) As Integer
        End Function

        <DllImport("coredll.dll")>
        Public Shared Function RegCreateKeyEx(ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
        End Function

    End Class
End Class
