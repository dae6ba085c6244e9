''' <summary>
''' Turns the running platform and version numbers into a readable Windows name. IPCListen calls
''' GetOSVersion but does not keep its result, and InitHidingEngine has no body.
''' </summary>
Module Main

    Public Sub IPCListen()
        GetOSVersion()
    End Sub
    Public Sub InitHidingEngine()
    End Sub

    Private Function GetOSVersion() As String
        ' This stays "Unknown" for any platform or version not matched below, so NT 6.2 also
        ' returns "Unknown".
        Dim strOS As String = "Unknown"
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                strOS = "Windows 3.1"
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0 : strOS = "Windows 95"
                    Case 10
                        ' Only the low 16 bits of the build number are compared, so build 2222
                        ' reports the Second Edition.
                        If (Environment.OSVersion.Version.Build And &HFFFF) = 2222 Then
                            strOS = "Windows 98 Second Edition"
                        Else
                            strOS = "Windows 98"
                        End If
                    Case 90 : strOS = "Windows ME"
                End Select
            Case PlatformID.Win32NT
                ' Majors 5 and 6 also need the minor number, so 5.3 or 6.2 keep "Unknown".
                Select Case Environment.OSVersion.Version.Major
                    Case 3 : strOS = "Windows NT 3.51"
                    Case 4 : strOS = "Windows NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0 : strOS = "Win2000"
                            Case 1 : strOS = "WinXP"
                            Case 2 : strOS = "Win2003"
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0 : strOS = "WinVista"
                            Case 1 : strOS = "Win7"
                        End Select
                End Select
            Case PlatformID.WinCE
                strOS = "Windows CE"
            Case PlatformID.Unix
                strOS = "Unix"
        End Select

        Return strOS
    End Function


End Module
