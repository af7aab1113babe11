' Starts the host stand-in as the README's start command does, on the sample drawing with the built
' plug-in, types the given lines and returns what it prints.
Public Class CommandsTests

    Private Shared Function RunHost(ParamArray lines As String()) As String
        Dim info As New ProcessStartInfo("mono", "Civil3DStandIn.exe drawing.xml Civil3DNet.dll") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using host As Process = Process.Start(info)
            For Each line As String In lines
                host.StandardInput.WriteLine(line)
            Next
            ' Closing standard input makes the host's ReadLine return Nothing, which ends its
            ' command loop; without this, ReadToEnd would wait forever.
            host.StandardInput.Close()
            ' All output is read before WaitForExit, so the host cannot block on a full output
            ' pipe.
            Dim output As String = host.StandardOutput.ReadToEnd
            host.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub LoadWritesPlugInName()
        ' With no input lines, the output must begin with the name printed at load time, followed
        ' by the first prompt.
        Assert.StartsWith(vbLf & "Loading Civil3DNet" & vbLf & "Command: ", RunHost())
    End Sub

    <Fact>
    Public Sub ListsStationLabelGroupsWithEquationsAndStyles()
        ' The command runs twice on handle 2A; EndsWith checks only the second run's listing,
        ' which must still show both groups.
        Dim output As String = RunHost("GetAlignmentStationLabelStyles", "2A", "GetAlignmentStationLabelStyles", "2A")
        Assert.EndsWith("Select alignment object or <exit>: " &
                        vbLf & "MajorStation From Station: 0+00.00 to Station: 17+34.56 | Style is Major Station Ticks" &
                        vbLf & "MinorStation From Station: 2+50.00 to Station: 12+50.00 | Style is Minor Station Ticks" &
                        vbLf & "Command: " & vbLf, output)
    End Sub

    <Fact>
    Public Sub RejectsNonAlignmentAndEndsOnEnter()
        ' 4A is an object that is not an alignment, so the reject message is printed and the
        ' prompt repeats; the empty line then ends the command.
        Dim output As String = RunHost("GetAlignmentStationLabelStyles", "4A", "")
        Assert.EndsWith("Select alignment object or <exit>: " & vbLf & "Object selected is not an aligment" &
                        vbLf & "Select alignment object or <exit>: " & vbLf & "Command: " & vbLf, output)
    End Sub

End Class
