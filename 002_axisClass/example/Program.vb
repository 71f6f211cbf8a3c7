' The caller's part: drives axisClass as the program that loads it would.
' Arguments: ffmpeg folder, config folder, licence folder, camera MAC.
Module Program
    Sub Main(args As String())
        Dim cams As New axisClass.axisClass()
        Console.WriteLine("initiateClass: " & cams.initiateClass(args(0), args(1)))
        Console.WriteLine("hasCams: " & cams.hasCams(args(2)))
        Console.WriteLine("listOnlineCams: " & cams.listOnlineCams())
        Console.WriteLine("getTime(" & args(3) & "): " & cams.getTime(args(3)))
        cams.terminateClass()
        Console.WriteLine("terminateClass: done")
    End Sub
End Module
