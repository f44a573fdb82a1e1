' Reboots the device by sending KernelIoControl a HAL control code packed by CTL_CODE, and
' suspends it through OpenNETCF's PowerManagement.
Imports System.Runtime.InteropServices
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Net
Module Module2

    Private Const FILE_DEVICE_HAL As Integer = &H101
    Private Const METHOD_BUFFERED As Integer = 0
    Private Const FILE_ANY_ACCESS As Integer = 0

    Private Declare Function KernelIoControl Lib "CoreDll.dll" ( _
        ByVal dwIoControlCode As Integer, _
        ByVal lpInBuf As IntPtr, _
        ByVal nInBufSize As Integer, _
        ByVal lpOutBuf As IntPtr, _
        ByVal nOutBufSize As Integer, _
        ByRef lpBytesReturned As Integer) As Integer

    Private Function CTL_CODE(ByVal DeviceType As Integer, _
        ByVal [Func] As Integer, _
        ByVal Method As Integer, _
        ByVal Access As Integer) As Integer
        ' Packs the fields into one code; with DeviceType &H101 and Func 15 it is &H1010000 Or
        ' &H3C = &H101003C.
        Return DeviceType << 16 Or Access << 14 Or [Func] << 2 Or Method
    End Function

    Public Function ReBootCE() As Integer
        Dim byReturned As Integer = 0
        Dim controlCode As Integer = CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS)
        ' No buffers are passed, and the result of KernelIoControl is returned unchanged.
        Return KernelIoControl(controlCode, IntPtr.Zero, 0, IntPtr.Zero, 0, byReturned)
    End Function

    Public Sub Suspend()
        PowerManagement.Suspend()
    End Sub
End Module
