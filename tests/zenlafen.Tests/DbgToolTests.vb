Imports DbgTools

Public Class DbgToolTests

    ''' <summary>
    ''' The Sandbox start folder is both the current directory and __CD__, so the relative
    ''' "test.log" passed to LogEvt lands there.
    ''' </summary>
    Private Shared Function Lines(folder As String) As String()
        Return File.ReadAllLines(Path.Combine(folder, "test.log"))
    End Function

    <Fact>
    Public Sub LogEvtWritesOneLinePerBranch()
        ' The four calls cover every combination of empty and non-empty feature and message.
        Using box As New Sandbox()
            Dim tool As New dbgtool
            tool.LogEvt("test.log", "", "")
            tool.LogEvt("test.log", "", "message only")
            tool.LogEvt("test.log", "Feature", "")
            tool.LogEvt("test.log", "Feature", "both")
            Dim logged = Lines(box.Start)
            ' The process id is right-aligned in five columns inside brackets; process 812, for
            ' example, gives "[  812]".
            Dim prefix = "[" & Process.GetCurrentProcess().Id.ToString().PadLeft(5) & "]"
            Assert.Equal(4, logged.Length)
            ' Each line has the id, a stamp of weekday, month, day, time and year, then "(4):" and
            ' two spaces. TrimStart drops a byte-order mark that may open the first line.
            Assert.All(logged, Sub(l) Assert.Matches("^\[[ 0-9]{5,}\][A-Z][a-z]{2} [A-Z][a-z]{2} \d{1,2} \d\d:\d\d:\d\d \d{4}\(4\):  ", l.TrimStart(ChrW(&HFEFF))))
            Assert.StartsWith(prefix, logged(1))
            ' An empty feature is written as UNKNOWN and an empty message as "No Message". The
            ' feature is padded to 40 columns before " - ".
            Assert.EndsWith("(4):  " & "UNKNOWN".PadRight(40) & " - No Message", logged(0))
            Assert.EndsWith("(4):  " & "UNKNOWN".PadRight(40) & " - message only", logged(1))
            Assert.EndsWith("(4):  " & "Feature".PadRight(40) & " - No Message", logged(2))
            Assert.EndsWith("(4):  " & "Feature".PadRight(40) & " - both", logged(3))
        End Using
    End Sub

    <Fact>
    Public Sub LogExWritesErrNumberAndMessage()
        Using box As New Sandbox()
            Try
                ' A FileNotFoundException is logged with Visual Basic's error number 53, followed
                ' by the exception message.
                Throw New FileNotFoundException("gone")
            Catch ex As Exception
                Call New dbgtool().LogEx("test.log", "Feature", ex)
            End Try
            Dim line = Lines(box.Start).Single()
            ' The pattern's leading ".?" allows a byte-order mark before the only line.
            Assert.Matches("^.?\[[ 0-9]{5,}\][A-Z][a-z]{2} [A-Z][a-z]{2} \d{1,2} \d\d:\d\d:\d\d \d{4}\(4\):  ", line)
            Assert.EndsWith("(4):  " & "Feature".PadRight(40) & " - ERROR - 53 | gone", line)
        End Using
    End Sub

    <Fact>
    Public Sub StopThenStartLeavesInstalledServiceRunning()
        Using New Sandbox("corporate")
            Dim tool As New dbgtool
            ' StopSvc gets "FSMA" in capitals while the status is read from the lower-case key;
            ' registry key names are case-insensitive.
            tool.StopSvc("FSMA")
            Assert.Equal("Stopped", Sandbox.ServiceStatus("fsma"))
            tool.StartSvc("fsma")
            Assert.Equal("Running", Sandbox.ServiceStatus("fsma"))
        End Using
    End Sub

    <Fact>
    Public Sub StopSvcFailsForServiceNotInstalled()
        Using New Sandbox()
            ' With no edition, the fsma key has no Status value, so ServiceController.Status
            ' throws InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Sub() Call New dbgtool().StopSvc("fsma"))
        End Using
    End Sub
End Class
