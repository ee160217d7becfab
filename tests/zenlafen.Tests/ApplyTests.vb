''' <summary>
''' Exercises the Apply button against an edition that Sandbox lays out. Each test ticks boxes by
''' their designer names, clicks Apply, and then reads three things from the registry and disk:
''' files under the product root, the "1"/"0" flags under Sandbox.Dbg, and the services' Status
''' values. A second Apply after unticking checks that each swap is undone. Sandbox answers every
''' message box with OK and records its text in Messages, so an empty Messages means Apply raised no
''' dialog. Show must come before Tick or Click, because Item reads the controls from the shown
''' form.
''' </summary>
Public Class ApplyTests

    <Fact>
    Public Sub ApplySwapsNifAndSmgkOnCorporateAndRestoresThemWhenCleared()
        Using box As New Sandbox("corporate")
            box.Show()
            ' The debug binaries Apply swaps in come from the dbgbins tree that Sandbox copies
            ' into the start folder unless dbgbins:=False is given.
            box.Tick("NIF", "SMGK")
            box.Click("Apply")
            Assert.Empty(box.Messages)
            ' The laid-out driver is kept beside the debug one as fsni64.old. Text trims the
            ' trailing line feed that Placeholders writes, so the compared strings carry none.
            Assert.Equal("debug nif/fsni64.sys", box.Text("NIF/bin/fsni64.sys"))
            Assert.Equal("original fsni64.sys", box.Text("NIF/bin/fsni64.old"))
            Assert.Equal("debug gkhsm/fssm32.exe", box.Text("Anti-Virus/fssm32.exe"))
            Assert.Equal("1", box.Flag("nifdbg"))
            Assert.Equal("1", box.Flag("smgkdbg"))
            ' LogLevel is compared with the Integer 5 here and 4 after clearing, so Apply must
            ' store an integer value, not a string.
            Assert.Equal(5, Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", Nothing))
            Assert.Equal("c:\\scan_log.txt", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", Nothing))
            ' fsgkhs ends Running although the log records it as stopped, so Apply stops the
            ' service around the swap and starts it again. The log line uses the upper-case name,
            ' while the registry key is lower-case.
            Assert.Equal("Running", Sandbox.ServiceStatus("fsgkhs"))
            Assert.Contains(Sandbox.Entry("APPLY", "Service stopped: FSGKHS"), box.Log())

            ' Unticking and applying again reverses each swap. The .old file becomes the live file
            ' again, and the debug build is kept as .bak. The flags drop to "0", LogLevel to 4,
            ' and log_path to an empty string.
            box.Item("NIF").Checked = False
            box.Item("SMGK").Checked = False
            box.Click("Apply")
            Assert.Equal("original fsni64.sys", box.Text("NIF/bin/fsni64.sys"))
            Assert.Equal("debug nif/fsni64.sys", box.Text("NIF/bin/fsni64.bak"))
            Assert.Equal("original fssm32.exe", box.Text("Anti-Virus/fssm32.exe"))
            Assert.Equal("0", box.Flag("nifdbg"))
            Assert.Equal("0", box.Flag("smgkdbg"))
            Assert.Equal(4, Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", Nothing))
            Assert.Equal("", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", Nothing))
            Assert.Equal("Running", Sandbox.ServiceStatus("fsgkhs"))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyOnCorporateSwitchesGkdUssAvhAndAua()
        Using box As New Sandbox("corporate")
            box.Show()
            box.Tick("GKD", "USS", "AVH", "AUA")
            box.Click("Apply")
            ' GKD takes fsgk.sys from the debug_x64 folder of the gksys binaries.
            Assert.Equal("debug gksys/debug_x64/fsgk.sys", box.Text("Anti-Virus/minifilter/fsgk.sys"))
            Assert.Equal(655441, Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", Nothing))
            Assert.Equal("debug uss/fsusscr.dll", box.Text("Anti-Virus/fsusscr.dll"))
            Assert.Equal("C:\USSlog.txt", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", Nothing))
            ' AVH puts the same debug upd_fsav32.exe in place of both fsav32.exe and
            ' upd_fsav32.exe.
            Assert.Equal("debug avh/upd_fsav32.exe", box.Text("Anti-Virus/fsav32.exe"))
            Assert.Equal("debug avh/upd_fsav32.exe", box.Text("Anti-Virus/upd_fsav32.exe"))
            ' fsaua.cfg becomes three CRLF-separated settings. TrimStart drops a leading U+FEFF
            ' byte-order mark if the writer put one first; Text trims only white space.
            Assert.Equal("log_level = Debug" & vbCrLf & "debug_level = 9" & vbCrLf & "max_dbg_size = 15000", box.Text("FSAUA/program/fsaua.cfg").TrimStart(ChrW(&HFEFF)))
            Assert.Equal("Running", Sandbox.ServiceStatus("fsma"))
            ' After GKD the Gatekeeper service is left Stopped, while fsma still ends Running.
            Assert.Equal("Stopped", Sandbox.ServiceStatus("JalviBex Gatekeeper"))
            Assert.All({"gkddbg", "ussdbg", "avhdbg", "auadbg"}, Sub(f) Assert.Equal("1", box.Flag(f)))

            For Each name In {"GKD", "USS", "AVH", "AUA"}
                box.Item(name).Checked = False
            Next
            box.Click("Apply")
            Assert.Equal("original fsgk.sys", box.Text("Anti-Virus/minifilter/fsgk.sys"))
            Assert.Equal(0, Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", Nothing))
            Assert.Equal("original fsusscr.dll", box.Text("Anti-Virus/fsusscr.dll"))
            ' After clearing, upd_fsav32.exe holds the original fsav32.exe text, not the
            ' upd_fsav32.exe placeholder.
            Assert.Equal("original fsav32.exe", box.Text("Anti-Virus/upd_fsav32.exe"))
            Assert.Equal("original fsaua.cfg", box.Text("FSAUA/program/fsaua.cfg"))
            Assert.All({"gkddbg", "ussdbg", "avhdbg", "auadbg"}, Sub(f) Assert.Equal("0", box.Flag(f)))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyOnConsumerWorksInItsFoldersAndKeepsItsBoxes()
        ' On the consumer layout, NIF files live in apps/CCF_Scanning and the other binaries in
        ' apps/ComputerSecurity/Anti-Virus. The files swapped differ from corporate: fsnixp32.sys
        ' and fsgk32.exe.
        Using box As New Sandbox("consumer")
            box.Show()
            box.Tick("NIF", "SMGK", "GKD", "USS", "CCF")
            box.Click("Apply")
            Assert.Empty(box.Messages)
            Assert.Equal("debug nif/fsnixp32.sys", box.Text("apps/CCF_Scanning/fsnixp32.sys"))
            Assert.Equal("original fsnixp32.sys", box.Text("apps/CCF_Scanning/fsnixp32.old"))
            Assert.Equal("debug gkhsm/fsgk32.exe", box.Text("apps/ComputerSecurity/Anti-Virus/fsgk32.exe"))
            Assert.Equal("debug gksys/debug_x64/fsgk.sys", box.Text("apps/ComputerSecurity/Anti-Virus/minifilter/fsgk.sys"))
            Assert.Equal("debug uss/fsusscr.dll", box.Text("apps/ComputerSecurity/Anti-Virus/fsusscr.dll"))
            Assert.Equal("1", box.Flag("ccfdbg"))
            ' The consumer edition stops and restarts fshoster where corporate uses fsgkhs.
            Assert.Equal("Running", Sandbox.ServiceStatus("fshoster"))
            Assert.Contains(Sandbox.Entry("APPLY", "Service stopped: fshoster"), box.Log())
            ' Enable_Controls after Apply keeps the consumer's set of boxes.
            Assert.True(box.Item("CCF").Enabled)
            Assert.True(box.Item("NIF").Enabled)
            Assert.False(box.Item("AVH").Enabled)
            Assert.False(box.Item("AUA").Enabled)

            ' CCF stays ticked on the second Apply; only the four swapped files are checked for
            ' restoration.
            For Each name In {"NIF", "SMGK", "GKD", "USS"}
                box.Item(name).Checked = False
            Next
            box.Click("Apply")
            Assert.Equal("original fsnixp32.sys", box.Text("apps/CCF_Scanning/fsnixp32.sys"))
            Assert.Equal("original fsgk32.exe", box.Text("apps/ComputerSecurity/Anti-Virus/fsgk32.exe"))
            Assert.Equal("original fsgk.sys", box.Text("apps/ComputerSecurity/Anti-Virus/minifilter/fsgk.sys"))
            Assert.Equal("original fsusscr.dll", box.Text("apps/ComputerSecurity/Anti-Virus/fsusscr.dll"))
        End Using
    End Sub

    <Fact>
    Public Sub DisablingGkdWithoutSavedDriverStillResetsItsKeysAndFlag()
        ' Each edition gets its own fresh sandbox. Single finds the one fsgk.old wherever that
        ' edition put it and fails if there is none or more than one.
        For Each edition In {"corporate", "consumer"}
            Using box As New Sandbox(edition)
                box.Show()
                box.Tick("GKD")
                box.Click("Apply")
                File.Delete(Directory.GetFiles(box.Root, "fsgk.old", SearchOption.AllDirectories).Single())
                box.Item("GKD").Checked = False
                ' Nothing is left to restore, yet the second Apply must still zero DbgLogCtrl and
                ' the gkddbg flag.
                box.Click("Apply")
                Assert.Equal(0, Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", Nothing))
                Assert.Equal("0", box.Flag("gkddbg"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ApplyWithoutProductStopsBeforeAnyChange()
        ' With no edition, nothing is laid out and Root stays Nothing.
        Using box As New Sandbox()
            box.Show()
            box.Tick("SMGK")
            box.Click("Apply")
            Assert.StartsWith("No JalviBex Installation detected.", box.Messages.Single())
            ' The flag reads "0" rather than Nothing because loading the form already writes
            ' defaults. The refusal leaves it at "0", and the Apply button stays enabled.
            Assert.Equal("0", box.Flag("smgkdbg"))
            Assert.True(box.Item("Apply").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyWithNothingTickedOrActiveChangesNothing()
        ' With nothing ticked and no stored flags, Apply shows one message and stops no service.
        Using box As New Sandbox("corporate")
            box.Show()
            box.Click("Apply")
            Assert.StartsWith("No Debugging active or changes chosen to be applied.", box.Messages.Single())
            Assert.DoesNotContain("Service stopped", box.Log())
        End Using
    End Sub
End Class
