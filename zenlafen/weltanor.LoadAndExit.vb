' Startup and shutdown handling for the debugging tools main form. On load it works out the OS
' family and bitness, the installed .NET 4 version and the memory figures, and logs them through a
' dbgtool instance; it may also end the application or offer a framework download. It then reads
' the installed product's directory and name from the registry to classify it as consumer or
' corporate, disables the checkboxes that edition lacks and checks for the debug binaries. A
' second protected block normalizes seven per-component debug flags under FSDBGTools\dbg and
' mirrors them into the checkboxes. Both exit paths ask for confirmation and write a closing
' marker to the log that load opened.
Imports System.IO
Imports DbgTools
Imports System.ServiceProcess
Imports Ionic.Zip
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

    Private Sub weltanor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The value of the environment variable __CD__ is the base folder for the dbgbins checks
        ' further down, so the binaries are looked up relative to it and not to the executable's
        ' path.
        Dim currentFolder As String = Environ("__CD__")
        Dim result As MsgBoxResult
        Dim storedVersion As String = ""

        'Check OS version and .NET framework
        Dim osVer1 As System.Version = System.Environment.OSVersion.Version
        Dim dbgvb As String = ""

        Dim dbgver As String = My.Application.Info.Version.ToString 'Get Version information
        Dim dbgtool As New DbgTools.dbgtool
        Dim dotnetver As String = "n/a"
        ' GetValue returns Nothing when the key or value is missing, so dotnetver becomes Nothing
        ' rather than keeping "n/a". VB string comparison treats Nothing as equal to "", which the
        ' framework checks below depend on.
        dotnetver = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Version", Nothing)

        Dim osstring As String = ""
        Dim osname As String

        Try
            ' Opening marker for this session; the matching "closed" marker is written by
            ' whichever exit path the user confirms.
            dbgtool.LogEvt("Logfile.log", "DbgTools", "### Logfile opened ###")

            ' Builds the OS tag from major and minor version. For example, 6.1 on a 64-bit system
            ' gives "win7_2008" plus "_64", so "win7_2008_64". 6.2 and 6.3 share one tag. A
            ' version matching no branch leaves only the bitness suffix, so none of the tag-based
            ' checks below fire.
            If osVer1.Major = 5 And osVer1.Minor = 1 Then
                osstring &= "winxp"
            ElseIf osVer1.Major = 5 And osVer1.Minor = 2 Then
                osstring &= "win2003"
            ElseIf osVer1.Major = 6 And osVer1.Minor = 0 Then
                osstring &= "winvista_2008"
            ElseIf osVer1.Major = 6 And osVer1.Minor = 1 Then
                osstring &= "win7_2008"
            ElseIf osVer1.Major = 6 And osVer1.Minor = 2 Then
                osstring &= "win8_2012"
            ElseIf osVer1.Major = 6 And osVer1.Minor = 3 Then
                osstring &= "win8_2012"
            End If


            ' Is64BitOperatingSystem is a Boolean, so exactly one branch runs and every tag ends
            ' in "_32" or "_64".
            If Environment.Is64BitOperatingSystem = False Then
                osstring &= "_32"
                dbgvb &= " 32-Bit"
            ElseIf Environment.Is64BitOperatingSystem = True Then
                osstring &= "_64"
                dbgvb &= " 64-Bit"
            End If

            osname = My.Computer.Info.OSFullName

            Dim memavail As String
            Dim memtot As String
            ' Bytes are divided twice by 1024 and rounded to whole megabytes, so 8589934592 bytes
            ' logs as "8192 MB".
            memavail = Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024).ToString & " MB"
            memtot = Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024).ToString & " MB"
            dbgtool.LogEvt("Logfile.log", "OS Detected:", osstring)
            dbgtool.LogEvt("Logfile.log", "OS Name: ", osname & dbgvb)
            dbgtool.LogEvt("Logfile.log", ".Net Version Detected: ", dotnetver)
            dbgtool.LogEvt("Logfile.log", "Memory Available: ", memavail)
            dbgtool.LogEvt("Logfile.log", "Memory Total: ", memtot)
            dbgtool.LogEvt("Logfile.log", "DbgTools Version: ", dbgver)
            ' Application.Exit returns to this method instead of ending it, so Exit Sub is what
            ' stops the remaining registry reads and checkbox setup from running.
            If osstring = "winxp_64" Then
                MsgBox("Windows XP 64-Bit is not supported!", , "OS not supported")
                Application.Exit()
                Exit Sub
            ElseIf dotnetver = "" And (osstring = "winxp_32" Or osstring = "win2003_32" Or osstring = "win2003_64") Then
                result = MsgBox("Please download .NET Framework 4.0." & vbNewLine & "By clicking 'OK' your preferred browser will open and navigate you to Microsoft's download location.", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, ".NET Framework 4.0 missing")
                If result = MsgBoxResult.Ok Then
                    Process.Start("http://www.microsoft.com/en-us/download/details.aspx?id=17718")
                ElseIf result = MsgBoxResult.Cancel Then
                    MsgBox("You choosed not to download .NET Framework 4.0." & vbNewLine & "This Application will not work properly if .NET Framework 4.0 is not installed.", MsgBoxStyle.Information, ".NET Framework 4.0 missing")
                End If
            ElseIf dotnetver = "" And (osstring = "win7_2008_32" Or osstring = "win7_2008_64" _
                                   Or osstring = "winvista_2008_32" Or osstring = "winvista_2008_64") Then
                result = MsgBox("Please download .NET Framework 4.5." & vbNewLine & "By clicking 'OK' your preferred browser will open and navigate you to Microsoft's download location.", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, ".NET Framework 4.5 missing")
                If result = MsgBoxResult.Ok Then
                    Process.Start("http://www.microsoft.com/en-us/download/details.aspx?id=30653")
                ElseIf result = MsgBoxResult.Cancel Then
                    MsgBox("You choosed not to download .NET Framework 4.5." & vbNewLine & "This Application will not work properly if .NET Framework 4.5 is not installed.", MsgBoxStyle.Information, ".NET Framework 4.5 missing")
                End If
            End If

            Dim ProductType As String = "n/a"
            Dim reg As String
            Dim installedProduct As String
            ' On a 64-bit OS the product's keys are read from the Wow6432Node (32-bit) view. On
            ' 32-bit the plain SOFTWARE path is used.
            If Environment.Is64BitOperatingSystem = True Then
                reg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            Else
                reg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            End If

            ' InStr returns 0 both when the text is absent and when reg is Nothing, so a missing
            ' install directory also classifies the product as "corporate".
            If InStr(reg, "ComputerSecurity") Then
                ProductType = "consumer"
            Else
                ProductType = "corporate"
            End If

            If Environment.Is64BitOperatingSystem = True Then
                installedProduct = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\JalviBex GUI\PUB", "ProductName", Nothing)
            Else
                installedProduct = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\JalviBex GUI\PUB", "ProductName", Nothing)
            End If

            ' The edition decides which component checkboxes stay usable: corporate disables CCF,
            ' consumer disables AVH. This runs before the flags are loaded, so a disabled box can
            ' still show as checked.
            If ProductType = "corporate" Then
                'CCF is not available in corporate version -> disabling checkbox
                CCF.Enabled = False

                'at the moment it is hard to see if the product is a standalone or a workstation product due to the C3 version GUI.
                'This is something under investigation. Until then, we will asume that the user knows if he is using NI or WS.
                'Therefore we will still show the user the option to debug NI -> in case a user debug WS by accident, the users libraries are intact.
                If InStr(installedProduct, "Workstations") = -1 Then
                    'NIF is not available in Workstation version -> disabling checkbox
                    NIF.Enabled = False
                End If

            ElseIf ProductType = "consumer" Then

                'AVH is not available in consumer version -> disabling checkbox
                AVH.Enabled = False
            End If

            'Check if Debug Binaries are available. If not, request user to download latest Debug binaries.
            'Checking for NIF Debug file to be present --> Most available product. This will tell us that binaries have been downloaded.
            'This is easier and more reliable than checking for every single possible file
            If My.Computer.FileSystem.FileExists(currentFolder & "\dbgbins\gkhsm\fssm32.exe") = False Then
                ' Only the presence of fssm32.exe is tested, and it stands for the whole set of
                ' debug binaries.
                dbgtool.LogEvt("Logfile.log", "Preparing DbgTools ", "No Debug Binaries detected. Requesting User to download latest Debug Binaries")
                MsgBox("Debugging Tools was not able to find Debug Binaries. Please run ""Update Debug Bins"" to download latest Debug binaries from JalviBex.", MsgBoxStyle.Information, "No Debug Bins found")

            Else
                'Debug Binaries are available. Get Date of Last update
                Dim datefile As DateTime

                ' The creation time of the dbgbins folder is logged as the last-update time.
                ' Concatenating the DateTime formats it with the current culture.
                datefile = IO.File.GetCreationTimeUtc(currentFolder & "\dbgbins")
                dbgtool.LogEvt("Logfile.log", "Preparing DbgTools ", "Debug Binaries detected. Binaries were last updated (UTC): " & datefile)

            End If

            dbgtool.LogEvt("Logfile.log", "Corporate or Consumer Product: ", ProductType)
            dbgtool.LogEvt("Logfile.log", "Product Name: ", installedProduct)

        Catch ex As Exception
            ' A failure anywhere in detection is logged and loading goes on to the flag block, so
            ' the checkboxes are still filled even if product detection did not finish.
            dbgtool.LogEx("Logfile.log", "Loading Tools", ex)
        End Try

        Try

            Dim nifdbg As String = ""
            Dim smgkdbg As String = ""
            Dim gkddbg As String = ""
            Dim ussdbg As String = ""
            Dim avhdbg As String = ""
            Dim ccfdbg As String = ""
            Dim auadbg As String = ""

            ' Reads the seven component flags from the same 32-bit/64-bit registry path choice
            ' used above. Missing values come back as Nothing.
            If Environment.Is64BitOperatingSystem = True Then
                nifdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", Nothing)
                smgkdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", Nothing)
                gkddbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", Nothing)
                ussdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", Nothing)
                avhdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", Nothing)
                ccfdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", Nothing)
                auadbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", Nothing)
            Else
                nifdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", Nothing)
                smgkdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", Nothing)
                gkddbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", Nothing)
                ussdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", Nothing)
                avhdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", Nothing)
                ccfdbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", Nothing)
                auadbg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", Nothing)
            End If

            'Check if dbg value in registry applies to 0 or 1. if not present or corrupted set to default 0 (disabled)
            If Environment.Is64BitOperatingSystem = True Then

                ' A flag is reset to "0" only when it contains neither a "0" nor a "1" character.
                ' Nothing, "" or "abc" are rewritten; "10" or "x1" are left as they are.
                If InStr(nifdbg, "0") = 0 And InStr(nifdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", "0")
                End If

                If InStr(smgkdbg, "0") = 0 And InStr(smgkdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", "0")
                End If

                If InStr(gkddbg, "0") = 0 And InStr(gkddbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", "0")
                End If

                If InStr(ussdbg, "0") = 0 And InStr(ussdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", "0")
                End If

                If InStr(avhdbg, "0") = 0 And InStr(avhdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", "0")
                End If

                If InStr(ccfdbg, "0") = 0 And InStr(ccfdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", "0")
                End If

                If InStr(auadbg, "0") = 0 And InStr(auadbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", "0")
                End If
            Else

                ' Same normalization on the 32-bit registry path. Any write failure jumps to the
                ' catch and skips the remaining flags and checkboxes.
                If InStr(nifdbg, "0") = 0 And InStr(nifdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", "0")
                End If

                If InStr(smgkdbg, "0") = 0 And InStr(smgkdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", "0")
                End If

                If InStr(gkddbg, "0") = 0 And InStr(gkddbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", "0")
                End If

                If InStr(ussdbg, "0") = 0 And InStr(ussdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", "0")
                End If

                If InStr(avhdbg, "0") = 0 And InStr(avhdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", "0")
                End If

                If InStr(ccfdbg, "0") = 0 And InStr(ccfdbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", "0")
                End If

                If InStr(auadbg, "0") = 0 And InStr(auadbg, "1") = 0 Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", "0")
                End If
            End If

            'Check if Registry key exists that contains DbgTools version
            'This allows us in future to see if DbgTools version has changed and if we need to update the debug.INI file setting.
            storedVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools", "version", Nothing)
            ' A missing value reads as Nothing, which compares equal to "", so the current version
            ' is written only the first time. An existing value is never overwritten.
            If storedVersion = "" Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools", "version", dbgver)
            End If

            ' Each checkbox is set from the value read earlier, not from any value rewritten
            ' above. Only the exact string "1" checks a box, so a kept value such as "10" still
            ' shows unchecked, and a reset value, which had no "1", also shows unchecked.
            If nifdbg = "1" Then
                NIF.Checked = True
                dbgtool.LogEvt("Logfile.log", "NIF Debugging ", "ENABLED")
            Else
                NIF.Checked = False
                dbgtool.LogEvt("Logfile.log", "NIF Debugging ", "DISABLED")
            End If

            If smgkdbg = "1" Then
                SMGK.Checked = True
                dbgtool.LogEvt("Logfile.log", "SMGK Debugging ", "ENABLED")
            Else
                SMGK.Checked = False
                dbgtool.LogEvt("Logfile.log", "SMGK Debugging ", "DISABLED")
            End If

            If gkddbg = "1" Then
                GKD.Checked = True
                dbgtool.LogEvt("Logfile.log", "GKD Debugging ", "ENABLED")
            Else
                GKD.Checked = False
                dbgtool.LogEvt("Logfile.log", "GKD Debugging ", "DISABLED")
            End If

            If ussdbg = "1" Then
                USS.Checked = True
                dbgtool.LogEvt("Logfile.log", "USS Debugging ", "ENABLED")
            Else
                USS.Checked = False
                dbgtool.LogEvt("Logfile.log", "USS Debugging ", "DISABLED")
            End If

            If avhdbg = "1" Then
                AVH.Checked = True
                dbgtool.LogEvt("Logfile.log", "AVH Debugging ", "ENABLED")
            Else
                AVH.Checked = False
                dbgtool.LogEvt("Logfile.log", "AVH Debugging ", "DISABLED")
            End If

            If ccfdbg = "1" Then
                CCF.Checked = True
                dbgtool.LogEvt("Logfile.log", "CCF Debugging ", "ENABLED")
            Else
                CCF.Checked = False
                dbgtool.LogEvt("Logfile.log", "CCF Debugging ", "DISABLED")
            End If

            If auadbg = "1" Then
                AUA.Checked = True
                dbgtool.LogEvt("Logfile.log", "AUA Debugging ", "ENABLED")
            Else
                AUA.Checked = False
                dbgtool.LogEvt("Logfile.log", "AUA Debugging ", "DISABLED")
            End If

        Catch ex As Exception
            ' An exception here leaves the remaining checkboxes at their designer state, because
            ' the assignments run in order inside one Try.
            dbgtool.LogEx("Logfile.log", "Loading Tools", ex)
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click

        ' Shown modally, so the main form is blocked until the About box is closed.
        AboutBox1.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs on every close of this form that still has the handler attached. "No" sets Cancel and
    ''' the form stays open; any other answer logs the closing marker and lets the close proceed.
    ''' </summary>
    Private Sub weltanor_FormClosing(ByVal sender As Object, _
    ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Dim dbgtool As New DbgTools.dbgtool

        Dim result As MsgBoxResult
        ' The Critical and Question styles are added together into one flags value along with
        ' YesNo.
        result = MsgBox("Do you really want to exit JalviBex Debugging Tools?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "JalviBex Debugging Tools")
        If result = MsgBoxResult.No Then
            e.Cancel = True
        Else
            dbgtool.LogEvt("Logfile.log", "DbgTools", "### Logfile closed ###")
        End If
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem1.Click
        Dim dbgtool As New DbgTools.dbgtool

        Dim result As MsgBoxResult = MsgBox("Do you really want to exit JalviBex Debugging Tools?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "JalviBex Debugging Tools")
        ' Application.Exit runs only after Yes. Answering No leaves the form open and logs
        ' nothing. The question was asked here, so FormClosing doesn't ask it again.
        If result = MsgBoxResult.Yes Then
            dbgtool.LogEvt("Logfile.log", "DbgTools", "### Logfile closed ###")
            ' Application.Exit raises FormClosing on open forms. Detaching this handler first
            ' keeps the confirmation and the closing log entry from happening twice.
            RemoveHandler Me.FormClosing, AddressOf weltanor_FormClosing
            Application.Exit()
        End If
    End Sub

End Class
