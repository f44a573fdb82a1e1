' Stand-in for OpenNETCF.Net.NetworkInformation. The wireless radio is a device, so a plain text
' radio file stands for it: its path is the DEVICE_RADIO setting, and it is read again on every
' call. No radio file means no wireless adapter. Lines:
'   adapter <name>
'   associated <ssid>
'   ap <channel> <decibels> <AuthMode> <PrivacyMode> <ssid>
Imports System.Collections.Generic
Imports System.IO
Imports System.Net

Namespace OpenNETCF.Net.NetworkInformation

    Public Enum StrengthType
        NoSignal
        VeryLow
        Low
        Good
        VeryGood
        Excellent
    End Enum

    Public Enum AuthMode
        Open
        [Shared]
        Unknown
        WPA
        WPApsk
        WPAnone
        WPA2
        WPA2psk
        WPAnopreauth
    End Enum

    Public Enum PrivacyMode
        Disabled
        Enabled
        UnknownEncryption
        Wpa
        WpaPsk
        Wpa2
        Wpa2Psk
    End Enum

    Public Class SignalStrength
        Public ReadOnly Decibels As Integer

        Public Sub New(ByVal decibels As Integer)
            Me.Decibels = decibels
        End Sub

        ''' <summary>
        ''' Ten decibels a class: -50 dB and above is Excellent, below -90 dB there is no signal.
        ''' </summary>
        Public ReadOnly Property Strength() As StrengthType
            Get
                If Decibels >= -50 Then Return StrengthType.Excellent
                If Decibels >= -60 Then Return StrengthType.VeryGood
                If Decibels >= -70 Then Return StrengthType.Good
                If Decibels >= -80 Then Return StrengthType.Low
                If Decibels >= -90 Then Return StrengthType.VeryLow
                Return StrengthType.NoSignal
            End Get
        End Property
    End Class

    Public Class AccessPoint
        Public Name As String
        Public Channel As Integer
        Public SignalStrength As SignalStrength
        Public AuthenticationMode As AuthMode
        Public Privacy As PrivacyMode
    End Class

    Public Class NetworkInterface
        Public ReadOnly Name As String

        Protected Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' The radio file's adapter, or none when there is no radio file.
        ''' </summary>
        Public Shared Function GetAllNetworkInterfaces() As NetworkInterface()
            For Each line As String In RadioLines()
                If line.StartsWith("adapter ") Then
                    Return New NetworkInterface() {New WirelessZeroConfigNetworkInterface(line.Substring(8).Trim())}
                End If
            Next
            Return New NetworkInterface() {}
        End Function

        Friend Shared Function RadioLines() As String()
            Dim path As String = Environment.GetEnvironmentVariable("DEVICE_RADIO")
            If path = "" OrElse Not File.Exists(path) Then Return New String() {}
            Return File.ReadAllLines(path)
        End Function
    End Class

    Public Class WirelessZeroConfigNetworkInterface
        Inherits NetworkInterface

        ' The address each adapter took at its last Rebind.
        Private Shared bound As New Dictionary(Of String, IPAddress)

        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' Gives the address stored at this adapter's last Rebind. Rebind runs only on first use,
        ''' and the cache is Shared and keyed by name, so a later registry change shows only after
        ''' Rebind is called. OpenNETCF's property reports the adapter's current address instead.
        ''' </summary>
        Public ReadOnly Property CurrentIpAddress() As IPAddress
            Get
                If Not bound.ContainsKey(Name) Then Rebind()
                Return bound(Name)
            End Get
        End Property

        ''' <summary>
        ''' Takes the IPAddress of Comm\[name]\Parms\TCPIP in the device registry again.
        ''' </summary>
        Public Sub Rebind()
            ' Only the registry value is read again, and Any is kept when the key or value is
            ' missing or cannot be parsed. OpenNETCF's Rebind asks the driver to rebind the
            ' adapter, which nothing here does.
            Dim address As IPAddress = IPAddress.Any
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\" & Name & "\Parms\TCPIP")
            If key IsNot Nothing Then
                For Each valueName As String In key.GetValueNames()
                    If String.Compare(valueName, "IPAddress", True) = 0 Then
                        IPAddress.TryParse(CStr(key.GetValue(valueName)).TrimEnd(Chr(0)), address)
                    End If
                Next
                key.Close()
            End If
            bound(Name) = address
        End Sub

        Public ReadOnly Property AssociatedAccessPoint() As String
            Get
                For Each line As String In RadioLines()
                    If line.StartsWith("associated ") Then Return line.Substring(11).Trim()
                Next
                Return ""
            End Get
        End Property

        Public ReadOnly Property NearbyAccessPoints() As List(Of AccessPoint)
            Get
                Dim points As New List(Of AccessPoint)
                For Each line As String In RadioLines()
                    Dim part() As String = line.Split(New Char() {" "c}, 6, StringSplitOptions.RemoveEmptyEntries)
                    If part.Length = 6 AndAlso part(0) = "ap" Then
                        Dim point As New AccessPoint
                        point.Channel = CInt(part(1))
                        point.SignalStrength = New SignalStrength(CInt(part(2)))
                        point.AuthenticationMode = CType([Enum].Parse(GetType(AuthMode), part(3), True), AuthMode)
                        point.Privacy = CType([Enum].Parse(GetType(PrivacyMode), part(4), True), PrivacyMode)
                        point.Name = part(5)
                        points.Add(point)
                    End If
                Next
                Return points
            End Get
        End Property
    End Class

    Public Class PingReply
        Public ReadOnly Status As System.Net.NetworkInformation.IPStatus

        Friend Sub New(ByVal status As System.Net.NetworkInformation.IPStatus)
            Me.Status = status
        End Sub
    End Class

    ''' <summary>
    ''' Hands on to the framework's ping.
    ''' </summary>
    Public Class Ping
        Public Function Send(ByVal address As String, ByVal timeout As Integer) As PingReply
            Using sender As New System.Net.NetworkInformation.Ping()
                Return New PingReply(sender.Send(address, timeout).Status)
            End Using
        End Function
    End Class

End Namespace
