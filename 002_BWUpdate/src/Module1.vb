''' <summary>
''' Runs an endless polling loop that mirrors device power and Wi-Fi readings into registry values
''' every 1.5 seconds. Each pass first reads an override flag from the settings key. When that flag
''' is 1 and the driver's multipledtim parameter is nonzero, it launches an external program. It
''' then writes the AC line status and battery percentage, followed by a signal level for the
''' associated wireless access point. The module fields are overwritten on every pass.
''' </summary>
Module Module1
    Private readingsKey As Microsoft.Win32.RegistryKey
    Private settingsKey As Microsoft.Win32.RegistryKey

    Private Declare Function GetSystemPowerStatusEx Lib "coredll" Alias "GetSystemPowerStatusEx" (ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As UInt32
    Private Declare Function GetSystemPowerStatusEx2 Lib "coredll" Alias "GetSystemPowerStatusEx2" (ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX2, ByVal dwLen As UInt32, ByVal fUpdate As Boolean) As UInt32
    ''' <summary>
    ''' Reset from the registry on every pass. Any read failure, such as a missing key, sets it to
    ''' 0, so only a stored value of exactly 1 takes the override branch.
    ''' </summary>
    Private PowerFlag As Integer = 0
    Private multipleDtim As Integer
    Private program As String = "\windows\wifi.exe"

    Sub Main()
        ' A zero-size form is shown and hidden at once, and the loop never touches it again.
        Dim hiddenForm As New Form
        hiddenForm.Height = 0
        hiddenForm.Width = 0
        hiddenForm.Show()
        hiddenForm.Hide()


        Do
            ' The pause comes before any work, so the first readings appear about 1.5 seconds
            ' after start.
            System.Threading.Thread.Sleep(1500)
            Try
                settingsKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\norvora\wifi\")
                ' A missing key makes OpenSubKey return Nothing, and the GetValue call then
                ' throws, which the Catch turns into 0. A missing value converts to 0 through
                ' CInt.
                PowerFlag = CInt(settingsKey.GetValue("PowerOverride"))
                settingsKey.Close()
            Catch ex As Exception
                PowerFlag = 0
            End Try
            If PowerFlag = 1 Then
                ' A missing driver key counts as multipledtim 0.
                Try
                    settingsKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\GSPI86861\Parms")
                    multipleDtim = CInt(settingsKey.GetValue("multipledtim"))
                    settingsKey.Close()
                Catch ex As Exception
                    multipleDtim = 0
                End Try

                ' Any nonzero value counts, including negative ones.
                If Not multipleDtim = 0 Then
                    ' Using only disposes the returned Process object and does not wait for the
                    ' program to exit. The program can therefore be started again on the next pass
                    ' while the flag and value persist.
                    Using Process.Start(program, "0 0")
                    End Using
                End If
            End If


            ' One Try covers the power query, all registry writes and the interface scan. Any
            ' exception silently abandons the rest of the pass, and the loop continues.
            Try
                Dim sps As New SYSTEM_POWER_STATUS_EX

                ' A return of 1 means success, and only then are the battery values written.
                ' CreateSubKey opens the key, or creates it if it is absent.
                If GetSystemPowerStatusEx(sps, False) = 1 Then
                    readingsKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\battery")
                    readingsKey.SetValue("oncharge", sps.ACLineStatus)
                    readingsKey.SetValue("chargelevel", sps.BatteryLifePercent)
                    readingsKey.Close()
                End If

                Dim networks() As OpenNETCF.Net.NetworkInformation.NetworkInterface = OpenNETCF.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                Dim wnic As OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface = Nothing

                For Each net As OpenNETCF.Net.NetworkInformation.NetworkInterface In networks
                    If TypeOf net Is OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface Then
                        wnic = CType(net, OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface)

                        Dim ap_name As String = wnic.AssociatedAccessPoint
                        For Each ap As OpenNETCF.Net.NetworkInformation.AccessPoint In wnic.NearbyAccessPoints
                            Dim wifisignallevel As Integer
                            ' Entries are matched by name only. If several nearby entries share
                            ' the associated name, each one is written in turn and the last one
                            ' wins.
                            If ap.Name = ap_name Then

                                ' The enumerated strength maps to 20-point steps, so VeryGood
                                ' stores 80 and NoSignal stores 0.
                                Select Case ap.SignalStrength.Strength
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.Excellent
                                        wifisignallevel = 100
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.VeryGood
                                        wifisignallevel = 80
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.Good
                                        wifisignallevel = 60
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.Low
                                        wifisignallevel = 40
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.VeryLow

                                        wifisignallevel = 20
                                    Case OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal

                                        wifisignallevel = 0

                                End Select

                                readingsKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\wifi")
                                readingsKey.SetValue("wifisignallevel", wifisignallevel)
                                readingsKey.Close()
                            End If
                        Next
                    End If
                Next
            Catch
            End Try
        Loop
    End Sub
    Private Sub KeepAliveTimerHandler4(ByVal state As Object)
    End Sub
End Module
