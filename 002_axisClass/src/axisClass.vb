' Discovers network cameras on the machine's active Ethernet and Wi-Fi interfaces, tracks which of
' them have been added, configures them over HTTP and records their streams with one ffmpeg
' process per camera. hasCams has to succeed before anything else can find cameras, because it
' fills listOfAuthorizedCams, and both SSDP discovery and config loading keep only MACs on that
' list. initiateClass then sets the ffmpeg and config paths and calls scan. scan rebuilds
' newCamList (added cams, loaded from the config file), unknownCamList (discovered but not added)
' and workingInterfaceGlobal, then writes the config back. Each per-camera public call takes a MAC
' string, resolves it through getCam and reaches the camera through sendRequest. startRecord, the
' ffmpeg event handlers, stopRecord and isRecording share the isRecordingList flags and the
' recordProcesses slots, both indexed by camera id.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Management
Imports System.Threading
Imports System.Security.Cryptography

Public Class axisClass

    'global variables
    Dim globalPassword As String = "CAMERA_PASSWORD"
    ''' <summary>
    ''' Bounds camera ids for recording. isRecordingList gets 100 entries (indexes 0 to 99), while
    ''' the VB array declaration of recordProcesses with this value gives 101 slots (0 to 100).
    ''' startRecord rejects ids outside 0 to 99.
    ''' </summary>
    Dim camListMax As Integer = 100

    ''' <summary>
    ''' One flag per camera id. dataRecieved sets it from ffmpeg's stderr lines and ffmpegExited
    ''' clears it. startRecord, stopRecord and isRecording read it.
    ''' </summary>
    Dim isRecordingList As Boolean() = Enumerable.Repeat(False, camListMax).ToArray
    ''' <summary>
    ''' Timeout in milliseconds, applied to every WebRequest that sendRequest builds. setTimeout can
    ''' change it.
    ''' </summary>
    Dim timeout As Integer = 1200
    ''' <summary>
    ''' Holds the ffmpeg process per camera id. A slot keeps its process object after the process
    ''' exits, so startRecord can check HasExited before deciding whether to start a replacement.
    ''' </summary>
    Dim recordProcesses(camListMax) As myProcess
    ''' <summary>
    ''' Replaced by setFfmpegLocation with an absolute path only when ffmpeg.exe is found there;
    ''' otherwise this bare name stays in use.
    ''' </summary>
    Dim ffmpegLocation As String = "ffmpeg.exe"
    ''' <summary>
    ''' Replaced by setConfigLocation with an absolute path. writeConfig, getConfig and
    ''' getConfigCams all read or write the file named here.
    ''' </summary>
    Dim configLocation As String = "config.cfg"
    ''' <summary>
    ''' The interface whose subnet decides which discovered cams go into unknownCamList. It is
    ''' persisted by writeConfig so the choice survives a restart.
    ''' </summary>
    Dim workingInterfaceGlobal As NetworkInterface = Nothing
    ''' <summary>
    ''' Interfaces on which at least one authorized cam answered discovery. The list is kept
    ''' index-aligned with allCamsAnywhere.
    ''' </summary>
    Dim allPossibleInterfaces As List(Of NetworkInterface) = Nothing
    ''' <summary>
    ''' Cams that have been added, with their assigned id and credentials. This is the only cam list
    ''' written to the config file.
    ''' </summary>
    Dim newCamList As New List(Of configEntry)
    ''' <summary>
    ''' Cams seen on the working interface's subnet that are not in newCamList. They carry id -1
    ''' until addCam moves them over.
    ''' </summary>
    Dim unknownCamList As New List(Of configEntry)
    ''' <summary>
    ''' Written to the config file as-is; nothing in this class sets it to anything other than 0.
    ''' </summary>
    Dim dhcpServer As Integer = 0
    ''' <summary>
    ''' One discovery result list per entry of allPossibleInterfaces, in the same order, so an
    ''' interface's position also indexes its cams here.
    ''' </summary>
    Dim allCamsAnywhere As New List(Of List(Of configEntry))
    ''' <summary>
    ''' Set by setInterface so that the next initiateInterfaceLists keeps the chosen
    ''' workingInterfaceGlobal instead of clearing it. The flag is consumed and reset on that run.
    ''' </summary>
    Dim interfaceIsBeingSet As Boolean = False
    ''' <summary>
    ''' MAC strings taken from the decrypted licence. They are compared against
    ''' PhysicalAddress.ToString output, so entries must be uppercase hex digits without separators
    ''' to match.
    ''' </summary>
    Dim listOfAuthorizedCams As New List(Of String)

    'config idea
    'workingInterface:ID|MAC|IP;\r\n
    'dhcpServer:-1;\r\n
    'cam:ID|MAC|IP|userName|password;\r\n

    Private Structure configEntry
        ''' <summary>
        ''' ToString of these member names doubles as the line key in the config file, for example
        ''' "dhcpServer:" and "cam:".
        ''' </summary>
        Enum configEnum
            workingInterface
            dhcpServer
            cam
        End Enum
        ''' <summary>
        ''' Selects which fields getString emits and which config line the entry belongs to.
        ''' </summary>
        Public configProperty As configEnum
        ''' <summary>
        ''' Callers use -2 for "not found" and -1 for "known but not added or not parsed". Only
        ''' values from 0 upward identify an added cam and its recording slot.
        ''' </summary>
        Public id As Integer
        Public mac As PhysicalAddress
        Public ip As IPAddress
        Public userName As String
        Public password As String
        ''' <summary>
        ''' Discovery sets this to 1. It is stored and reloaded as a number but not otherwise
        ''' interpreted in this class.
        ''' </summary>
        Public isOnline As Integer

        ''' <summary>
        ''' Formats the entry with the same pipe separators that writeConfig uses. A cam yields six
        ''' fields, a working interface three, and anything else just the id.
        ''' </summary>
        Public Function getString() As String
            Select Case configProperty
                Case configEnum.cam
                    Return id.ToString & "|" & mac.ToString & "|" & ip.ToString & "|" & userName & "|" & password & "|" & isOnline.ToString
                Case configEnum.workingInterface
                    Return id.ToString & "|" & mac.ToString & "|" & ip.ToString
                Case Else
                    Return id.ToString
            End Select
        End Function

        ''' <summary>
        ''' Overwrites every field in place, except that isOnline changes only when isOnline_ is 0
        ''' or more. With the default -1, the entry keeps its previous isOnline, which is 0 for a
        ''' freshly declared structure.
        ''' </summary>
        Public Sub newEntry(config_Property As configEnum, Optional id_ As Integer = 0, Optional mac_ As PhysicalAddress = Nothing, Optional ip_ As IPAddress = Nothing, Optional userName_ As String = Nothing, Optional password_ As String = Nothing, Optional isOnline_ As Integer = -1)
            configProperty = config_Property
            id = id_
            mac = mac_
            ip = ip_
            userName = userName_
            password = password_
            ' This guard lets callers pass -1 to re-initialise the other fields without losing the
            ' online state.
            If isOnline_ > -1 Then
                isOnline = isOnline_
            End If
        End Sub


    End Structure

    ''' <summary>
    ''' Rebuilds the whole file from memory on each call, in this order: the working interface line,
    ''' the dhcpServer line, then one cam line per newCamList entry. A cam line looks like
    ''' "cam:3|&lt;MAC&gt;|&lt;IP&gt;|root|&lt;password&gt;|1;". Returns False only when opening or
    ''' writing the file throws.
    ''' </summary>
    Private Function writeConfig() As Boolean
        Dim config As String = "workingInterface:"
        If workingInterfaceGlobal Is Nothing Then
            config &= ";" & vbCrLf
        Else
            ' Stores the interface Id, MAC and address. getConfig later reads back only the MAC
            ' and the address.
            config &= workingInterfaceGlobal.Id.ToString & "|" & workingInterfaceGlobal.GetPhysicalAddress.ToString & "|" & getInterfaceIp(workingInterfaceGlobal).ToString & ";" & vbCrLf
        End If
        config &= "dhcpServer:" & dhcpServer.ToString & ";" & vbCrLf
        For Each item In newCamList
            config &= "cam:" & item.id.ToString & "|" & item.mac.ToString & "|" & item.ip.ToString & "|" & item.userName & "|" & item.password & "|" & item.isOnline.ToString & ";" & vbCrLf
        Next
        Try
            ' Passing False for append truncates the file, so cams removed from newCamList also
            ' disappear from disk.
            Dim txtWriter As New StreamWriter(configLocation, False)
            txtWriter.Write(config)
            txtWriter.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the first occurrence of the setting name and parses up to the next semicolon. The
    ''' returned id encodes the outcome: -2 if the file could not be read, -1 if it was read but the
    ''' value did not parse, 0 for a parsed working interface, or the parsed integer itself for
    ''' dhcpServer.
    ''' </summary>
    Private Function getConfig(setting As configEntry.configEnum) As configEntry
        Dim retValue As New configEntry
        ' The -2 survives only if reading the file throws; once the file is read, the entry is
        ' reset to -1 before parsing.
        retValue.newEntry(setting, -2) 'used to check if setting was found

        Try
            Dim txtReader As New StreamReader(configLocation)
            Dim config As String = txtReader.ReadToEnd
            txtReader.Close()

            ' The +1 steps over the colon after the key. For "dhcpServer:-1;" this points at "-1".
            Dim indexOfSetting As Integer = config.IndexOf(setting.ToString) + setting.ToString.Length + 1
            Dim endOfSettingLine As Integer = config.IndexOf(";", indexOfSetting)
            retValue.newEntry(setting, -1)

            Try
                If setting = configEntry.configEnum.workingInterface Then
                    ' For "workingInterface:<Id>|<MAC>|<IP>;" the first index lands just after the
                    ' first bar (start of the MAC) and the second just after the second bar (start
                    ' of the IP).
                    Dim indexOfBarBefore As Integer = config.IndexOf("|", indexOfSetting) + 1
                    Dim indexOfBarAfter As Integer = config.IndexOf("|", indexOfBarBefore + 1) + 1

                    If indexOfBarBefore >= 0 And indexOfBarAfter >= 0 Then 'check if indexes valid
                        ' The MAC is the text between the two bars without the trailing bar, and
                        ' the IP is the text from the second bar up to the semicolon. Both are
                        ' parsed, and a parse exception leaves id at -1.
                        retValue.newEntry(setting, 0, PhysicalAddress.Parse(config.Substring(indexOfBarBefore, indexOfBarAfter - indexOfBarBefore - 1)), IPAddress.Parse(config.Substring(indexOfBarAfter, endOfSettingLine - indexOfBarAfter)))
                    End If

                Else
                    ' For dhcpServer the number itself becomes the id, so "dhcpServer:5;" returns
                    ' id 5. The stored default of -1 is indistinguishable from an unparsed value.
                    retValue.newEntry(setting, CInt(config.Substring(indexOfSetting, endOfSettingLine - indexOfSetting)))
                End If
            Catch ex As Exception
                'return default value
            End Try
        Catch ex As Exception
            'return default value
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Reads every "cam:" line of the config file and rebuilds a configEntry from its six
    ''' pipe-separated fields. A cam is kept only when its stored MAC string is in
    ''' listOfAuthorizedCams, so an empty licence list loads no cams. A malformed line ends the
    ''' scan, and the cams parsed before it are still returned.
    ''' </summary>
    Private Function getConfigCams() As List(Of configEntry) 'added cams whose MAC the licence lists
        Dim retList As New List(Of configEntry)
        Try
            For Each line In File.ReadAllLines(configLocation)
                If line.StartsWith("cam:") Then
                    ' For "cam:3|<MAC>|<IP>|root|<pw>|1;", removing the prefix and the trailing
                    ' semicolon and splitting on bars gives id, MAC, IP, user, password and
                    ' isOnline at indexes 0 to 5.
                    Dim fields As String() = line.Substring(4).TrimEnd(";"c).Split("|"c)
                    If listOfAuthorizedCams.Contains(fields(1)) Then
                        Dim cam As New configEntry
                        cam.newEntry(configEntry.configEnum.cam, CInt(fields(0)), PhysicalAddress.Parse(fields(1)), IPAddress.Parse(fields(2)), fields(3), fields(4), CInt(fields(5)))
                        retList.Add(cam)
                    End If
                End If
            Next
        Catch ex As Exception
            'return the cams read so far
        End Try
        Return retList
    End Function

    ''' <summary>
    ''' Returns the IPv4Mask of the first unicast address that is not IPv6 link-local, so the result
    ''' depends on the order of the interface's address collection. Returns Nothing when no such
    ''' address exists.
    ''' </summary>
    Private Function getInterfaceMask(nic As NetworkInterface) As IPAddress
        Dim uniCollection As UnicastIPAddressInformationCollection = nic.GetIPProperties.UnicastAddresses
        For Each uniItem In uniCollection
            If Not uniItem.Address.IsIPv6LinkLocal Then
                Return uniItem.IPv4Mask
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same selection as getInterfaceMask, so the address and mask returned for one
    ''' interface belong to the same unicast entry.
    ''' </summary>
    Private Function getInterfaceIp(nic As NetworkInterface) As IPAddress
        Dim uniCollection As UnicastIPAddressInformationCollection = nic.GetIPProperties.UnicastAddresses
        For Each uniItem In uniCollection
            If Not uniItem.Address.IsIPv6LinkLocal Then
                Return uniItem.Address
            End If
        Next
        Return Nothing
    End Function

    Private Function ipToIntArray(ip As String) As Byte()
        Dim token1 As Integer = ip.IndexOf(".", 0)
        Dim token2 As Integer = ip.IndexOf(".", token1 + 1)
        Dim token3 As Integer = ip.IndexOf(".", token2 + 1)

        Return {Int(ip.Substring(0, token1)), Int(ip.Substring(token1 + 1, token2 - token1)), Int(ip.Substring(token2 + 1, token3 - token2)), Int(ip.Substring(token3 + 1, ip.Length - token3 - 1))}
    End Function

    ''' <summary>
    ''' Compares exactly four positions, so both arrays must hold at least four bytes.
    ''' </summary>
    Private Function compareIntArray(arrayx As Byte(), arrayy As Byte()) As Boolean
        For i As Integer = 0 To 3
            If Not (arrayx(i) = arrayy(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    'arrayy not required for negations
    Private Function bitwiseIntArray(operation As Integer, arrayx As Byte(), Optional arrayy As Byte() = Nothing) As Byte()
        'bitwise and = 0, bitwise or = 1, bitwise negation = 2
        Dim retArray As Byte() = New Byte(3) {}
        ' Operation 0 is AND, 1 is OR and 2 is NOT, which ignores arrayy. Any other code leaves
        ' the result as four zero bytes.
        For i As Integer = 0 To 3
            Select Case operation
                Case 0
                    retArray(i) = arrayx(i) And arrayy(i)
                Case 1
                    retArray(i) = arrayx(i) Or arrayy(i)
                Case 2
                    retArray(i) = Not arrayx(i)
            End Select

        Next
        Return retArray
    End Function

    Private Function isIpInRange(testIP As String, IP As String, mask As String) As Boolean
        Dim Int_testIP = ipToIntArray(testIP)
        Dim Int_IP = ipToIntArray(IP)
        Dim Int_mask = ipToIntArray(mask)

        Dim lowerBoundary As Byte() = bitwiseIntArray(0, Int_IP, Int_mask)
        Dim upperBoundary As Byte() = bitwiseIntArray(1, lowerBoundary, bitwiseIntArray(2, Int_mask)) 'upperBoundary = lowerBoundary + Not(Int_mask)
        Dim cLowerBoundary As Byte() = bitwiseIntArray(0, Int_testIP, Int_mask)
        Dim cUpperBoundary As Byte() = bitwiseIntArray(1, cLowerBoundary, bitwiseIntArray(2, Int_mask))


        ' The broadcast is derived from the network address with the same mask, so the second
        ' comparison agrees with the first whenever the first holds.
        If (compareIntArray(lowerBoundary, cLowerBoundary)) And compareIntArray(upperBoundary, cUpperBoundary) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Copies into unknownCamList each cam of one interface's discovery list that lies in
    ''' workingInterfaceGlobal's subnet and is not already added (containsWithin reports id -2).
    ''' workingInterfaceGlobal must be set before the call. The returned string is always empty, so
    ''' appending it adds nothing to the status code.
    ''' </summary>
    Private Function initiateCamLists(listIndex As Integer) As String
        Dim retStr As String = ""

        For Each item In allCamsAnywhere(listIndex)
            If isIpInRange(item.ip.ToString, getInterfaceIp(workingInterfaceGlobal).ToString, getInterfaceMask(workingInterfaceGlobal).ToString) And containsWithin(newCamList, item).id = -2 Then
                unknownCamList.Add(item)
            End If
        Next
        Return retStr
    End Function

    ''' <summary>
    ''' Resets all cam lists, reloads added cams from the config file and reruns discovery, then
    ''' picks the working interface. The status string is "0" when no interface has cams and "1"
    ''' when the single one is taken automatically. It is "2{...}" when the saved interface is still
    ''' present, with its MAC listed first and the others after colons. It is "3{...}" when several
    ''' exist and none matches the config, in which case the caller must choose one through
    ''' setInterface.
    ''' </summary>
    Private Function initiateInterfaceLists() As String
        Dim retStr As String = ""

        newCamList.Clear()
        newCamList.AddRange(getConfigCams())
        unknownCamList.Clear()
        allCamsAnywhere.Clear()
        ' After setInterface the chosen interface is kept. Because it is no longer Nothing, the
        ' "3{...}" branch below is skipped even if the config match fails.
        If interfaceIsBeingSet Then
            interfaceIsBeingSet = False
        Else
            workingInterfaceGlobal = Nothing
        End If

        allPossibleInterfaces = scanAllInterfaces()

        ' A single candidate is taken without consulting the config, and its cams are in
        ' allCamsAnywhere at index 0.
        If allPossibleInterfaces.Count = 1 Then 'Only one interface detected
            workingInterfaceGlobal = allPossibleInterfaces.Item(0)

            retStr &= "1"

            retStr &= initiateCamLists(0)

        ElseIf allPossibleInterfaces.Count > 1 Then 'Multiple interfaces detected
            Dim configWorkingInterface As configEntry = getConfig(configEntry.configEnum.workingInterface)
            Dim index As Integer = 0

            ' index counts loop positions so initiateCamLists reads the allCamsAnywhere list that
            ' belongs to the matched interface.
            For Each interfaceItem In allPossibleInterfaces 'test if last working interface is still possible
                ' A negative id means the config file was unreadable or its interface line did not
                ' parse, so no MAC comparison is attempted.
                If Not configWorkingInterface.id < 0 Then
                    If configWorkingInterface.mac.Equals(interfaceItem.GetPhysicalAddress) Then
                        workingInterfaceGlobal = interfaceItem

                        retStr &= "2"
                        retStr &= "{" & interfaceItem.GetPhysicalAddress.ToString & ":"

                        For Each interfaceItem2 In allPossibleInterfaces
                            If Not interfaceItem2.GetPhysicalAddress.ToString = interfaceItem.GetPhysicalAddress.ToString Then
                                retStr &= interfaceItem2.GetPhysicalAddress.ToString & ":"
                            End If
                        Next
                        ' Drops the colon left after the last listed MAC. There is always at least
                        ' the working interface's MAC, so the string never ends in "{" here.
                        retStr = retStr.Remove(retStr.Length - 1, 1)
                        retStr &= "}"

                        retStr &= initiateCamLists(index)

                        Exit For
                    End If
                End If
                index += 1
            Next

            ' Reached with Nothing only when no candidate's MAC equals the saved one. No cams are
            ' copied into unknownCamList in this case.
            If workingInterfaceGlobal Is Nothing Then 'no working interface recognized from config
                retStr &= "3{"
                For Each interfaceItem In allPossibleInterfaces
                    retStr &= interfaceItem.GetPhysicalAddress.ToString & ":"
                Next
                ' Removes the trailing colon. The candidate list has more than one entry in this
                ' branch, so at least one MAC was appended.
                retStr = retStr.Remove(retStr.Length - 1, 1)
                retStr &= "}"
            End If

        Else 'no interfaces
            retStr &= "0"
        End If

        Return retStr
    End Function

    ''' <summary>
    ''' Returns the status code of initiateInterfaceLists and then persists the possibly changed
    ''' working interface and the reloaded cam list. Discovery sleeps 5 seconds per up Ethernet or
    ''' Wi-Fi interface and can wait longer for replies, so this call blocks for several seconds.
    ''' </summary>
    Public Function scan() As String
        Dim retStr As String = ""
        retStr &= initiateInterfaceLists()
        writeConfig()
        Return retStr
    End Function

    ''' <summary>
    ''' Reruns discovery on the working interface only. Each added cam that answers again is passed
    ''' back through addCam with its freshly seen IP, which replaces its entry and reruns password
    ''' initialisation. Cams that are not yet added are ignored here. Returns the added-cam listing.
    ''' </summary>
    Public Function intermittenScan() As String 'scan and add missing cams
        Dim newCams As List(Of configEntry) = newCamScan(workingInterfaceGlobal)
        ' Iterates over a copy because addCam removes and re-adds entries in newCamList, which
        ' would break enumeration of that list.
        Dim oldCams As New List(Of configEntry)
        For Each item In newCamList
            oldCams.Add(item)
        Next
        For Each camOld In oldCams
            For Each camNew In newCams
                If camNew.mac.ToString = camOld.mac.ToString Then
                    addCam(camOld.id, camOld.mac.ToString, camNew.ip.ToString)
                End If
            Next
        Next

        Return listAddedCams()
    End Function

    ''' <summary>
    ''' Both arguments are directories: setFfmpegLocation and setConfigLocation append the file
    ''' names. Empty strings and the defaults fall back to the current directory. Failures are
    ''' reported as "ffmpegError1:" and "configError1:" prefixes before the scan status, so a
    ''' missing ffmpeg with a single interface yields "ffmpegError1:1".
    ''' </summary>
    Public Function initiateClass(Optional ffmpegLocation As String = "ffmpeg.exe", Optional configLocation As String = "config.cfg") As String
        Dim retStr As String = ""

        If ffmpegLocation = "" Then ffmpegLocation = "ffmpeg.exe"
        If configLocation = "" Then configLocation = "config.cfg"

        If Not setFfmpegLocation(ffmpegLocation) Then
            retStr &= "ffmpegError1:"
        End If
        If Not setConfigLocation(configLocation) Then
            retStr &= "configError1:"
        End If

        Return retStr & scan()
    End Function

    ''' <summary>
    ''' Looks up the MAC among the last scan's candidates. On a match it stops every recording,
    ''' saves the new interface to the config so the following scan's getConfig finds it, sets
    ''' interfaceIsBeingSet and rescans. An unknown MAC still rescans. "error" is returned only when
    ''' parsing the MAC or walking the list throws.
    ''' </summary>
    Public Function setInterface(mac As String) As String
        Dim retStr As String = "error"
        Try
            For Each nic In allPossibleInterfaces
                If nic.GetPhysicalAddress.ToString = PhysicalAddress.Parse(mac).ToString Then
                    ' Recordings are tied to cams on the old interface, so they are stopped before
                    ' the working interface changes.
                    stopAllRecordings()
                    workingInterfaceGlobal = nic
                    writeConfig()
                    interfaceIsBeingSet = True
                    Return scan()
                End If
            Next

            Return scan()
        Catch ex As Exception
            GoTo ret
        End Try
ret:
        Return retStr
    End Function

    ''' <summary>
    ''' Matches by MAC only. When nothing matches, it returns an entry with id -2 and the item's
    ''' configProperty, which callers test instead of a Boolean.
    ''' </summary>
    Private Function containsWithin(list As List(Of configEntry), item As configEntry) As configEntry
        For Each item2 In list
            If item2.mac.Equals(item.mac) Then Return item2
        Next
        Dim retEntry As New configEntry
        retEntry.newEntry(item.configProperty, -2)
        Return retEntry
    End Function

    ''' <summary>
    ''' Lets each ffmpeg quit through stopRecord first, then kills any tracked process that is still
    ''' running.
    ''' </summary>
    Public Sub terminateClass()
        stopAllRecordings()
        killKnownFfmpegs()
    End Sub

    ''' <summary>
    ''' Searches added cams first, then unknown ones, comparing against PhysicalAddress.ToString.
    ''' Callers must therefore pass uppercase hex digits without separators, since a dashed MAC
    ''' finds nothing. A miss yields id -2, which sendRequest turns into "error" without any network
    ''' traffic, while unknown cams (id -1) can still be reached.
    ''' </summary>
    Private Function getCam(mac As String) As configEntry
        For Each item In newCamList
            If item.mac.ToString = mac Then
                Return item
            End If
        Next
        For Each item2 In unknownCamList
            If item2.mac.ToString = mac Then
                Return item2
            End If
        Next
        Dim retCam As New configEntry

        retCam.newEntry(configEntry.configEnum.cam, -2)

        Return retCam
    End Function

    ''' <summary>
    ''' Moves an added cam back to unknownCamList with id -1, keeping its address and credentials,
    ''' and saves. It returns right after changing newCamList, so the For Each never resumes over
    ''' the modified list. Returns False when the MAC does not parse or is not added.
    ''' </summary>
    Public Function removeCam(mac As String) As Boolean
        Try
            For Each camItem In newCamList
                If camItem.mac.Equals(PhysicalAddress.Parse(mac)) Then
                    Dim unknownCam As configEntry

                    unknownCam.newEntry(configEntry.configEnum.cam, -1, camItem.mac, camItem.ip, camItem.userName, camItem.password, camItem.isOnline)
                    unknownCamList.Add(unknownCam)
                    newCamList.Remove(camItem)
                    writeConfig()
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' An unknown cam is added with the given id and root plus globalPassword, after which its
    ''' password, UTC time zone and manual time source are set. An already added cam has its entry
    ''' replaced with the new id, and the new IP if given. Each branch returns immediately after
    ''' editing a list, so enumeration does not continue. Returns False when the MAC is in neither
    ''' list.
    ''' </summary>
    Public Function addCam(id As UShort, macAddress As String, Optional ip As String = "") As Boolean
        Try
            For Each camItem In unknownCamList
                If camItem.mac.Equals(PhysicalAddress.Parse(macAddress)) Then 'move from unknownCamList and add
                    Dim addableCam As New configEntry

                    addableCam.newEntry(configEntry.configEnum.cam, id, camItem.mac, camItem.ip,
                                        "root", globalPassword, camItem.isOnline)
                    newCamList.Add(addableCam)
                    unknownCamList.Remove(camItem)
                    writeConfig()
                    ' And, not AndAlso, so all three camera requests are sent even when an earlier
                    ' one fails. The result is True only if all succeed.
                    Return initializePassword(addableCam) And setTimeZoneZ(macAddress) And setTimeSource(macAddress)
                End If
            Next

            For Each camItem In newCamList
                If camItem.mac.Equals(PhysicalAddress.Parse(macAddress)) Then
                    Dim addableCam As New configEntry
                    ' The ip argument is used only in this branch; cams coming from unknownCamList
                    ' keep the address discovery found.
                    If Not ip = "" Then
                        addableCam.newEntry(configEntry.configEnum.cam, id, camItem.mac, IPAddress.Parse(ip),
                                            "root", globalPassword, camItem.isOnline)
                    Else
                        addableCam.newEntry(configEntry.configEnum.cam, id, camItem.mac, camItem.ip,
                                            "root", globalPassword, camItem.isOnline)
                    End If
                    newCamList.Add(addableCam)
                    newCamList.Remove(camItem)
                    ' On failure the config is not written here, but initializePassword itself has
                    ' already saved the entry with cleared credentials.
                    If Not initializePassword(addableCam) Then Return False
                    writeConfig()
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try

        Return False
    End Function 'cam was not previously added

    ''' <summary>
    ''' The value is in milliseconds and applies to requests made from now on.
    ''' </summary>
    Public Function setTimeout(timeout As UShort) As Boolean
        Me.timeout = timeout
        Return True
    End Function

    ''' <summary>
    ''' Asks the camera for its date and time through the JSON time API and cuts the value out of
    ''' the reply text. Any exception, a failed request or a reply containing "error" yields
    ''' "error".
    ''' </summary>
    Public Function getTime(camMac As String) As String
        Try

            Dim tmpSt As String = sendRequest("time", getJson("getDateTimeInfo", Nothing, "1.0", "Client defined request ID"), getCam(camMac))

            ' The +12 skips the eight letters of dateTime plus a quote, colon, space and opening
            ' quote, so `"dateTime": "X"` yields X. This depends on exactly one space after the
            ' colon.
            Dim indx As Integer = tmpSt.IndexOf("dateTime") + 12
            Dim retValue As String = tmpSt.Substring(indx, tmpSt.IndexOf("""", indx) - indx)
            If tmpSt.Contains("error") Then
                Return "error"
            Else
                Return retValue
            End If

        Catch ex As Exception
            Return "error"
        End Try
    End Function

    'params = {{parameter, value}, ....}
    'e.g. { {"dateTime", "2015-01-20T18:37:45"}, {"", ""} }
    Private Function getJson(method As String, Optional params(,) As String = Nothing, Optional apiVersion As String = "1.0", Optional context As String = "Client defined request ID") As String
        ' Builds the request JSON by string concatenation. params Nothing omits the params key,
        ' and a first name of "" produces an empty params object. Otherwise every name/value row
        ' is emitted: {{"fontSize","50"},{"text","Gate"}} becomes "params": {"fontSize":
        ' 50,"text": "Gate"}.
        Dim jsonString As String = "{"

        jsonString &= """apiVersion"": """ & apiVersion & ""","
        jsonString &= """context"": """ & context & ""","
        jsonString &= """method"": """ & method & """"

        If params Is Nothing Then

        ElseIf params(0, 0) = "" Then
            jsonString &= ",""params"": {}"
        Else
            jsonString &= ",""params"": {"
            For i As Integer = 0 To params.GetUpperBound(0)

                jsonString &= """" & params(i, 0) & """" & ": "
                Try
                    ' Values that Convert.ToInt16 accepts are written bare as JSON numbers and all
                    ' others are quoted. "50" stays a number, while "40000" exceeds the Int16
                    ' range and is sent as a string.
                    Convert.ToInt16(params(i, 1))
                    jsonString &= params(i, 1)
                Catch ex As Exception
                    jsonString &= """" & params(i, 1) & """"
                End Try
                ' A comma goes after every row except the last, so the params object stays well
                ' formed.
                If params.GetUpperBound(0) > i Then jsonString &= ","
            Next
            jsonString &= "}"
        End If

        jsonString &= "}"
        Return jsonString
    End Function

    ''' <summary>
    ''' The dateTime text is placed in the JSON unchanged, so it must already be in the format the
    ''' camera expects. Success means the reply does not contain "error".
    ''' </summary>
    Public Function setTime(camMac As String, dateTime As String, Optional dst As Boolean = False) As Boolean
        Dim tmpSt As String = sendRequest("time", getJson("setDateTime", {{"dateTime", dateTime}}, "1.0", "Client defined request ID"), getCam(camMac))
        If tmpSt.Contains("error") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Called from addCam so that every newly added cam keeps UTC, matching the manual time source
    ''' set next.
    ''' </summary>
    Private Function setTimeZoneZ(camMac As String) As Boolean
        Dim tmpSt As String = sendRequest("time", getJson("setTimeZone", {{"timeZone", "Etc/UTC"}}, "1.0", "Client defined request ID"), getCam(camMac))
        If tmpSt.Contains("error") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the parameter CGI with a GET query string, and turns off the camera's automatic time
    ''' synchronisation.
    ''' </summary>
    Private Function setTimeSource(camMac As String) As Boolean
        Dim tmpSt As String = sendRequest("param", "?action=update&Time.SyncSource=None", getCam(camMac), "GET")
        If tmpSt.Contains("error") Then
            Return False
        End If
        Return True
    End Function

    Private Function sendRequest(cgi As String, jsonString As String, cam As configEntry, Optional method As String = "POST") As String
        If cam.id >= -1 Then
            Try
                Dim data As Byte() = Encoding.UTF8.GetBytes(jsonString)
                Dim retString As String = "error"
                Dim passwordCrendetial As New NetworkCredential(cam.userName, cam.password)

                If method = "POST" Then

                    Dim request As WebRequest = WebRequest.Create("http://" & cam.ip.ToString & "/axis-cgi/" & cgi & ".cgi")
                    If Not cam.userName = "anonymous" Then request.Credentials = passwordCrendetial
                    request.ContentLength = data.Length
                    request.ContentType = "application/json"
                    request.Method = "POST"
                    ' Uses the shared timeout field, 1200 ms unless setTimeout changed it.
                    request.Timeout = timeout

                    ' The body must be written and closed before GetResponse, which sends the
                    ' request and waits for the reply.
                    Using requestStream As Stream = request.GetRequestStream()
                        requestStream.Write(data, 0, data.Length)
                        requestStream.Close()

                        Using responseStream As Stream = request.GetResponse().GetResponseStream()
                            Using reader As StreamReader = New StreamReader(responseStream)
                                retString = reader.ReadToEnd
                            End Using
                        End Using
                    End Using

                    Return retString
                Else
                    Dim request As WebRequest = WebRequest.Create("http://" & cam.ip.ToString & "/axis-cgi/" & cgi & ".cgi" & jsonString)
                    If Not cam.userName = "anonymous" Then request.Credentials = passwordCrendetial
                    request.Method = "GET"
                    request.Timeout = timeout

                    Using responseStream As Stream = request.GetResponse().GetResponseStream()
                        Using reader As StreamReader = New StreamReader(responseStream)
                            retString = reader.ReadToEnd
                        End Using
                    End Using

                    Return retString
                End If
            Catch ex As Exception
                Return "error"
            End Try
        Else
            Return "error"
        End If
    End Function

    ''' <summary>
    ''' Adds a text overlay, preferring the dynamic overlay API when the camera reports that
    ''' property. Otherwise it falls back to the single legacy Image.I0.Text overlay, which only
    ''' knows top and bottom. Empty location and zero font size fall back to "bottomRight" and 50.
    ''' </summary>
    Public Function addTextOverlay(camMac As String, text As String, Optional location As String = "bottomRight", Optional fontSize As UShort = 50) As Boolean
        If location = "" Then location = "bottomRight"
        If fontSize = 0 Then fontSize = 50

        ' Purely numeric text is refused. getJson would emit such a value as a JSON number, for
        ' example "123" as 123, rather than as text.
        Try 'text must not be a number
            Convert.ToInt64(text)
            Return False
        Catch ex As Exception
        End Try

        If sendRequest("param", "?action=list&group=Properties.DynamicOverlay.DynamicOverlay", getCam(camMac), "GET").Contains("Properties.DynamicOverlay.DynamicOverlay=yes") Then
            ' fontSize passes through getJson as a bare number, and the fixed context "321" only
            ' labels the request.
            Dim answer As String = sendRequest("dynamicoverlay/dynamicoverlay", getJson("addText", {{"camera", "1"}, {"text", text}, {"position", location}, {"textColor", "white"}, {"fontSize", fontSize.ToString}, {"textBGColor", "black"}}, "1.0", "321"), getCam(camMac))
            If answer.Contains("error") Then
                Return False
            End If
            Return True
        Else
            ' The legacy parameters accept only top or bottom, so the four corner names collapse:
            ' bottomRight and bottomLeft become bottom, and topLeft and topRight become top.
            If (location = "bottomRight") Or (location = "bottomLeft") Then location = "bottom"
            If (location = "topLeft") Or (location = "topRight") Then location = "top"
            Dim answer As String = sendRequest("param", "?action=update&Image.I0.Text.TextEnabled=yes&Image.I0.Text.TextSize=large&Image.I0.Text.Color=white&Image.I0.Text.BGColor=transparent&Image.I0.Text.Position=" & location & "&Image.I0.Text.String=" & text, getCam(camMac), "GET")
            ' The legacy CGI may report failure with a capitalised "Error", so both spellings are
            ' checked.
            If answer.Contains("error") Or answer.Contains("Error") Then
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' On cameras with dynamic overlays, lists all overlays and sends a remove for each identity
    ''' found in the reply. The result of each individual remove is not checked. Older cameras just
    ''' have the legacy text overlay disabled.
    ''' </summary>
    Public Function removeAllTextOverlays(camMac As String) As Boolean
        If sendRequest("param", "?action=list&group=Properties.DynamicOverlay.DynamicOverlay", getCam(camMac), "GET").Contains("Properties.DynamicOverlay.DynamicOverlay=yes") Then
            Try
                Dim answer As String = sendRequest("dynamicoverlay/dynamicoverlay", getJson("list", {{"", ""}}, "1.0", "123"), getCam(camMac))
                If answer = "error" Then Return False
                Dim indx As Integer = answer.IndexOf("textOverlays")
                If indx = -1 Then Return False
                Dim subId As Integer = -1
                Dim index As Integer = -1
                ' For `"identity": 3,` the match position plus 11 is the digit and plus 12 is one
                ' past it. The substring below starts one character back and runs up to the next
                ' comma, giving "3".
                index = answer.IndexOf("identity", indx) + 12
                ' IndexOf returns -1 when no further identity exists, making index 11, which ends
                ' the loop.
                While index > 11
                    subId = answer.Substring(index - 1, answer.IndexOf(",", index) - index + 1)
                    sendRequest("dynamicoverlay/dynamicoverlay", getJson("remove", {{"identity", subId}}, "1.0", "444"), getCam(camMac))
                    ' Searching from index + 3 starts past the current identity value, so each
                    ' overlay is removed once.
                    index = answer.IndexOf("identity", index + 3) + 12
                End While
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Dim answer As String = sendRequest("param", "?action=update&Image.I0.Text.TextEnabled=no", getCam(camMac), "GET")
            If answer.Contains("error") Or answer.Contains("Error") Then
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sends a GET to the restart CGI with no query. Success only means the reply lacked "error",
    ''' not that the camera has come back.
    ''' </summary>
    Public Function reboot(camMac As String) As Boolean
        Dim answer As String = sendRequest("restart", "", getCam(camMac), "GET")
        If answer.Contains("error") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps 0 to "no", 1 to "yes" and 2 to "auto"; any other mode returns False without a request.
    ''' Success requires the reply to equal exactly "OK".
    ''' </summary>
    Public Function setIRcut(camMac As String, mode As UShort) As Boolean
        Dim modeStr As String = ""
        Select Case mode
            Case 0
                modeStr = "no"
            Case 1
                modeStr = "yes"
            Case 2
                modeStr = "auto"
            Case Else
                Return False
        End Select
        If sendRequest("param", "?action=update&ImageSource.I0.DayNight.IrCutFilter=" & modeStr, getCam(camMac), "GET") = "OK" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps 0 to "off", 1 to "on" and 2 to "auto", with the same exact "OK" rule as setIRcut.
    ''' </summary>
    Public Function setWDR(camMac As String, mode As UShort) As Boolean
        Dim modeStr As String = ""
        Select Case mode
            Case 0
                modeStr = "off"
            Case 1
                modeStr = "on"
            Case 2
                modeStr = "auto"
            Case Else
                Return False
        End Select
        If sendRequest("param", "?action=update&ImageSource.I0.Sensor.WDR=" & modeStr, getCam(camMac), "GET") = "OK" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the size as WIDTHxHEIGHT, so 1920 and 1080 become "1920x1080". Whether the camera
    ''' supports that size is left to the camera, which then does not answer "OK".
    ''' </summary>
    Public Function setResolution(camMac As String, width As UShort, height As UShort) As Boolean
        Dim answer As String = sendRequest("param", "?action=update&Image.I0.Appearance.Resolution=" & width.ToString & "x" & height.ToString, getCam(camMac), "GET")
        If answer = "OK" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the same account-creation request as initializePassword but changes no list or file.
    ''' It reports only whether the camera answered that the root account was created.
    ''' </summary>
    Public Function initializePass(mac As String) As Boolean
        Dim answer As String = sendRequest("pwdgrp", "?action=add&user=root&pwd=" & globalPassword & "&grp=root&sgrp=admin:operator:viewer:ptz", getCam(mac), "GET")
        Return answer.Contains("Created account root.")
    End Function

    ''' <summary>
    ''' Creates the root account with globalPassword, authenticating with the entry's current
    ''' credentials. On "Created account root." the stored entry is replaced with root and
    ''' globalPassword and saved. On "error" the credentials are cleared, the entry saved and False
    ''' returned. Any other reply counts as success with no change. The entry is located in
    ''' newCamList by structure value equality, so cam must equal the stored entry field for field.
    ''' </summary>
    Private Function initializePassword(cam As configEntry) As Boolean

        Dim answer As String = sendRequest("pwdgrp", "?action=add&user=root&pwd=" & globalPassword & "&grp=root&sgrp=admin:operator:viewer:ptz", cam, "GET")
        If answer.Contains("Created account root.") Then
            newCamList.Remove(cam)
            Dim newCam As New configEntry
            newCam.newEntry(configEntry.configEnum.cam, cam.id, cam.mac, cam.ip, "root", globalPassword, cam.isOnline)
            newCamList.Add(newCam)
            writeConfig()
            Return True
        ElseIf answer.Contains("error") Then
            newCamList.Remove(cam)
            Dim newCam As New configEntry
            newCam.newEntry(configEntry.configEnum.cam, cam.id, cam.mac, cam.ip, Nothing, Nothing, cam.isOnline)
            newCamList.Add(newCam)
            writeConfig()
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Requests a hard factory default through the firmware management JSON API. On success the cam
    ''' is dropped from newCamList in memory only. The config file still lists it until some later
    ''' writeConfig runs, and a scan before that reloads it from the file.
    ''' </summary>
    Public Function factoryReset(camMac As String) As Boolean
        Dim answer As String = sendRequest("firmwaremanagement", getJson("factoryDefault", {{"factoryDefaultMode", "hard"}}, "1.0", "Client defined request ID"), getCam(camMac))
        If answer.Contains("error") Then
            Return False
        End If
        Dim cameraToRemove As New configEntry
        cameraToRemove = getCam(camMac)
        newCamList.Remove(cameraToRemove)
        Return True
    End Function

    ''' <summary>
    ''' With no address, switches the camera to DHCP and leaves the stored entry untouched. With an
    ''' address, sets a static IP, then replaces the entry with the new IP and saves, so later
    ''' requests go to the new address.
    ''' </summary>
    Private Function setIP(cam As configEntry, Optional newIpAddress As IPAddress = Nothing) As Boolean
        If newIpAddress Is Nothing Then

            Dim answer As String = sendRequest("param", "?action=update&root.Network.BootProto=dhcp", cam, "GET")
            If answer.Contains("error") Then
                Return False
            End If

            Return True
        End If
        Dim answer2 As String = sendRequest("param", "?action=update&root.Network.BootProto=none&root.Network.IPAddress=" & newIpAddress.ToString, cam, "GET")
        If answer2.Contains("error") Then Return False
        newCamList.Remove(cam)
        Dim newCam As New configEntry
        newCam.newEntry(configEntry.configEnum.cam, cam.id, cam.mac, newIpAddress, cam.userName, cam.password, cam.isOnline)
        newCamList.Add(newCam)
        writeConfig()
        Return True
    End Function

    ''' <summary>
    ''' Runs "arp -a &lt;ip&gt;" and takes the MAC from the text after the "Type" column header. It
    ''' finds the first dash in a 53-character window, steps back two characters and reads 17,
    ''' giving the xx-xx-xx-xx-xx-xx form. That form is uppercased for PhysicalAddress.Parse.
    ''' Returns FF-FF-FF-FF-FF-FF as the not-found value, both for a missing entry and for an
    ''' unparsable MAC. Exceptions from the substring steps propagate to the caller.
    ''' </summary>
    Private Function arpLookup(ip As IPAddress) As PhysicalAddress
        Dim nullMac As PhysicalAddress = PhysicalAddress.Parse("FF-FF-FF-FF-FF-FF")
        Dim ArpProcess As New Process
        Dim ArpResult As String

        Dim ProcessInfo As New ProcessStartInfo
        ProcessInfo.FileName = "arp"
        ProcessInfo.Arguments = "-a " & ip.ToString
        ProcessInfo.UseShellExecute = False
        ProcessInfo.RedirectStandardOutput = True
        ProcessInfo.CreateNoWindow = True

        ArpProcess = Process.Start(ProcessInfo)
        ArpResult = ArpProcess.StandardOutput.ReadToEnd
        ArpProcess.WaitForExit()
        ArpProcess.Close()

        ' Detection of an empty table relies on this exact English message in arp's output.
        If ArpResult.Contains("No ARP Entries Found.") Then Return nullMac
        Dim macSt As String = ArpResult.Substring(ArpResult.IndexOf("Type") + 6, 53)
        Dim macStr As String = UCase(macSt.Substring(macSt.IndexOf("-") - 2, 17))
        Try
            Return PhysicalAddress.Parse(macStr)
        Catch ex As Exception
            Return nullMac
        End Try

    End Function

    Private Function newCamScan(nic As NetworkInterface) As List(Of configEntry)

        Dim retList As New List(Of configEntry)
        Dim senderSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Try
            Dim localIp As IPAddress = getInterfaceIp(nic)

            Dim multicastIp As IPAddress = IPAddress.Parse("239.255.255.250")
            Dim localEndPoint As IPEndPoint = New IPEndPoint(localIp, 0)
            Dim multicastEndPoint As IPEndPoint = New IPEndPoint(multicastIp, 1900)

            ' Binding to the interface's address makes the multicast leave through that interface,
            ' so each call scans one network.
            senderSocket.Bind(localEndPoint)

            senderSocket.SetSocketOption(
           SocketOptionLevel.IP,
           SocketOptionName.AddMembership,
           New MulticastOption(multicastIp, localIp))

            ' VB string literals do not process escapes, so the literal \r\n pairs are replaced
            ' with real CRLFs as the HTTP-over-UDP request format requires.
            Dim response As String = "M-SEARCH * HTTP/1.1\r\nHost:239.255.255.250:1900\r\nST:urn:axis-com:service:BasicService:1\r\nMan:""ssdp:discover""\r\nMX:3\r\n\r\n".Replace("\r\n", vbCrLf)
            Dim encodedStr As Encoding = Encoding.ASCII

            senderSocket.SendTo(encodedStr.GetBytes(response), multicastEndPoint)

            ' Replies queue in the socket buffer during the sleep; the request's MX:3 asks devices
            ' to answer within 3 seconds.
            System.Threading.Thread.Sleep(5000)

            Dim receiveBuffer As Byte() = New Byte(10000) {}
            Dim remoteEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            ' Each ReceiveFrom waits at most 5 seconds. The first timeout throws and ends the loop
            ' through the inner Catch.
            senderSocket.ReceiveTimeout = 5000

            Dim index As Integer = 0
            Try
                While index < 50
                    senderSocket.ReceiveFrom(receiveBuffer, remoteEndPoint)
                    Dim incStr As String = Encoding.ASCII.GetString(receiveBuffer, 0, receiveBuffer.Length)
                    ' IndexOf returns -1 when the service URN is absent, so the +36 gives 35,
                    ' which the next test treats as "not a matching reply".
                    Dim indx As Integer = incStr.IndexOf("::urn:axis-com:service:BasicService:") + 36
                    If Not indx = 35 Then
                        ' The reply itself carries no usable MAC here, so the sender's address is
                        ' resolved through the ARP table.
                        Dim camMac As PhysicalAddress = arpLookup(DirectCast(remoteEndPoint, IPEndPoint).Address)
                        If camMac.Equals(PhysicalAddress.Parse("FF-FF-FF-FF-FF-FF")) = False Then
                            For Each macStr In listOfAuthorizedCams
                                If macStr = camMac.ToString Then
                                    Dim retItem As New configEntry
                                    retItem.newEntry(configEntry.configEnum.cam, -1, camMac, DirectCast(remoteEndPoint, IPEndPoint).Address, "root", globalPassword, 1)
                                    retList.Add(retItem)
                                    Exit For
                                End If
                            Next

                        End If

                    End If
                    index += 1
                End While
            Catch ex As Exception
            End Try
            senderSocket.Close()
            Return retList
        Catch ex As Exception
            senderSocket.Close()
            Return retList
        End Try

    End Function

    ''' <summary>
    ''' Lists added cams first, then unknown ones, one "IP:&lt;ip&gt;,MAC:&lt;mac&gt;" line each,
    ''' ended by CRLF.
    ''' </summary>
    Public Function listOnlineCams() As String
        Dim retStr As String = ""
        retStr &= listAddedCams()

        For Each item In unknownCamList
            retStr &= "IP:" & item.ip.ToString & ",MAC:" & item.mac.ToString & vbCrLf
        Next

        Return retStr
    End Function

    ''' <summary>
    ''' Uses the same line format as listOnlineCams but covers only newCamList.
    ''' </summary>
    Private Function listAddedCams() As String
        Dim retStr As String = ""

        For Each item In newCamList
            retStr &= "IP:" & item.ip.ToString & ",MAC:" & item.mac.ToString & vbCrLf
        Next
        Return retStr
    End Function

    ''' <summary>
    ''' Runs discovery on every up Ethernet or Wi-Fi interface, so each one costs at least the
    ''' 5-second wait in newCamScan. Interfaces with at least one authorized cam are kept, with
    ''' their cams pushed to allCamsAnywhere at the same index. Afterwards, the first Wi-Fi
    ''' interface that sees a cam also seen on an Ethernet interface is dropped, so the wired path
    ''' wins.
    ''' </summary>
    Private Function scanAllInterfaces() As List(Of NetworkInterface)
        Dim lip As New List(Of NetworkInterface)
        Dim allInterface As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        For Each nic In allInterface
            If nic.OperationalStatus = OperationalStatus.Up And (nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) Then
                Dim camsOnNic As List(Of configEntry) = newCamScan(nic)
                If camsOnNic.Count > 0 Then
                    lip.Add(nic)
                    allCamsAnywhere.Add(camsOnNic)
                End If
            End If
        Next

        Dim index As Integer = 0
        For Each nic In lip
            If nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                Dim index2 As Integer = 0
                For Each nic2 In lip
                    If nic2.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                        Dim index3 As Integer = 0
                        For Each item In allCamsAnywhere.Item(index2)
                            ' index, index2 and index3 track positions in the parallel lists,
                            ' because allCamsAnywhere is looked up by position rather than by
                            ' interface.
                            If Not containsWithin(allCamsAnywhere.Item(index), allCamsAnywhere.Item(index2).Item(index3)).id = -2 Then
                                lip.Remove(nic)
                                allCamsAnywhere.Remove(allCamsAnywhere.Item(index))
                                ' The jump leaves all loops right after lip was modified, which
                                ' also means at most one Wi-Fi interface is removed per call.
                                GoTo ret
                            End If
                            index3 += 1
                        Next
                    End If
                    index2 += 1
                Next
            End If
            index += 1
        Next
