' Stand-in for OpenNETCF.Net.Network. The file server can't be had here, so a folder stands for
' it: the DEVICE_SHARES setting names a folder holding <host>/<share>/, and a mapping is a
' symbolic link \network\<local name> (/network/<local name>) to that share.
Imports System.IO

Namespace OpenNETCF.Net

    Public Class Network
        Private Const NetworkFolder As String = "/network/"

        Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal link As String) As Integer
        Private Declare Function unlink Lib "libc" (ByVal path As String) As Integer

        ''' <summary>
        ''' Fails as the device does, with ": 53" (network path not found), when the host or share
        ''' is not there.
        ''' </summary>
        Public Shared Sub MapDrive(ByVal hwnd As IntPtr, ByVal shareName As String, ByVal localName As String, ByVal userName As String, ByVal password As String)
            Dim part() As String = shareName.TrimStart("\"c).Split("\"c)
            Dim shares As String = Environment.GetEnvironmentVariable("DEVICE_SHARES")
            If part.Length <> 2 OrElse shares = "" OrElse Not Directory.Exists(Path.Combine(shares, part(0), part(1))) Then
                Throw New IOException("Unable to map " & shareName & ": 53")
            End If
            Directory.CreateDirectory(NetworkFolder)
            Disconnect(localName, True)
            If symlink(Path.GetFullPath(Path.Combine(shares, part(0), part(1))), NetworkFolder & localName) <> 0 Then
                Throw New IOException("Unable to map " & shareName & " as " & localName)
            End If
        End Sub

        Public Shared Sub Disconnect(ByVal localName As String, ByVal force As Boolean)
            unlink(NetworkFolder & localName)
        End Sub
    End Class

End Namespace
