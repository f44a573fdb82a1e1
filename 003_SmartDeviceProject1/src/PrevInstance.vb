Imports System.Reflection

Public Class PrevInstance

    Private Declare Function CreateMutex Lib "coredll.dll" Alias "CreateMutexW" ( _
    ByVal lpMutexAttributes As IntPtr, _
    ByVal InitialOwner As Boolean, _
    ByVal MutexName As String) As Int32

    Private Const ERROR_ALREADY_EXISTS As Int32 = 183

    Public Shared Function IsInstanceRunning() As Boolean
        Try
            'Obtain a unique valid for mutex name.
            Dim AssemblyName As String = Assembly.GetExecutingAssembly().GetName().Name
            ' The mutex is named after the assembly, so every copy of this program asks for the
            ' same mutex.
            Dim MutexHandle As Int32 = CreateMutex(IntPtr.Zero, True, AssemblyName)

            'Check the return code of the API.
            '  - If 0, we have encountered an error.
            '  - If ERROR_ALREADY_EXISTS, there is another instance running.

            If MutexHandle <> 0 Then
                ' The error that the runtime kept from CreateMutex itself, which a later call
                ' cannot overwrite.
                If (System.Runtime.InteropServices.Marshal.GetLastWin32Error() = ERROR_ALREADY_EXISTS) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any failure counts as no other instance, so the app still starts.
            Return False
        End Try
    End Function
 
End Class