ret:
        Return lip
    End Function

    ''' <summary>
    ''' Sends "q" to ffmpeg's standard input so it stops and finishes the current segment. It then
    ''' polls the recording flag every 50 ms up to 100 times, about 5 seconds, and kills the process
    ''' if it still reports recording. When the cam is not recording, it still tries to kill any
    ''' process left in the slot and ignores errors. Returns False only when the graceful-stop steps
    ''' throw.
    ''' </summary>
    Public Function stopRecord(camMac As String) As Boolean
        If isRecording(camMac) Then
            Try
                Dim swr As StreamWriter = recordProcesses(getCam(camMac).id).StandardInput
                swr.Write("q")
                swr.Close()
                Dim retryCounter As Integer = 100
                ' The first sleep gives ffmpeg time to react before the flag is polled.
                Thread.Sleep(50)
                While isRecording(camMac) And retryCounter > 0
                    Thread.Sleep(50)
                    retryCounter -= 1
                End While

                If isRecording(camMac) And Not recordProcesses Is Nothing Then
                    Try
                        recordProcesses(getCam(camMac).id).Kill()
                    Catch ex As Exception
                    End Try

                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Try
                recordProcesses(getCam(camMac).id).Kill()
            Catch ex As Exception
            End Try

        End If

        Return True

    End Function

    ''' <summary>
    ''' Calls stopRecord for every added cam even after one fails, and returns False if any of them
    ''' returned False.
    ''' </summary>
    Public Function stopAllRecordings() As Boolean
        Dim retValue As Boolean = True
        For Each cam In newCamList
            If Not stopRecord(cam.mac.ToString) Then retValue = False
        Next
        Return retValue
    End Function

    ''' <summary>
    ''' Reports the flag only for ids 1 to camListMax - 1. For id 0, unknown MACs and unadded cams
    ''' it returns False, so stopRecord takes its kill path for them.
    ''' </summary>
    Public Function isRecording(camMac As String) As Boolean
        If getCam(camMac).id > 0 And getCam(camMac).id < camListMax Then
            Return isRecordingList(getCam(camMac).id)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds a tag holding the camera id, so the shared event handlers know which isRecordingList
    ''' slot to update.
    ''' </summary>
    Private Class myProcess
        Inherits Process
        Public tag As Integer
    End Class

    ''' <summary>
    ''' Runs for each stderr line of an ffmpeg process. Progress lines contain "frame=", so the flag
    ''' is True only while the latest line was a progress line; any other message sets it False. A
    ''' Nothing line marks the end of the stream and leaves the flag unchanged.
    ''' </summary>
    Private Sub dataRecieved(sender As myProcess, e As DataReceivedEventArgs)
        Try
            If Not e.Data Is Nothing Then
                If e.Data.Contains("frame=") Then
                    isRecordingList(sender.tag) = True
                Else
                    isRecordingList(sender.tag) = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts one ffmpeg per added cam that copies the RTSP stream into segmented MP4 files under
    ''' &lt;saveDirectory&gt;\CAM_&lt;id&gt;\. fileTime is in minutes and 0 means 1. With
    ''' saveDirectory "D:\rec", id 3 and fileTime 2, segments of 120 seconds are written to
    ''' D:\rec\CAM_3\ and named "3_" plus the start time. Returns True when a recording is already
    ''' running or a new process started, and False otherwise.
    ''' </summary>
    Public Function startRecord(camMac As String, saveDirectory As String, Optional fileTime As UInt32 = 1) As Boolean

        Dim camId As Integer = getCam(camMac).id
        If camId < 0 Or camId >= camListMax Then Return False
        If fileTime = 0 Then fileTime = 1
        ' ffmpeg's segment_time is in seconds, so minutes are multiplied by 60.
        fileTime *= 60
        If Not saveDirectory.Substring(saveDirectory.Length - 1, 1) = "\" Then saveDirectory &= "\"
        saveDirectory &= "CAM_" & camId.ToString & "\"

        ' A new process is started only when the slot is empty and the flag is clear, or when the
        ' previous process has exited and the flag is clear. A process that is alive but has not
        ' yet reported frames makes the call return False.
        Dim processReplace As Boolean = False
        If Not recordProcesses(camId) Is Nothing Then
            processReplace = ((Not isRecordingList(camId)) And recordProcesses(camId).HasExited)
            If isRecordingList(camId) And Not recordProcesses(camId).HasExited Then Return True
        Else
            processReplace = Not isRecordingList(camId)
        End If

        If processReplace Then
            Try

                If Not My.Computer.FileSystem.DirectoryExists(saveDirectory) Then My.Computer.FileSystem.CreateDirectory(saveDirectory)
                recordProcesses(camId) = New myProcess()
                recordProcesses(camId).StartInfo.UseShellExecute = False
                recordProcesses(camId).StartInfo.FileName = ffmpegLocation

                ' The copy codecs avoid re-encoding. The credentials and IP come from the added
                ' cam's entry, and ffmpeg expands the strftime pattern in the output name for each
                ' segment.
                recordProcesses(camId).StartInfo.Arguments = "-rtsp_transport tcp -y -timeout 5000000 -i rtsp://" & getCam(camMac).userName & ":" & getCam(camMac).password & "@" & getCam(camMac).ip.ToString & "/axis-media/media.amp? -metadata title="""" -metadata comment="""" -acodec copy -vcodec copy -f segment -segment_time " & fileTime.ToString & " -strftime 1 -reset_timestamps 1 """ & saveDirectory & getCam(camMac).id.ToString & "_%Y-%m-%d_%H-%M-%S.mp4"""

                recordProcesses(camId).StartInfo.CreateNoWindow = True
                recordProcesses(camId).StartInfo.RedirectStandardInput = True
                ' ffmpeg writes its progress lines to stderr, which dataRecieved reads to maintain
                ' the recording flag.
                recordProcesses(camId).StartInfo.RedirectStandardError = True
                recordProcesses(camId).tag = camId
                AddHandler recordProcesses(camId).ErrorDataReceived, AddressOf dataRecieved

                ' Without EnableRaisingEvents the Exited event never fires and the flag would not
                ' be cleared when ffmpeg ends.
                recordProcesses(camId).EnableRaisingEvents = True
                AddHandler recordProcesses(camId).Exited, AddressOf ffmpegExited

                If recordProcesses(camId).Start Then
                    ' Asynchronous stderr reading can only begin after Start. The flag stays False
                    ' until the first progress line arrives, so isRecording may report False right
                    ' after this returns True.
                    recordProcesses(camId).BeginErrorReadLine()
                    Return True
                Else
                    isRecordingList(camId) = False
                    Return False
                End If

            Catch ex As Exception
                isRecordingList(camId) = False
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clears the flag for the exited process's camera id, taken from its tag, so startRecord may
    ''' start a replacement.
    ''' </summary>
    Private Sub ffmpegExited(sender As myProcess, e As EventArgs)
        Dim camId As Integer = sender.tag
        isRecordingList(camId) = False
    End Sub

    ''' <summary>
    ''' Tries the ImageSource rotation parameter first and falls back to the Image rotation
    ''' parameter, returning True on the first exact "OK". Values other than 0, 90, 180 and 270 are
    ''' refused before any request.
    ''' </summary>
    Public Function setRotation(camMac As String, rotation As UShort) As Boolean 'rotation: right 0,90,180,270
        If Not (rotation = 0 Or rotation = 90 Or rotation = 180 Or rotation = 270) Then Return False
        Dim answer As String = sendRequest("param", "?action=update&ImageSource.I0.Rotation=" & rotation.ToString, getCam(camMac), "GET")
        If answer = "OK" Then Return True
        answer = sendRequest("param", "?action=update&Image.I0.Rotation=" & rotation.ToString, getCam(camMac), "GET")
        If answer = "OK" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the process's current working directory, which is where the default ffmpeg and
    ''' config names are resolved.
    ''' </summary>
    Public Function whereAmI() As String
        Return My.Computer.FileSystem.CurrentDirectory
    End Function

    ''' <summary>
    ''' "ffmpeg.exe" means the current directory; any other value is treated as a directory and gets
    ''' "ffmpeg.exe" appended, so "C:\tools" becomes "C:\tools\ffmpeg.exe". The field changes only
    ''' when that file exists; otherwise the previous value stays.
    ''' </summary>
    Private Function setFfmpegLocation(fileLocation As String) As Boolean
        If fileLocation = "ffmpeg.exe" Then
            fileLocation = whereAmI() & "\ffmpeg.exe"
        Else
            If Not fileLocation.EndsWith("\") Then fileLocation &= "\"
            fileLocation &= "ffmpeg.exe"
        End If
        Try
            If My.Computer.FileSystem.FileExists(fileLocation) Then
                ffmpegLocation = fileLocation
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the minimal content that getConfig and initiateInterfaceLists expect: an empty
    ''' working interface and dhcpServer -1. An existing file at that path is overwritten.
    ''' </summary>
    Private Function createConfigFile(fileLocation As String) As Boolean
        Try
            Dim fileWriter As StreamWriter = File.CreateText(fileLocation)
            fileWriter.WriteLine("workingInterface:;")
            fileWriter.WriteLine("dhcpServer:-1;")
            fileWriter.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same path rules as setFfmpegLocation, except that a missing file is created. The
    ''' field changes only when the file exists or was created.
    ''' </summary>
    Private Function setConfigLocation(fileLocation As String) As Boolean
        If fileLocation = "config.cfg" Then
            fileLocation = whereAmI() & "\config.cfg"
        Else
            If Not fileLocation.EndsWith("\") Then fileLocation &= "\"
            fileLocation &= "config.cfg"
        End If
        Try
            If My.Computer.FileSystem.FileExists(fileLocation) Then
                configLocation = fileLocation
                Return True
            Else
                If createConfigFile(fileLocation) Then
                    configLocation = fileLocation
                    Return True
                End If
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Kills every tracked ffmpeg process that is still running, ignoring processes that cannot be
    ''' killed.
    ''' </summary>
    Private Sub killKnownFfmpegs()
        For Each inst In recordProcesses
            If Not inst Is Nothing Then
                Try
                    If Not inst.HasExited Then inst.Kill()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Kills every process named FFMPEG whose main module path equals ffmpegLocation, leaving
    ''' ffmpeg copies started from other paths alone.
    ''' </summary>
    Private Sub killRelativeFfmpegs()
        For Each item In Process.GetProcessesByName("FFMPEG")
            If item.Modules.Item(0).FileName = ffmpegLocation Then
                Try
                    item.Kill()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the camera's raw reply text, or "error", without parsing it.
    ''' </summary>
    Public Function getSupportedResolutions(camMac As String) As String
        Dim answer As String = sendRequest("param", "?action=list&group=Properties.Image.Resolution", getCam(camMac), "GET")
        Return answer
    End Function

    ''' <summary>
    ''' Looks up added cams first, then unknown ones, and returns the stored address as text.
    ''' </summary>
    Public Function getCamIP(camMac As String) As String
        Return getCam(camMac).ip.ToString
    End Function

    ''' <summary>
    ''' The frame rate is sent as given, and success requires the reply to equal exactly "OK".
    ''' </summary>
    Public Function setFrameRate(camMac As String, frameRate As UShort) As Boolean
        Dim answer As String = sendRequest("param", "?action=update&Image.I0.Stream.FPS=" & frameRate.ToString, getCam(camMac), "GET")
        If answer = "OK" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns everything after the 20-character key "Image.I0.Stream.FPS=", including any trailing
    ''' line break from the reply.
    ''' </summary>
    Public Function getFrameRate(camMac As String) As String
        Dim answer As String = sendRequest("param", "?action=list&group=Image.I0.Stream.FPS", getCam(camMac), "GET")
        If answer.Contains("Image.I0.Stream.FPS=") Then
            Return answer.Substring(answer.IndexOf("Image.I0.Stream.FPS=") + 20)
        Else
            Return "error"
        End If
    End Function

    ''' <summary>
    ''' The compression value is sent as given, with the same exact "OK" rule as the other setters.
    ''' </summary>
    Public Function setCompression(camMac As String, compression As UShort) As Boolean
        Dim answer As String = sendRequest("param", "?action=update&Image.I0.Appearance.Compression=" & compression.ToString, getCam(camMac), "GET")
        If answer = "OK" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The +31 is the length of "Image.I0.Appearance.Resolution=", so the rest of the reply, such
    ''' as "1920x1080", is returned.
    ''' </summary>
    Public Function getResolution(camMac As String) As String
        Dim answer As String = sendRequest("param", "?action=list&group=Image.I0.Appearance.Resolution", getCam(camMac), "GET")
        If answer.Contains("Image.I0.Appearance.Resolution=") Then
            Return answer.Substring(answer.IndexOf("Image.I0.Appearance.Resolution=") + 31)
        Else
            Return "error"
        End If
    End Function

    ''' <summary>
    ''' The +32 is the length of "Image.I0.Appearance.Compression=", and the remainder of the reply
    ''' is returned.
    ''' </summary>
    Public Function getCompression(camMac As String) As String
        Dim answer As String = sendRequest("param", "?action=list&group=Image.I0.Appearance.Compression", getCam(camMac), "GET")
        If answer.Contains("Image.I0.Appearance.Compression=") Then
            Return answer.Substring(answer.IndexOf("Image.I0.Appearance.Compression=") + 32)
        Else
            Return "error"
        End If
    End Function

    ''' <summary>
    ''' Reads video.lic from the given directory and tries to decrypt it with each matching USB
    ''' device ID as the key. The first plaintext that starts with "listOfMacs:;" replaces
    ''' listOfAuthorizedCams with its semicolon-separated MACs and returns True. Every failure, such
    ''' as a missing file, bad base64 or a wrong key, is swallowed and the next ID is tried. With no
    ''' matching device or no successful decryption the result is False and the list keeps its
    ''' previous content.
    ''' </summary>
    Public Function hasCams(videoLicenseFileDirectory As String) As Boolean
        If Not videoLicenseFileDirectory.EndsWith("\") Then videoLicenseFileDirectory &= "\"
        Dim licenseFileLocation As String = videoLicenseFileDirectory & "video.lic"


        Dim deviceIDs = GetDeviceIDsByManufacturer() 'for usb with specific manufacturer
        For Each deviceID In deviceIDs
            Try
                If My.Computer.FileSystem.FileExists(licenseFileLocation) Then
                    Dim txtReader As New StreamReader(licenseFileLocation)
                    Dim encodedString As String = txtReader.ReadToEnd
                    txtReader.Close()

                    ' Each device ID is tried as a key in turn, so the licence opens with
                    ' whichever connected device it was made for.
                    Dim decodedString As String = Decrypt(encodedString, deviceID)
                    If decodedString.StartsWith("listOfMacs:;") Then
                        decodedString = decodedString.Replace("listOfMacs:;", "")

                        listOfAuthorizedCams = decodedString.Split(";"c).ToList

                        If listOfAuthorizedCams.Count > 0 Then
                            Return True
                        End If

                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decrypts base64 text with AES in the default CBC mode and PKCS7 padding. The key is the
    ''' UTF-8 bytes of key placed at the start of a 32-byte buffer, and the IV is the first 16 bytes
    ''' of that buffer. Invalid base64, a key longer than 32 bytes or a wrong key makes it throw.
    ''' </summary>
    Private Function Decrypt(input As String, key As String) As String
        ' Convert base64-encoded string to bytes
        Dim encryptedBytes As Byte() = Convert.FromBase64String(input)

        ' Create 256-bit AES-CBC decryption cipher
        Using aesAlg As Aes = Aes.Create()
            ' Convert the key to a valid 256-bit key
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
            Dim byteKey(31) As Byte

            ' Pad the byteKey array with zeros to make it 32 bytes long
            For i As Integer = 0 To 31
                byteKey(i) = 0
            Next

            ' Copy the key bytes into the byteKey array
            Dim index As Integer = 0
            ' A key of more than 32 UTF-8 bytes runs past the buffer here and throws, which
            ' hasCams catches.
            For Each b As Byte In Encoding.UTF8.GetBytes(key)
                byteKey(index) = b
                index += 1
            Next

            ' Set the 256-bit key
            aesAlg.Key = byteKey

            ' Set the IV (initialization vector) to the first 16 bytes of the key
            aesAlg.IV = (aesAlg.Key).Take(16).ToArray()

            ' Create decryptor
            Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
                ' Decrypt the bytes
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Write)
                        cs.Write(encryptedBytes, 0, encryptedBytes.Length)
                        ' FlushFinalBlock processes the last block and removes the padding. It
                        ' throws when the padding does not check out, which is how a wrong key
                        ' normally surfaces.
                        cs.FlushFinalBlock()
                        Return Encoding.UTF8.GetString(ms.ToArray())
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Queries WMI Win32_PnPEntity for devices with one fixed manufacturer and name. For each, it
    ''' keeps the last backslash-separated segment of DeviceID, trimmed and with leading zeros
    ''' removed, so "...\00012AB3" becomes "12AB3". The list is empty when no such device is
    ''' connected.
    ''' </summary>
    Private Function GetDeviceIDsByManufacturer() As List(Of String)
        Dim deviceIDs As New List(Of String)

        Dim query As String = "SELECT * FROM Win32_PnPEntity WHERE Manufacturer='National Instruments' AND Name='USB DAQ'"
        Dim searcher As New ManagementObjectSearcher(query)
        Dim results As ManagementObjectCollection = searcher.Get()
        For Each result As ManagementObject In results
            Dim deviceID As String = result("DeviceID").ToString()
            deviceID = deviceID.Substring(deviceID.LastIndexOf("\") + 1) ' Extract the last part of the device ID
            deviceID = deviceID.Trim()
            deviceID = deviceID.TrimStart("0"c)
            deviceIDs.Add(deviceID)
        Next
        Return deviceIDs

    End Function

End Class
