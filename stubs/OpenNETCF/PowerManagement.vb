' Stand-in for OpenNETCF.WindowsCE.PowerManagement: this machine does not sleep, so Suspend only
' says that the device was asked to.
Namespace OpenNETCF.WindowsCE

    Public Class PowerManagement
        Public Shared Sub Suspend()
            Console.Error.WriteLine("suspend requested")
        End Sub
    End Class

End Namespace
