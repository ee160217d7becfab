''' <summary>
''' Covers Collect Logs and Reset AUA/AUS. Collect Logs copies product logs, reset.log and the
''' tool's own log into a Logs/FSAV folder under the start folder. It then starts the edition's
''' fsdiag.exe, which runs apart from the form, so the tests poll for fsdiag.ran. Reset asks first;
''' on Yes it stops the edition's service, empties the AUA/AUS folders, writes reset.log and a
''' marker in fsaua.log, and starts the service again. Cache is the ProgramData part of the install,
''' which Sandbox deletes before and after each test.
''' </summary>
Public Class MaintenanceTests

    Private Shared ReadOnly Cache As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalviBex")

    Private Shared Function Collected(box As Sandbox, name As String) As String
        ' Single throws unless exactly one copy sits under a path containing Logs/FSAV, so each
        ' log must be collected once.
        Return Directory.GetFiles(box.Start, name, SearchOption.AllDirectories).Single(Function(f) f.Contains("Logs" & Path.DirectorySeparatorChar & "FSAV"))
    End Function

    Private Shared Sub WaitFor(file As String)
        ' Polls every 50 ms for up to 10 seconds and returns quietly on timeout; the caller's
        ' Assert reports the failure.
        Dim until = DateTime.Now.AddSeconds(10)
        Do Until IO.File.Exists(file) OrElse DateTime.Now > until
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub CollectLogsCopiesLogsAndStartsFsdiagOnCorporate()
        Using box As New Sandbox("corporate")
            box.Show()
            ' A reset.log made by hand shows that Collect Logs copies it.
            File.WriteAllText(Path.Combine(box.Start, "reset.log"), "reset")
            box.Click("collect")
            ' Trim removes the line feed that Placeholders appends.
            Assert.Equal("original gkdbgs01.log", File.ReadAllText(Collected(box, "gkdbgs01.log")).Trim())
            Assert.Equal("reset", File.ReadAllText(Collected(box, "reset.log")))
            ' The collected copy of the tool's log is named dbgtools.log.
            Assert.Contains("### Logfile opened ###", File.ReadAllText(Collected(box, "dbgtools.log")))
            ' Corporate lays fsdiag.exe in root/common; the consumer test expects it in
            ' root/diagnostics.
            WaitFor(Path.Combine(box.Root, "common", "fsdiag.ran"))
            Assert.True(File.Exists(Path.Combine(box.Root, "common", "fsdiag.ran")))
            Assert.Contains(Sandbox.Entry("Collect Logs ", "FSDIAG started. Collecting logs finished."), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CollectLogsStartsTheConsumersDiagnosticsTool()
        Using box As New Sandbox("consumer")
            box.Show()
            box.Click("CollectLogsToolStripMenuItem")
            WaitFor(Path.Combine(box.Root, "diagnostics", "fsdiag.ran"))
            Assert.True(File.Exists(Path.Combine(box.Root, "diagnostics", "fsdiag.ran")))
            Assert.False(File.Exists(Path.Combine(box.Root, "common", "fsdiag.ran")))
        End Using
    End Sub

    <Fact>
    Public Sub ResetOnCorporateWorkstationEmptiesInstallFoldersAndRestartsFsma()
        Using box As New Sandbox("corporate")
            box.Show()
            ' The "Yes" answer accepts the confirmation box, whose text becomes the only message.
            box.Click("ResetAUA", "Yes")
            Assert.Equal("Do you really want to reset AUA / AUS?", box.Messages.Single())
            ' The OS name here has no "20" (no Windows Server): the install folder's layout is cleaned.
            Assert.Equal({"fsaua.cfg"}, Directory.GetFiles(Path.Combine(box.Root, "FSAUA"), "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName))
            ' FSAUS.PM loses every file, while the cache's FSAUA content on a corporate
            ' workstation is left alone.
            Assert.Empty(Directory.GetFiles(Path.Combine(box.Root, "FSAUS.PM"), "*", SearchOption.AllDirectories))
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(Cache, "FSAUA", "content")))
            Assert.Empty(Directory.GetFiles(Path.Combine(box.Root, "Common", "Spool")))
            Dim resetLog = File.ReadAllText(Path.Combine(box.Start, "reset.log"))
            ' The path is compared with backslashes turned into slashes, so a log that writes it
            ' with backslashes still matches the Path.Combine result on Unix.
            Assert.Contains("Deleted: " & Path.Combine(box.Root, "Common", "Spool"), resetLog.Replace("\", "/"))
            Assert.Contains("### Reset.log closed ###", resetLog)
            Assert.Contains("### JalviBex Debugging Tools AUA Reset has been executed ###", File.ReadAllText(Path.Combine(Cache, "Logs", "FSAUA", "fsaua.log")))
            ' The log records fsma as stopped and its status ends Running, so reset restarts it.
            Assert.Contains(Sandbox.Entry("RESET AUA/AUS ", "Service stopped: FSMA"), box.Log())
            Assert.Equal("Running", Sandbox.ServiceStatus("fsma"))
            Assert.Contains(Sandbox.Entry("RESET AUA/AUS ", "Reset AUA/AUS finished"), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ResetOnConsumerRestartsFshosterAndLeavesTheSpool()
        Using box As New Sandbox("consumer")
            box.Show()
            box.Click("ResetAUA", "Yes")
            ' On consumer, every file under the cache's FSAUA goes, while the Spool keeps its job
            ' file.
            Assert.Empty(Directory.GetFiles(Path.Combine(Cache, "FSAUA"), "*", SearchOption.AllDirectories))
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(box.Root, "Common", "Spool")))
            Assert.Contains(Sandbox.Entry("RESET AUA/AUS ", "Service stopped: fshoster"), box.Log())
            Assert.Equal("Running", Sandbox.ServiceStatus("fshoster"))
            Assert.Contains(Sandbox.Entry("RESET AUA/AUS ", "Reset AUA/AUS finished"), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ResetAnsweredNoChangesNothing()
        Using box As New Sandbox("corporate")
            box.Show()
            ' Answering No leaves only the confirmation: nothing is deleted, no reset.log is
            ' written and no reset line is logged.
            box.Click("ResetAUA", "No")
            Assert.Single(box.Messages)
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(Cache, "FSAUA", "content")))
            Assert.False(File.Exists(Path.Combine(box.Start, "reset.log")))
            Assert.DoesNotContain("RESET AUA/AUS", box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ResetRefusesVersion9()
        Using box As New Sandbox("corporate")
            ' Stored before Show. After the confirmation, Last is the refusal, and FSAUA content
            ' and fsma stay as laid out.
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", "9.40")
            box.Show()
            box.Click("ResetAUA", "Yes")
            Assert.StartsWith("Unsupported JalviBex Installation detected.", box.Messages.Last())
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(box.Root, "FSAUA", "content")))
            Assert.Equal("Running", Sandbox.ServiceStatus("fsma"))

            ' A 9 elsewhere than in the major version is no version 9.
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", "10.90")
            ' Click clears Messages, so Single means only the confirmation appeared this time and
            ' the reset went through.
            box.Click("ResetAUA", "Yes")
            Assert.Single(box.Messages)
            Assert.Empty(Directory.GetFiles(Path.Combine(box.Root, "FSAUA", "content")))
        End Using
    End Sub

    <Fact>
    Public Sub ResetGoesOnPastAMissingServiceFolderOrLog()
        Using box As New Sandbox("corporate")
            ' Without the fsma key, stopping the service throws. Reset logs an "ERROR - " line,
            ' still cleans FSAUA and re-enables its button.
            Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\fsma")
            Directory.Delete(Path.Combine(box.Root, "Common", "Spool"), True)
            box.Show()
            box.Click("ResetAUA", "Yes")
            Assert.Equal({"fsaua.cfg"}, Directory.GetFiles(Path.Combine(box.Root, "FSAUA"), "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName))
            Assert.Contains(Sandbox.Entry("RESET AUA/AUS", "ERROR - "), box.Log())
            Assert.True(box.Item("ResetAUA").Enabled)
        End Using
        Using box As New Sandbox("consumer")
            ' On consumer, a missing cache folder, fsaua.log and root FSAUA folder still let the
            ' reset finish and restart fshoster.
            Directory.Delete(Path.Combine(Cache, "FSAUA", "segmentation_rules"), True)
            File.Delete(Path.Combine(Cache, "Logs", "FSAUA", "fsaua.log"))
            Directory.Delete(Path.Combine(box.Root, "FSAUA"), True)
            box.Show()
            box.Click("ResetAUA", "Yes")
            Assert.Empty(Directory.GetFiles(Path.Combine(Cache, "FSAUA"), "*", SearchOption.AllDirectories))
            Assert.Equal("Running", Sandbox.ServiceStatus("fshoster"))
            Assert.True(box.Item("ResetAUA").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ResetWithoutProductSaysSo()
        ' With no edition laid out, the last message reports that no installation was found.
        Using box As New Sandbox()
            box.Show()
            box.Click("ResetAUA", "Yes")
            Assert.StartsWith("No JalviBex Installation detected.", box.Messages.Last())
        End Using
    End Sub
End Class
