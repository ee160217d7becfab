Imports Ionic.Zip

Public Class UpdateTests

    Private Const Updated As String = "Debug Binaries have been updated."
    Private Const NotUpdated As String = "Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care."

    Private Shared Function Archive(folder As String, name As String, Optional extra As String = Nothing) As String
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, name)
        Using zip As New ZipFile()
            zip.AddDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbgbins"))
            ' AddEntry names the entry by extra and stores the text "outside" in it. With
            ' "../escaped.txt" the entry's name climbs one level above wherever the archive is
            ' unpacked.
            If extra IsNot Nothing Then zip.AddEntry(extra, "outside")
            zip.Save(file)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub OnlineUpdateFillsDbgbinsFromTheFtpServer()
        Using box As New Sandbox("corporate", dbgbins:=False)
            box.Show()
            box.Click("updatebtn")
            Assert.Equal(Updated, box.Messages.Last())
            Assert.Equal("debug gksys/debug_x86/fsgk.sys", File.ReadAllText(Path.Combine(box.Start, "dbgbins", "gksys", "debug_x86", "fsgk.sys")).Trim())
            ' Ten is the exact count of files anywhere under dbgbins after the download, so one
            ' extra or missing file fails the test.
            Assert.Equal(10, Directory.GetFiles(Path.Combine(box.Start, "dbgbins"), "*", SearchOption.AllDirectories).Length)

            ' A start folder given without its closing separator.
            Environment.SetEnvironmentVariable("__CD__", box.Start)
            ' The second click must still report success when __CD__ is used exactly as given.
            box.Click("updatebtn")
            Assert.Equal(Updated, box.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub LocalUpdateFillsDbgbinsFromTheChosenZip()
        Using box As New Sandbox("corporate")
            File.WriteAllText(Path.Combine(box.Start, "dbgbins", "stale.txt"), "old")
            box.FileToOpen = Archive(Path.Combine(box.Start, "download"), "LatestDebugBins.zip")
            box.Show()
            box.Click("UpdateBinsLocal")
            Assert.Equal(Updated, box.Messages.Last())
            Assert.Equal("debug avh/upd_fsav32.exe", File.ReadAllText(Path.Combine(box.Start, "dbgbins", "avh", "upd_fsav32.exe")).Trim())
            ' The stale file written before the update must be gone, so a local update replaces
            ' dbgbins rather than adding to it.
            Assert.False(File.Exists(Path.Combine(box.Start, "dbgbins", "stale.txt")))

            Environment.SetEnvironmentVariable("__CD__", box.Start)
            box.Click("UpdateBinsLocal")
            Assert.Equal(Updated, box.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub LocalUpdateRefusesOtherFilesAndEntriesOutsideDbgbins()
        Using box As New Sandbox("corporate", dbgbins:=False)
            box.Show()
            ' This archive has the same content as an accepted one. Only its file name differs,
            ' and that alone must cause refusal.
            box.FileToOpen = Archive(Path.Combine(box.Start, "download"), "other.zip")
            box.Click("updateLocalBtn")
            Assert.Equal(NotUpdated, box.Messages.Last())
            ' The sandbox started without dbgbins, so any folder here would come from the refused
            ' update.
            Assert.False(Directory.Exists(Path.Combine(box.Start, "dbgbins")))

            box.FileToOpen = Archive(Path.Combine(box.Start, "evil"), "LatestDebugBins.zip", "../escaped.txt")
            box.Click("updateLocalBtn")
            Assert.Equal(NotUpdated, box.Messages.Last())
            ' The whole start tree is searched, so the escaping entry must not have been written
            ' anywhere below it.
            Assert.Empty(Directory.GetFiles(box.Start, "escaped.txt", SearchOption.AllDirectories))
        End Using
    End Sub
End Class
