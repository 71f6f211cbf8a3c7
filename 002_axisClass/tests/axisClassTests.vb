' Runs inside a network namespace with only loopback (see README), so no interface has a camera.
Public Class axisClassTests
    ''' <summary>
    ''' Assumed to be reported by no scan in the loopback-only namespace, so every per-camera call
    ''' below meets a camera the instance does not know.
    ''' </summary>
    Private Const unknownMac As String = "00-40-8C-12-34-56"

    Private Shared Function NewFolder() As String
        ' Formatting the Guid with "N" gives 32 hex digits and no dashes, so each call makes a new
        ' empty folder and no test sees another test's config.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function Started(configFolder As String) As axisClass.axisClass
        Dim cams As New axisClass.axisClass()
        ' The ffmpeg folder is new and empty, and the test expects initiateClass to report this as
        ' "ffmpegError1:0" while still returning an instance that later calls can use.
        Assert.Equal("ffmpegError1:0", cams.initiateClass(NewFolder(), configFolder))
        Return cams
    End Function

    <Fact>
    Public Sub InitiateClassCreatesTheConfigWithItsTwoLines()
        Dim folder As String = NewFolder()
        Started(folder)
        ' On an empty config folder the file is created with exactly these two lines, in this
        ' order.
        Assert.Equal({"workingInterface:;", "dhcpServer:0;"}, File.ReadAllLines(Path.Combine(folder, "config.cfg")))
    End Sub

    <Fact>
    Public Sub InitiateClassKeepsAnExistingConfigAndScanRewritesIt()
        Dim folder As String = NewFolder()
        Dim config As String = Path.Combine(folder, "config.cfg")
        ' A config that already exists holds a cam entry and a dhcpServer value of -1, so the test
        ' can see what initiateClass keeps and what it drops.
        File.WriteAllText(config, "workingInterface:;" & vbCrLf & "dhcpServer:-1;" & vbCrLf & "cam:1|00408C123456|10.0.0.9|root|x|1;" & vbCrLf)
        Dim cams = Started(folder)
        Assert.DoesNotContain("cam:", File.ReadAllText(config))
        ' Emptying the file shows that scan writes the config again, starting with the interface
        ' line, while returning "0".
        File.WriteAllText(config, "")
        Assert.Equal("0", cams.scan())
        Assert.StartsWith("workingInterface:;", File.ReadAllText(config))
    End Sub

    <Fact>
    Public Sub HasCamsIsFalseWithoutALicensedDevice()
        Dim folder As String = NewFolder()
        ' The licence file exists and holds valid Base64, so the only thing hasCams can lack here
        ' is a matching device.
        File.WriteAllText(Path.Combine(folder, "video.lic"), Convert.ToBase64String(New Byte(31) {}))
        Assert.False(Started(NewFolder()).hasCams(folder))
    End Sub

    <Fact>
    Public Sub PerCameraCallsRefuseACameraThatNoScanFound()
        Dim cams = Started(NewFolder())
        Assert.False(cams.addCam(1, unknownMac))
        Assert.False(cams.removeCam(unknownMac))
        Assert.Equal("error", cams.getTime(unknownMac))
        Assert.False(cams.setTime(unknownMac, "2026-01-20T18:37:45"))
        Assert.False(cams.addTextOverlay(unknownMac, "gate"))
        Assert.False(cams.addTextOverlay(unknownMac, "42"))
        Assert.False(cams.removeAllTextOverlays(unknownMac))
        Assert.False(cams.reboot(unknownMac))
        Assert.False(cams.setResolution(unknownMac, 1920, 1080))
        Assert.Equal("error", cams.getResolution(unknownMac))
        Assert.Equal("error", cams.getSupportedResolutions(unknownMac))
        Assert.False(cams.setFrameRate(unknownMac, 25))
        Assert.Equal("error", cams.getFrameRate(unknownMac))
        Assert.False(cams.setCompression(unknownMac, 30))
        Assert.Equal("error", cams.getCompression(unknownMac))
        Assert.False(cams.initializePass(unknownMac))
        Assert.False(cams.factoryReset(unknownMac))
        Assert.False(cams.isRecording(unknownMac))
        ' stopRecord and stopAllRecordings answer True with no known camera, unlike the other
        ' per-camera calls.
        Assert.True(cams.stopRecord(unknownMac))
        Assert.False(cams.startRecord(unknownMac, NewFolder()))
        Assert.True(cams.stopAllRecordings())
    End Sub

    <Fact>
    Public Sub ModeChecksRefuseBadModesAndGoodModesStillNeedACamera()
        Dim cams = Started(NewFolder())
        ' Each mode gives False, whether it fails the mode check or passes it and then finds no
        ' camera.
        For Each mode As UShort In {0, 1, 2, 3}
            Assert.False(cams.setIRcut(unknownMac, mode))
            Assert.False(cams.setWDR(unknownMac, mode))
        Next
        For Each rotation As UShort In {0, 45, 90}
            Assert.False(cams.setRotation(unknownMac, rotation))
        Next
    End Sub

    <Fact>
    Public Sub ClassWideCallsAnswerAsTheCodeSays()
        Dim cams As New axisClass.axisClass()
        ' Before initiateClass, setInterface answers "error". After initiateClass, the same call
        ' answers "0".
        Assert.Equal("error", cams.setInterface(unknownMac))
        cams = Started(NewFolder())
        Assert.True(cams.setTimeout(500))
        ' whereAmI is expected to return the process's current directory.
        Assert.Equal(Directory.GetCurrentDirectory(), cams.whereAmI())
        Assert.Equal("", cams.listOnlineCams())
        Assert.Equal("", cams.intermittenScan())
        Assert.Equal("0", cams.setInterface(unknownMac))
        cams.terminateClass()
    End Sub
End Class
