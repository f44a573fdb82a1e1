Imports System.Runtime.InteropServices

''' <summary>
''' The extended power status that GetSystemPowerStatusEx2 fills. Module1 declares that call but
''' never makes it, so no field is read.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Class SYSTEM_POWER_STATUS_EX2
End Class
