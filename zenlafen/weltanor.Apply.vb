' Handles the Apply button by comparing seven debug checkboxes on the form with seven flags stored
' under the tool's own registry key, and changing only the components where the two disagree. A
' checked box over a "0" flag swaps debug binaries or a debug config into the installed product
' and raises its logging values. A cleared box over a "1" flag puts the saved files back and
' lowers the logging. Any other pairing does nothing. The method first reads the flags and install
' folders, classifies the install as consumer or corporate, and returns early when no install path
' or nothing to do is found. It stops the host service for that product type before the file
' swaps, starts it again at the end, and writes each step to Logfile.log through the dbg helper.
#Region "Directives"

Imports DbgTools
Imports System.IO
Imports System.ServiceProcess
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

#End Region

#Region "Main part"
Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

#Region "Apply button, checks OS product and version, enables/disables debugging"

    'Apply changes selected on the UI. Enable/disable debugging.
    Private Sub Apply_Click(sender As System.Object, e As System.EventArgs) Handles Apply.Click

        ' A single dbg helper serves the whole click. Every log line, caught exception and service
        ' stop or start in this method goes through it, and each call names Logfile.log as its
        ' target, so the whole run can be read back in one file.
        Dim dbg As New DbgTools.dbgtool
        Dim pname As String
        ' Only Major and Minor of this version are used, to build the OS name below. Build and
        ' revision numbers play no part.
        Dim OSver As System.Version = System.Environment.OSVersion.Version
        ' debugbinpath is the root under which the dbgbins folder of replacement binaries is
        ' expected. It comes from the environment variable named __CD__. Environ returns an empty
        ' string when that variable is not set, and then a source such as
        ' "\dbgbins\nif\fsni32.sys" resolves against the root of the current drive.
        Dim debugbinpath As String = Environ("__CD__")
        Dim sysverdir As String
        Dim prod As String = ""
        ' FSDIR is read only to tell consumer from corporate. The paths used for file work come
        ' from the separate CCF and root-directory values read further down.
        Dim FSDIR As String = ""
        Dim installdir As String = ""
        ' The seven *_key strings hold this tool's own state per component: "1" after this tool
        ' has switched it to debug, "0" when it is off. They are read once, before any change, so
        ' the stored flags, not the files on disk, decide which branch of each component runs.
        Dim nif_key As String = ""
        Dim smgk_key As String = ""
        Dim gkd_key As String = ""
        Dim uss_key As String = ""
        Dim avh_key As String = ""
        Dim ccf_key As String = ""
        Dim aua_key As String = ""
        ' fspath is filled only for consumer installs. It is the product subfolder under the
        ' consumer install folder and already ends in a backslash, which is why the consumer
        ' branches append "Anti-Virus\..." with no leading separator.
        Dim fspath As String
        Dim consumerDir32 As String
        Dim corporateDir32 As String
        Dim consumerDir64 As String
        Dim corporateDir64 As String
        ' scappdir and sysverdir are never opened or tested for existence. They are built only so
        ' their text can be searched in the install check below.
        Dim scappdir As String

        ' On a 64-bit OS the flags are read from the Wow6432Node branch, the 32-bit registry view,
        ' and each later write uses the same Is64BitOperatingSystem test, so reads and writes
        ' always hit the same place. A missing key or value yields Nothing. Nothing compares equal
        ' to neither "0" nor "1" below, so a component with no stored flag is neither enabled nor
        ' disabled by this method.
        If System.Environment.Is64BitOperatingSystem = True Then
            nif_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", Nothing)
            smgk_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", Nothing)
            gkd_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", Nothing)
            uss_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", Nothing)
            avh_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", Nothing)
            ccf_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", Nothing)
            aua_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", Nothing)
        Else
            nif_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", Nothing)
            smgk_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", Nothing)
            gkd_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", Nothing)
            uss_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", Nothing)
            avh_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", Nothing)
            ccf_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", Nothing)
            aua_key = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", Nothing)
        End If

        ' The four folder variables are set to "" before the Try because the reads inside it run
        ' in order. If one read throws, the ones after it are skipped and keep "" instead of
        ' Nothing. Example: an exception on the first read leaves all four empty.
        consumerDir64 = ""
        consumerDir32 = ""
        corporateDir64 = ""
        corporateDir32 = ""
        Try
            ' Both the 32-bit and the 64-bit location are read for each product, whatever the OS
            ' bitness. The choice between them is made later, when installdir is assigned. A
            ' missing value gives Nothing rather than throwing, so the catch only sees failures of
            ' the read itself.
            consumerDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF", "InstallationFolder", Nothing)
            consumerDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF", "InstallationFolder", Nothing)
            corporateDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
            corporateDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
        Catch ex As Exception
            ' The failure is only logged and the method carries on. An install folder that could
            ' not be read is caught by the path check further down, which stops the run.
            dbg.LogEx("Logfile.log", "Apply", ex)
        End Try


        ' pname and prod start as "n/a" so that an unrecognised version still leaves readable
        ' text. prod is overwritten a few lines below with either consumer or corporate in every
        ' case.
        pname = "n/a"
        prod = "n/a"
        'used for FSCC INSTALL DIR
        fspath = ""
        ' installdir is the root for every corporate path, and for the AVH and AUA steps of both
        ' product types. If no branch below assigns it, it stays "". The install check then finds
        ' no match and returns before anything is changed.
        installdir = ""

        ' Disable_Controls is matched by Enable_Controls at each of the four places this method
        ' returns: the three early exits and the end. Progress steps are added to the bar's
        ' current Value, not set as positions. After the first three steps the bar stands at 3 + 5
        ' + 9 = 17. Increment caps Value at Maximum, so the later large steps mostly hold the bar
        ' at its top.
        Disable_Controls()
        ToolStripProgressBar1.Increment(3)


        'Check the exact version of the installed OS
        '################### CHECK OS VERSION ########################
        If OSver.Major = 5 And OSver.Minor = 1 Then
            ' The mapping reads Major.Minor: 5.1 gives winxp, 5.2 gives win2003, 6.0 gives
            ' winvista_2008, 6.1 gives win7_2008, and both 6.2 and 6.3 give win8_2012. Any other
            ' pair, such as 10.0, leaves the name as "n/a". VB's And evaluates both comparisons,
            ' which costs nothing here because they have no side effects.
            pname = "winxp"
        ElseIf OSver.Major = 5 And OSver.Minor = 2 Then
            pname = "win2003"
        ElseIf OSver.Major = 6 And OSver.Minor = 0 Then
            pname = "winvista_2008"
        ElseIf OSver.Major = 6 And OSver.Minor = 1 Then
            pname = "win7_2008"
        ElseIf OSver.Major = 6 And OSver.Minor = 2 Then
            pname = "win8_2012"
        ElseIf OSver.Major = 6 And OSver.Minor = 3 Then
            pname = "win8_2012"
        End If

        ' One of the two branches always runs, so a bitness suffix is always appended. Example:
        ' version 6.1 on a 64-bit OS yields win7_2008_64, and version 10.0 on a 32-bit OS yields
        ' n/a_32.
        If System.Environment.Is64BitOperatingSystem = False Then
            pname = pname & "_32"
        ElseIf System.Environment.Is64BitOperatingSystem = True Then
            pname = pname & "_64"
        End If


        ' The Management Agent value decides the product type. Like the flags, it is read from the
        ' 32-bit view on 64-bit systems, and it is Nothing when the key or value is absent.
        If System.Environment.Is64BitOperatingSystem = True Then
            FSDIR = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
        Else
            FSDIR = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
        End If

        ' InStr returns the 1-based position of the substring, or 0 when the substring is absent
        ' or FSDIR is Nothing. A non-zero position converts to True. So any machine whose agent
        ' directory lacks the substring is classed as corporate, including one where the agent key
        ' is missing.
        If InStr(FSDIR, "ComputerSecurity") Then
            prod = "consumer"
        Else
            prod = "corporate"
        End If
        '##################################################################################

        'assign FS installation directory
        If prod = "corporate" And System.Environment.Is64BitOperatingSystem = True Then
            ' Corporate takes the PrilaNix InstallationRootDirectory and consumer takes the CCF
            ' InstallationFolder. Only consumer sets fspath, so for corporate it stays "".
            installdir = corporateDir64
        ElseIf prod = "corporate" And System.Environment.Is64BitOperatingSystem = False Then
            ' The four branches cover both product types crossed with both bitness values. Since
            ' prod always holds one of the two words, exactly one branch assigns installdir.
            installdir = corporateDir32
        ElseIf prod = "consumer" And System.Environment.Is64BitOperatingSystem = True Then
            installdir = consumerDir64
            ' The consumer folder value is joined with no separator, so the stored folder has to
            ' end in a backslash. Example: a stored folder of C:\Prog\ gives installdir C:\Prog\
            ' and an fspath of C:\Prog\apps\ followed by the fixed product subfolder and a
            ' trailing backslash.
            fspath = consumerDir64 & "apps\ComputerSecurity\"
        ElseIf prod = "consumer" And System.Environment.Is64BitOperatingSystem = False Then
            installdir = consumerDir32
            fspath = consumerDir32 & "apps\ComputerSecurity\"
        End If

        'DEBUG Start creating log table###########################################################
        dbg.LogEvt("Logfile.log", "APPLY", "Installation Directory: " & installdir)
        dbg.LogEvt("Logfile.log", "APPLY", "Start applying changes")
        '########################################################################################

        'Check JalviBex product installation
        sysverdir = fspath & "\Anti-Virus\fssm32.exe"
        ' For a corporate install fspath is empty, so sysverdir is only "\Anti-Virus\fssm32.exe"
        ' and the corporate check below looks at scappdir alone.
        scappdir = installdir & "\Anti-Virus\fssm32.exe"
        ToolStripProgressBar1.Increment(5)

        If prod = "consumer" Then
            ' Only the built path strings are searched for "JalviBex"; nothing checks that
            ' fssm32.exe exists. Consumer installs need both paths to match. Example: with no
            ' InstallationFolder value, installdir stays "", scappdir becomes
            ' "\Anti-Virus\fssm32.exe", the text has no "JalviBex", and the method returns here.
            If InStr(sysverdir, "JalviBex") = 0 Or InStr(scappdir, "JalviBex") = 0 Then
                MsgBox("No JalviBex Installation detected." & vbCrLf & _
                           "If you have any JalviBex product installed please contact Customer Care.", _
                       vbExclamation, _
                       "No JalviBex product found")
                dbg.LogEvt("Logfile.log", "APPLY", "No FS product detected. Exiting application")
                ' At this point no service has been stopped and no file or flag has been written.
                ' Re-enabling the controls and resetting the bar is all the cleanup the early exit
                ' needs.
                Enable_Controls()
                ToolStripProgressBar1.Value = 0
                Exit Sub
            End If
        Else
            ' Corporate installs are tested on scappdir only. fspath is left empty for them, so
            ' sysverdir could never contain the product name.
            If InStr(scappdir, "JalviBex") = 0 Then
                MsgBox("No JalviBex Installation detected." & vbCrLf & _
                           "If you have any JalviBex product installed please contact Customer Care.", _
                       vbExclamation, _
                       "No JalviBex product found")
                dbg.LogEvt("Logfile.log", "APPLY", "No FS product detected. Exiting application")
                Enable_Controls()
                ToolStripProgressBar1.Value = 0
                Exit Sub
            End If
        End If

        'No change chosen and debugging still not enabled. So nothing to APPLY.
        If smgk_key = "0" And nif_key = "0" And ccf_key = "0" And avh_key = "0" And uss_key = "0" And gkd_key = "0" And aua_key = "0" Then
            ' The run stops here only when every flag is "0" and every box is clear. If any flag
            ' is "1", the run continues even when no box differs from its flag. Example: NIF
            ' checked with nifdbg "1" matches no NIF branch, yet the host service is still stopped
            ' and restarted below. A flag that is Nothing also makes the outer test false, so this
            ' exit is skipped.
            If SMGK.Checked = False And NIF.Checked = False And CCF.Checked = False And AVH.Checked = False And USS.Checked = False And GKD.Checked = False And AUA.Checked = False Then
                MsgBox("No Debugging active or changes chosen to be applied." & vbCrLf & _
                       "Please select the components you want to debug.", _
                       vbExclamation, _
                       "JalviBex Debugging Tools")
                dbg.LogEvt("Logfile.log", "APPLY", "No Debugging active or changes chosen to be applied")
                Enable_Controls()
                ToolStripProgressBar1.Value = 0
                ' Like the install-check exits, this return happens before any service is stopped
                ' or any file or registry value is changed.
                Exit Sub
            End If
        End If

        ' The host service is chosen by product type and stopped before any component replaces
        ' files. The same prod test starts it again after the AUA step. The gatekeeper service and
        ' fsma are stopped separately, inside their own component steps.
        If prod = "corporate" Then
            dbg.StopSvc("fsgkhs")
            dbg.LogEvt("Logfile.log", "APPLY", "Service stopped: FSGKHS")
        ElseIf prod = "consumer" Then
            dbg.StopSvc("fshoster")
            dbg.LogEvt("Logfile.log", "APPLY", "Service stopped: fshoster")
        End If

        ' Adding 9 brings the bar to 17 before the component steps begin.
        ToolStripProgressBar1.Increment(9)
        'Enable/disable NIF debugging
        'ENABLING NIF debugging, creating debug registry keys
        'copy debug bins from \dbgbins folder to the Jalvibex installation .sys files
        If NIF.Checked = True And nif_key = "0" And prod = "corporate" Then
            If System.Environment.Is64BitOperatingSystem = True Then
                ' The flag is written before any file is touched and outside the Try. It therefore
                ' reads "1" even if the driver copies below fail, and a later Apply with the box
                ' cleared takes the disable path. SetValue creates the key path if it does not
                ' exist yet.
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", "1")
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", "1")
            End If
            dbg.LogEvt("Logfile.log", "APPLY", "NIF Debugging ENABLED")
            ' All eight corporate NIF copies share this one Try, so the first failure, such as a
            ' missing fsnixp64.sys, skips every later copy. The order matters: the current .sys
            ' files go to .old before the debug builds overwrite the .sys names. If that order
            ' were reversed, the pre-debug drivers would be lost.
            Try
                'File name was in use - rename, then delete
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsni32.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni64.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsni64.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsnixp32.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp64.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsnixp64.old")
                End If

                'place current JalviBex .SYS drivers as .OLD
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni32.sys", installdir & "\NIF\bin\fsni32.old", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni64.sys", installdir & "\NIF\bin\fsni64.old", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp32.sys", installdir & "\NIF\bin\fsnixp32.old", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp64.sys", installdir & "\NIF\bin\fsnixp64.old", True)

                'place debug .SYS drivers
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\nif\fsni32.sys", installdir & "\NIF\bin\fsni32.sys", True)
                ' Each debug driver is copied with overwrite set to True onto the name the product
                ' loads. The .sys name now holds the debug build, and the pre-debug build survives
                ' only as .old.
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\nif\fsni64.sys", installdir & "\NIF\bin\fsni64.sys", True)
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\nif\fsnixp32.sys", installdir & "\NIF\bin\fsnixp32.sys", True)
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\nif\fsnixp64.sys", installdir & "\NIF\bin\fsnixp64.sys", True)

            Catch ex As Exception
                ' The error is logged under NIF and the method goes on to the registry step, so
                ' logging is raised even when the driver swap stopped part way.
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            ' Whichever NIF branch runs adds 12 once, taking the bar from 17 to 29 before the CCF
            ' step adds 18. When no NIF branch runs, the bar goes straight from 17 to 35.
            ToolStripProgressBar1.Increment(12)
            'enable NIF DEBUG keys
            Try
                ' NIF debugging writes the same CCF\Logging values that the CCF switch uses, size
                ' 5000 and level 5. It also writes the Setup subkey and the fsni service's
                ' DbgLogFSCC path. VB string literals have no escape sequences, so
                ' "C:\\fsni_trace.txt" is stored with both backslashes. Each value is then read
                ' back and logged, and the third GetValue argument is the default returned when a
                ' value is missing.
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    ' LogMaxSizeKB is stored as REG_SZ text and LogLevel as a REG_DWORD. The
                    ' disable paths keep the same kinds, so readers of these values see one type
                    ' whichever state the tool last wrote.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "C:\\fsni_trace.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "C:\\fsni_trace.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

        ElseIf NIF.Checked = True And nif_key = "0" And prod = "consumer" Then
            ' The consumer NIF branch does the same work as the corporate one, in the
            ' apps\CCF_Scanning folder under installdir. That folder is joined without a separator
            ' because the consumer folder value ends in a backslash.
            If System.Environment.Is64BitOperatingSystem = True Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", "1")
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", "1")
            End If
            dbg.LogEvt("Logfile.log", "APPLY", "NIF Debugging ENABLED")
            Try
                'File name was in use - rename, then delete
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsni32.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni64.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsni64.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsnixp32.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp64.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsnixp64.old")
                End If
            Catch ex As Exception
                ' The four .old deletions share this Try, so one failure skips the deletions after
                ' it. The backup copies below pass True for overwrite, so any .old left behind is
                ' replaced anyway.
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            ToolStripProgressBar1.Increment(12)
            'place current JalviBex .SYS drivers as .OLD
            Try
                ' Unlike the corporate branch, each copy here has its own Try. A missing variant
                ' is logged under NIF and the other backups and replacements still run. A failed
                ' backup does not stop the matching debug copy below.
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni32.sys", installdir & "apps\CCF_Scanning\fsni32.old", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni64.sys", installdir & "apps\CCF_Scanning\fsni64.old", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp32.sys", installdir & "apps\CCF_Scanning\fsnixp32.old", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp64.sys", installdir & "apps\CCF_Scanning\fsnixp64.old", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            'place debug .SYS drivers
            Try
                My.Computer.FileSystem.CopyFile(debugbinpath & "dbgbins\nif\fsni32.sys", installdir & "apps\CCF_Scanning\fsni32.sys", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(debugbinpath & "dbgbins\nif\fsni64.sys", installdir & "apps\CCF_Scanning\fsni64.sys", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(debugbinpath & "dbgbins\nif\fsnixp32.sys", installdir & "apps\CCF_Scanning\fsnixp32.sys", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(debugbinpath & "dbgbins\nif\fsnixp64.sys", installdir & "apps\CCF_Scanning\fsnixp64.sys", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            'enable NIF DEBUG keys
            Try
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "C:\\fsni_trace.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", 5, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "C:\\fsni_trace.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                End If

            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            'DISABLING NIF debugging, setting .SYS drivers back to RTM, deleting debug registry keys
        ElseIf NIF.Checked = False And nif_key = "1" And prod = "corporate" Then
            'rest the FSNI SYS drivers with the backups
            Try
                ' Disabling reverses the swap in three steps. It deletes any old .bak, copies the
                ' current .sys (normally the debug build) to .bak, then copies .old over .sys when
                ' .old exists, or else copies .bak back. Example: with fsni32.old present,
                ' fsni32.sys returns to the pre-debug build and the debug build is kept as
                ' fsni32.bak. Without .old, the .sys round-trips through .bak and stays as it was.
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsni32.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni64.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsni64.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsnixp32.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp64.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\NIF\bin\fsnixp64.bak")
                End If

                'As SV/GK doesn't need to be started before the dbg change, 
                '  place the backup files as better practise -> only debug version is in place at first disabling
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni32.sys", installdir & "\NIF\bin\fsni32.bak", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni64.sys", installdir & "\NIF\bin\fsni64.bak", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp32.sys", installdir & "\NIF\bin\fsnixp32.bak", True)
                My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp64.sys", installdir & "\NIF\bin\fsnixp64.bak", True)

                ' FileExists is checked per driver. In one run some variants can be restored from
                ' .old while others fall back to .bak.
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni32.old", installdir & "\NIF\bin\fsni32.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni32.bak", installdir & "\NIF\bin\fsni32.sys", True)
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsni64.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni64.old", installdir & "\NIF\bin\fsni64.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsni64.bak", installdir & "\NIF\bin\fsni64.sys", True)
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp32.old", installdir & "\NIF\bin\fsnixp32.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp32.bak", installdir & "\NIF\bin\fsnixp32.sys", True)
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\NIF\bin\fsnixp64.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp64.old", installdir & "\NIF\bin\fsnixp64.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\NIF\bin\fsnixp64.bak", installdir & "\NIF\bin\fsnixp64.sys", True)
                End If
            Catch ex As Exception
                ' One Try covers the whole corporate restore, so a missing .sys makes its backup
                ' copy throw and leaves every later driver unrestored. The logging values below
                ' are still lowered and the flag is still cleared.
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            ToolStripProgressBar1.Increment(12)
            'DISABLE NIF DEBUG keys for JalviBex

            Try
                If System.Environment.Is64BitOperatingSystem = True Then
                    ' Disabling writes the lower values, size 100 and level 4, and an empty
                    ' DbgLogFSCC string. The values are overwritten, not deleted. They are shared
                    ' with the CCF switch, so disabling NIF also lowers CCF logging, unless the
                    ' CCF step later in the same run writes them back up.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            ' The flag is cleared after the restore and outside both Try blocks. It drops to "0"
            ' even when a copy failed and was only logged.
            If System.Environment.Is64BitOperatingSystem = True Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", "0")
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", "0")
            End If
            dbg.LogEvt("Logfile.log", "APPLY", "NIF Debugging DISABLED")
        ElseIf NIF.Checked = False And nif_key = "1" And prod = "consumer" Then
            Try
                ' Consumer disable follows the corporate order under apps\CCF_Scanning. Here the
                ' deletions, each backup and each restore have separate Try blocks, so a failure
                ' stays with one driver.
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsni32.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni64.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsni64.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsnixp32.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp64.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "apps\CCF_Scanning\fsnixp64.bak")
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            'Place the debug version as bak in the FS directory
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni32.sys", installdir & "apps\CCF_Scanning\fsni32.bak", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni64.sys", installdir & "apps\CCF_Scanning\fsni64.bak", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp32.sys", installdir & "apps\CCF_Scanning\fsnixp32.bak", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp64.sys", installdir & "apps\CCF_Scanning\fsnixp64.bak", True)
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try

            'Set back the saved original as fsXX.sys, otherwise the backup
            Try
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni32.old", installdir & "apps\CCF_Scanning\fsni32.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni32.bak", installdir & "apps\CCF_Scanning\fsni32.sys", True)
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsni64.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni64.old", installdir & "apps\CCF_Scanning\fsni64.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsni64.bak", installdir & "apps\CCF_Scanning\fsni64.sys", True)
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp32.old", installdir & "apps\CCF_Scanning\fsnixp32.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp32.bak", installdir & "apps\CCF_Scanning\fsnixp32.sys", True)
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            Try
                If My.Computer.FileSystem.FileExists(installdir & "apps\CCF_Scanning\fsnixp64.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp64.old", installdir & "apps\CCF_Scanning\fsnixp64.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "apps\CCF_Scanning\fsnixp64.bak", installdir & "apps\CCF_Scanning\fsnixp64.sys", True)
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try
            ToolStripProgressBar1.Increment(12)

            Try
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", 4, RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogMaxSizeKB_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_LogLevel_Setup:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging\Setup", "LogLevel", RegistryValueKind.DWord))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_NIF_DbgLogFSCC:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\fsni", "DbgLogFSCC", RegistryValueKind.String))
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "NIF", ex)
            End Try


            If System.Environment.Is64BitOperatingSystem = True Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", "0")
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", "0")
            End If
            dbg.LogEvt("Logfile.log", "APPLY", "NIF Debugging DISABLED")
        End If
        '#################################################################################################
        'Enable CCF debugging, set LogMaxSizeKB = 5000, LogLevel = 5
        '#################################################################################################
        ToolStripProgressBar1.Increment(18)
        ' CCF touches only the two CCF\Logging values and its own flag. It swaps no files and has
        ' no product split. It runs after NIF, so its writes win when both change in one run.
        ' Example: with the NIF box cleared over nifdbg "1" and the CCF box checked over ccfdbg
        ' "0", the NIF disable writes 100 and 4, then this step writes 5000 and 5, leaving logging
        ' raised.
        Try
            If CCF.Checked = True And ccf_key = "0" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    ' The flag is set inside the Try and before the logging values. If a value
                    ' write throws, the flag already reads "1".
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "CCF Debugging ENABLED")
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "5000", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 5, RegistryValueKind.DWord)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                End If

                ' The step of 25 is taken only on the enable or disable path. When CCF is
                ' unchanged, the bar stays where the NIF step left it.
                ToolStripProgressBar1.Increment(25)
                'DISABLE CCF: set back
            ElseIf CCF.Checked = False And ccf_key = "1" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    ' On disable the flag is cleared before the values are lowered. An exception
                    ' in the value writes would therefore leave ccfdbg at "0" with logging still
                    ' raised.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", "0")
                End If
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", "100", RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", 4, RegistryValueKind.DWord)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogMaxSizeKB:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogMaxSizeKB", RegistryValueKind.String))
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_CCF_LogLevel:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF\Logging", "LogLevel", RegistryValueKind.DWord))
                End If
                ToolStripProgressBar1.Increment(25)
                dbg.LogEvt("Logfile.log", "APPLY", "CCF Debugging DISABLED")
            End If
        Catch ex As Exception
            ' A CCF failure is logged under CCF and the method moves on to SMGK. The flag may
            ' already have changed by then.
            dbg.LogEx("Logfile.log", "CCF", ex)
        End Try

        'SMGK debugging
        Try
            ' SMGK swaps two executables in the Anti-Virus folder, fsgk32.exe and fssm32.exe. The
            ' current files go to .old, then the debug builds from dbgbins\gkhsm overwrite them.
            ' All SMGK work shares one Try, so the first failed copy skips the rest of the branch,
            ' including the log_path write. The flag, written first, still reads "1".
            If SMGK.Checked = True And smgk_key = "0" And prod = "corporate" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "SMGK Debugging ENABLED")

                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsgk32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsgk32.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fssm32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fssm32.old")
                End If

                'As SV/GK doesn't need to be started before the dbg change, 
                '  place current JalviBex .EXEs as .OLD
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsgk32.exe", installdir & "\Anti-Virus\fsgk32.old", True)
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fssm32.exe", installdir & "\Anti-Virus\fssm32.old", True)

                'place debug .EXEs
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gkhsm\fsgk32.exe", installdir & "\Anti-Virus\fsgk32.exe", True)
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gkhsm\fssm32.exe", installdir & "\Anti-Virus\fssm32.exe", True)
                ToolStripProgressBar1.Increment(35)


                ' log_path under GKH2 is pointed at a text file on enable and set to an empty
                ' string on disable. As with the NIF trace path, the doubled backslash in the
                ' literal is stored exactly as written.
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", "c:\\scan_log.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", "c:\\scan_log.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                End If

            ElseIf SMGK.Checked = True And smgk_key = "0" And prod = "consumer" Then
                ' The consumer branch repeats the corporate steps against fspath, which already
                ' ends in a backslash, so paths are built as fspath & "Anti-Virus\...". The debug
                ' sources are the same gkhsm files that corporate installs use.
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "SMGK Debugging ENABLED")

                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsgk32.old") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fsgk32.old")
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fssm32.old") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fssm32.old")
                End If

                'Place cu RTM EXEs as .OLD
                My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsgk32.exe", fspath & "Anti-Virus\fsgk32.old", True)
                My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fssm32.exe", fspath & "Anti-Virus\fssm32.old", True)

                'place debug .EXEs
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gkhsm\fsgk32.exe", fspath & "Anti-Virus\fsgk32.exe", True)
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gkhsm\fssm32.exe", fspath & "Anti-Virus\fssm32.exe", True)
                ToolStripProgressBar1.Increment(35)

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", "c:\\scan_log.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", "c:\\scan_log.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))

                End If

            ElseIf SMGK.Checked = False And smgk_key = "1" And prod = "corporate" Then 'SMGK disable debug
                ' The .bak is deleted before being recreated, so it always holds the executable
                ' that is in place at disable time, which is normally the debug build.
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsgk32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsgk32.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fssm32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fssm32.bak")
                End If

                ' place current FS .EXEs as .BAK files in the FS installation directory
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsgk32.exe", installdir & "\Anti-Virus\fsgk32.bak", True)
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fssm32.exe", installdir & "\Anti-Virus\fssm32.bak", True)

                'place the orginal .EXEs or .BAK files back as the EXEs in case there's any change since starting debug
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsgk32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsgk32.old", installdir & "\Anti-Virus\fsgk32.exe", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsgk32.bak", installdir & "\Anti-Virus\fsgk32.exe", True)
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fssm32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fssm32.old", installdir & "\Anti-Virus\fssm32.exe", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fssm32.bak", installdir & "\Anti-Virus\fssm32.exe", True)
                End If

                ToolStripProgressBar1.Increment(35)
                'remove debug logging keys
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                End If

                ' Clearing smgkdbg is the last step of the branch. It happens only when every copy
                ' and registry write before it succeeded. Otherwise the flag stays "1" and a later
                ' Apply tries the disable again.
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "SMGK Debugging DISABLED")

            ElseIf SMGK.Checked = False And smgk_key = "1" And prod = "consumer" Then 'SMGK disable debug
                ' This uses the same restore order as the corporate branch, under fspath. A
                ' missing .old for either file falls back to the .bak just taken, which leaves
                ' that executable as it was.
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsgk32.bak") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fsgk32.bak")
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fssm32.bak") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fssm32.bak")
                End If

                ' place current FS .EXEs as .BAK files in the FS installation directory
                My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsgk32.exe", fspath & "Anti-Virus\fsgk32.bak", True)
                My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fssm32.exe", fspath & "Anti-Virus\fssm32.bak", True)

                'place the orginal .EXEs or .BAK files back as the EXEs in case there's any change since starting debug
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsgk32.old") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsgk32.old", fspath & "Anti-Virus\fsgk32.exe", True)
                Else
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsgk32.bak", fspath & "Anti-Virus\fsgk32.exe", True)
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fssm32.old") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fssm32.old", fspath & "Anti-Virus\fssm32.exe", True)
                Else
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fssm32.bak", fspath & "Anti-Virus\fssm32.exe", True)
                End If
                ToolStripProgressBar1.Increment(35)
                'remove debug logging keys
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_SMGK_log_path:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\GKH2", "log_path", RegistryValueKind.String))
                End If

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "SMGK Debugging DISABLED")

            End If
        Catch ex As Exception
            ' The catch label joins the two names in the executables being swapped. Whatever
            ' failed, the method continues to the gatekeeper step.
            dbg.LogEx("Logfile.log", "SM/GK", ex)
        End Try

        'STOP JALVIBEX GATEKEEPER SERVICE
        ToolStripProgressBar1.Increment(40)

        ' The gatekeeper service is stopped on every run that gets this far, whether or not GKD
        ' changes, and before the GKD flag is tested. This method issues no start for it
        ' afterwards. If StopSvc throws, all GKD branches are skipped and the error is logged
        ' under GKD.
        Try
            dbg.StopSvc("jalvibex gatekeeper")
            dbg.LogEvt("Logfile.log", "APPLY", "Service stopped: JalviBex Gatekeeper")

            ' DEBUG ON, registry keys changed accordingly for debug trace & fsgk.old copy created
            If GKD.Checked = True And gkd_key = "0" And prod = "corporate" Then

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "GKD Debugging ENABLED")

                'If the driver file is in use, it gets deleted as expected, but until next reboot the name is reserved as fsgk.old. Otherwise the driver doesn't get deleted.
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\minifilter\fsgk.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\minifilter\fsgk.old")
                    dbg.LogEvt("Logfile.log", "APPLY", "Already existing back up of fsgk.old DELETED")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\upd_fsgk.sys") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\upd_fsgk.sys")
                    dbg.LogEvt("Logfile.log", "APPLY", "\Anti-Virus\upd_fsgk.sys DELETED")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\upd_fsgk_x64.sys") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\upd_fsgk_x64.sys")
                    dbg.LogEvt("Logfile.log", "APPLY", "\Anti-Virus\upd_fsgk_x64.sys DELETED")
                End If

                'As SV/GK doesn't need to be started before the dbg change, so place RTM JalviBex .SYS drivers as . OLD
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\minifilter\fsgk.sys") Then
                    ' fsgk.old is written only when fsgk.sys exists. Otherwise the debug driver is
                    ' placed with no pre-debug copy, and a later disable falls back to .bak.
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\minifilter\fsgk.sys", installdir & "\Anti-Virus\minifilter\fsgk.old", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk.sys backed up as fsgk.old")
                End If
                ToolStripProgressBar1.Increment(45)
                'place debug .SYS drivers
                If System.Environment.Is64BitOperatingSystem = True Then
                    ' The debug source is chosen by OS bitness, debug_x64 or debug_x86. Both
                    ' builds are installed under the same fsgk.sys name in the minifilter folder,
                    ' and only the log text differs.
                    My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gksys\debug_x64\fsgk.sys", installdir & "\Anti-Virus\minifilter\fsgk.sys", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk_x64.sys taken into use")
                Else
                    My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gksys\debug_x86\fsgk.sys", installdir & "\Anti-Virus\minifilter\fsgk.sys", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk.sys taken into use")
                End If

                ' DbgLogCtrl and TraceLogRotation are written as DWORDs under the gatekeeper
                ' service's Parameters key and read back for the log. Disabling sets both to 0.
                ' These keys sit under SYSTEM and use the same path on both bitness values, with
                ' no Wow6432Node branch.
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", 655441, RegistryValueKind.DWord)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", 52428800, RegistryValueKind.DWord)

                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_DbgLogCtrl:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", RegistryValueKind.DWord))
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_TraceLogRotation:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", RegistryValueKind.DWord))
            ElseIf GKD.Checked = True And gkd_key = "0" And prod = "consumer" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "GKD Debugging ENABLED")

                'If the driver file is in use, it gets deleted as expected, but until next reboot the name is reserved as fsgk.old. Otherwise the driver doesn't get deleted.
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\minifilter\fsgk.old") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\minifilter\fsgk.old")
                    dbg.LogEvt("Logfile.log", "APPLY", "Already existing back up of fsgk.old DELETED")

                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\upd_fsgk.sys") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\upd_fsgk.sys")
                    dbg.LogEvt("Logfile.log", "APPLY", "upd_fsgk.sys DELETED")

                End If
                If My.Computer.FileSystem.FileExists(fspath & "\Anti-Virus\upd_fsgk_x64.sys") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "\Anti-Virus\upd_fsgk_x64.sys")
                    dbg.LogEvt("Logfile.log", "APPLY", "upd_fsgk_x64.sys DELETED")

                End If
                'As SV/GK doesn't need to be started before the dbg change, so place current JalviBex .SYS drivers as . OLD
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\minifilter\fsgk.sys") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\minifilter\fsgk.sys", fspath & "Anti-Virus\minifilter\fsgk.old", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk.sys backed up as fsgk.old")

                End If
                ToolStripProgressBar1.Increment(45)
                'place debug .SYS drivers
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gksys\debug_x64\fsgk.sys", fspath & "Anti-Virus\minifilter\fsgk.sys", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk_x64.sys taken into use")
                Else
                    My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\gksys\debug_x86\fsgk.sys", fspath & "Anti-Virus\minifilter\fsgk.sys", True)
                    dbg.LogEvt("Logfile.log", "APPLY", "fsgk.sys taken into use")
                End If
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", 655441, RegistryValueKind.DWord)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", 52428800, RegistryValueKind.DWord)


                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_DbgLogCtrl:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", RegistryValueKind.DWord))
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_TraceLogRotation:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", RegistryValueKind.DWord))

            ElseIf GKD.Checked = False And gkd_key = "1" And prod = "corporate" Then ' DISABLE GKD debugging
                'whether the fsgk.sys is beeing used we delete, rename it
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\minifilter\fsgk.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\minifilter\fsgk.bak")
                End If
                ' fsgk.bak is refreshed only when fsgk.sys exists. If neither fsgk.old nor
                ' fsgk.bak is present, the restore copy below throws and the Try ends. The
                ' registry reset and gkddbg = "0" are then skipped, so the flag stays "1".
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\minifilter\fsgk.sys") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\minifilter\fsgk.sys", installdir & "\Anti-Virus\minifilter\fsgk.bak", True)
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\upd_fsgk.sys") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\upd_fsgk.sys")
                End If
                ' Restore prefers fsgk.old saved when GKD was enabled; fsgk.bak, the copy of the
                ' driver in place just made above, is the source only when fsgk.old is missing.
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\minifilter\fsgk.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\minifilter\fsgk.old", installdir & "\Anti-Virus\minifilter\fsgk.sys", True)
                Else
                    ' Without fsgk.old, the driver saved as .bak a moment ago is copied straight
                    ' back, so the driver in place does not change.
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\minifilter\fsgk.bak", installdir & "\Anti-Virus\minifilter\fsgk.sys", True)
                End If

                ToolStripProgressBar1.Increment(45)

                'if possible remove driver verifier debug registry keys
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", 0, RegistryValueKind.DWord)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", 0, RegistryValueKind.DWord)
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_DbgLogCtrl:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", RegistryValueKind.DWord))
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_TraceLogRotation:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", RegistryValueKind.DWord))

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "GKD Debugging DISABLED")

            ElseIf GKD.Checked = False And gkd_key = "1" And prod = "consumer" Then ' DISABLE GKD debugging
                'whether the fsgk.sys is beeing used we delete, rename it
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\minifilter\fsgk.bak") Then
                    ' Consumer disable repeats the corporate restore under fspath. Its bar step is
                    ' 50, where the corporate branch uses 45.
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\minifilter\fsgk.bak")
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\minifilter\fsgk.sys") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\minifilter\fsgk.sys", fspath & "Anti-Virus\minifilter\fsgk.bak", True)
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\upd_fsgk.sys") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\upd_fsgk.sys")
                End If

                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\minifilter\fsgk.old") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\minifilter\fsgk.old", fspath & "Anti-Virus\minifilter\fsgk.sys", True)
                Else
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\minifilter\fsgk.bak", fspath & "Anti-Virus\minifilter\fsgk.sys", True)
                End If
                ToolStripProgressBar1.Increment(50)

                'if possible remove driver verifier debug registry keys
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", 0, RegistryValueKind.DWord)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", 0, RegistryValueKind.DWord)
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_DbgLogCtrl:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "DbgLogCtrl", RegistryValueKind.DWord))
                dbg.LogEvt("Logfile.log", "APPLY", "REG_GKD_TraceLogRotation:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\JalviBex Gatekeeper\Parameters", "TraceLogRotation", RegistryValueKind.DWord))

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "GKD Debugging DISABLED")
            End If
        Catch ex As Exception
            ' A GKD failure is logged and the method moves on to USS. The gatekeeper service stays
            ' stopped either way.
            dbg.LogEx("Logfile.log", "GKD", ex)
        End Try


        'ENABLE USS DEBUGGING
        Try
            If USS.Checked = True And uss_key = "0" And prod = "corporate" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "USS Debugging ENABLED")

                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsusscr.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsusscr.old")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsusscr.dll") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsusscr.dll", installdir & "\Anti-Virus\fsusscr.old", True)
                End If
                ToolStripProgressBar1.Increment(65)

                ' This copy has no existence check. A missing debug source throws and skips the
                ' DbgLogUSS write, while the flag, set above, still reads "1".
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\uss\fsusscr.dll", installdir & "\Anti-Virus\fsusscr.dll", True)
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", "C:\USSlog.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", "C:\USSlog.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                End If

            ElseIf USS.Checked = True And uss_key = "0" And prod = "consumer" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "USS Debugging ENABLED")

                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsusscr.old") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fsusscr.old")
                End If
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsusscr.dll") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsusscr.dll", fspath & "Anti-Virus\fsusscr.old", True)
                End If
                ToolStripProgressBar1.Increment(65)

                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\uss\fsusscr.dll", fspath & "Anti-Virus\fsusscr.dll", True)

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", "C:\USSlog.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", "C:\USSlog.txt", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                End If

            ElseIf USS.Checked = False And uss_key = "1" And prod = "corporate" Then
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsusscr.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsusscr.bak")
                End If
                ' Disable copies fsusscr.dll to .bak without checking that it exists. If the
                ' library is missing, the Try ends here and DbgLogUSS and ussdbg are left
                ' unchanged.
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsusscr.dll", installdir & "\Anti-Virus\fsusscr.bak", True)
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsusscr.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsusscr.old", installdir & "\Anti-Virus\fsusscr.dll", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsusscr.bak", installdir & "\Anti-Virus\fsusscr.dll", True)
                End If

                ToolStripProgressBar1.Increment(65)
                'remove debug logging keys
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                End If

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "USS Debugging DISABLED")

            ElseIf USS.Checked = False And uss_key = "1" And prod = "consumer" Then
                ' This follows the corporate USS order under fspath: refresh .bak, restore from
                ' .old or fall back to .bak, clear DbgLogUSS, then clear the flag.
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsusscr.bak") Then
                    My.Computer.FileSystem.DeleteFile(fspath & "Anti-Virus\fsusscr.bak")
                End If

                My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsusscr.dll", fspath & "Anti-Virus\fsusscr.bak", True)
                If My.Computer.FileSystem.FileExists(fspath & "Anti-Virus\fsusscr.old") Then
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsusscr.old", fspath & "Anti-Virus\fsusscr.dll", True)
                Else
                    My.Computer.FileSystem.CopyFile(fspath & "Anti-Virus\fsusscr.bak", fspath & "Anti-Virus\fsusscr.dll", True)
                End If
                ToolStripProgressBar1.Increment(65)
                'remove debug logging keys
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", "", RegistryValueKind.String)
                    dbg.LogEvt("Logfile.log", "APPLY", "REG_USS_DbgLogUSS:" & My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\USS", "DbgLogUSS", RegistryValueKind.String))
                End If

                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "USS Debugging DISABLED")

            End If
        Catch ex As Exception
            ' USS errors are logged and the run continues with AVH, so one failed component does
            ' not block the components after it.
            dbg.LogEx("Logfile.log", "USS", ex)
        End Try
        'AVH
        ToolStripProgressBar1.Increment(75)
        ' AVH has no product split. Every path is built from installdir for consumer installs too,
        ' and the same pattern holds for AUA below.
        Try
            If AVH.Checked = True And avh_key = "0" Then
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "AVH Debugging ENABLED")

                ' fsav32.old is removed first and written again only when fsav32.exe exists. If
                ' the executable is absent, no .old is kept and the debug build is still copied
                ' in.
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsav32.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsav32.old")
                End If
                'In SC2.0, for Corp64 the file is fsav64.exe, for Corp32 it's fsav32.exe; for Cons, both Corp32 and Corp64 it's fsav32.exe
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsav32.exe") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.exe", installdir & "\Anti-Virus\fsav32.old", True)
                End If

                ToolStripProgressBar1.Increment(85)
                'Copy the debug upd_fsav32.exe from the debug folder as fsav32.exe and upd_fsav32.exe
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\avh\upd_fsav32.exe", installdir & "\Anti-Virus\fsav32.exe", True)
                My.Computer.FileSystem.CopyFile(debugbinpath & "\dbgbins\avh\upd_fsav32.exe", installdir & "\Anti-Virus\upd_fsav32.exe", True)

            ElseIf AVH.Checked = False And avh_key = "1" Then
                'In SC2.0, for Corp64 the file is fsav64.exe, for Corp32 it's fsav32.exe; for Cons, both Corp32 and Corp64 it's fsav32.exe
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsav32.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\Anti-Virus\fsav32.bak")
                End If
                ' The restore writes one source to both names: .old when it exists, otherwise the
                ' .bak just taken. After a successful disable, fsav32.exe and upd_fsav32.exe
                ' always hold the same build.
                My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.exe", installdir & "\Anti-Virus\fsav32.bak", True)
                If My.Computer.FileSystem.FileExists(installdir & "\Anti-Virus\fsav32.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.old", installdir & "\Anti-Virus\fsav32.exe", True)
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.old", installdir & "\Anti-Virus\upd_fsav32.exe", True)
                Else
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.bak", installdir & "\Anti-Virus\fsav32.exe", True)
                    My.Computer.FileSystem.CopyFile(installdir & "\Anti-Virus\fsav32.bak", installdir & "\Anti-Virus\upd_fsav32.exe", True)
                End If
                ToolStripProgressBar1.Increment(85)

                ' avhdbg is cleared only after both restore copies succeed. In the enable branch,
                ' by contrast, the flag is the first thing written.
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "AVH Debugging DISABLED")
            End If
            ' This step of 90 sits after the If, inside the Try. It runs whether or not an AVH
            ' branch ran, and is skipped only when an AVH step throws.
            ToolStripProgressBar1.Increment(90)
        Catch ex As Exception
            dbg.LogEx("Logfile.log", "AVH", ex)

        End Try
        'AUA
        Try
            ' Only the enable path stops fsma. The start at the end of this Try runs on every
            ' Apply that reaches it, so fsma is started even when AUA was left alone.
            If AUA.Checked = True And aua_key = "0" Then
                dbg.StopSvc("fsma")
                dbg.LogEvt("Logfile.log", "APPLY", "Service stopped: FSMA")

                If System.Environment.Is64BitOperatingSystem = True Then
                    ' The flag is written after fsma is stopped. If StopSvc throws, neither the
                    ' flag nor the config changes, and the fsma start below is skipped too.
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", "1")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", "1")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "AUA Debugging ENABLED")

                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.old") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\FSAUA\program\fsaua.old")
                End If
                'In SC2.0
                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.cfg") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\FSAUA\program\fsaua.cfg", installdir & "\FSAUA\program\fsaua.old", True)
                End If

                ' The config is deleted after the backup so that the appends below start from an
                ' empty file. With append set to True, WriteAllText would otherwise add the lines
                ' to the end of the existing config. WriteAllText creates the file when it is
                ' absent.
                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.cfg") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\FSAUA\program\fsaua.cfg")
                End If
                ToolStripProgressBar1.Increment(92)

                ' The three appends produce fsaua.cfg with exactly these lines, in this order:
                ' log_level = Debug, debug_level = 9, max_dbg_size = 15000. Each line ends with
                ' vbNewLine.
                My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "log_level = Debug" & vbNewLine, True)
                My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "debug_level = 9" & vbNewLine, True)
                My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "max_dbg_size = 15000" & vbNewLine, True)

            ElseIf AUA.Checked = False And aua_key = "1" Then
                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.bak") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\FSAUA\program\fsaua.bak")
                End If
                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.cfg") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\FSAUA\program\fsaua.cfg", installdir & "\FSAUA\program\fsaua.bak", True)
                End If

                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.cfg") Then
                    My.Computer.FileSystem.DeleteFile(installdir & "\FSAUA\program\fsaua.cfg")
                End If

                ' The restore prefers fsaua.old, the config saved when debugging was enabled. When
                ' that is missing, a fresh config is written with the same three lines as on
                ' enable, except debug_level = 2. The .bak taken above keeps the config that was
                ' in place before this disable.
                If My.Computer.FileSystem.FileExists(installdir & "\FSAUA\program\fsaua.old") Then
                    My.Computer.FileSystem.CopyFile(installdir & "\FSAUA\program\fsaua.old", installdir & "\FSAUA\program\fsaua.cfg", True)
                Else
                    My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "log_level = Debug" & vbNewLine, True)
                    My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "debug_level = 2" & vbNewLine, True)
                    My.Computer.FileSystem.WriteAllText(installdir & "\FSAUA\program\fsaua.cfg", "max_dbg_size = 15000" & vbNewLine, True)
                End If

                ToolStripProgressBar1.Increment(95)
                If System.Environment.Is64BitOperatingSystem = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", "0")
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", "0")
                End If
                dbg.LogEvt("Logfile.log", "APPLY", "AUA Debugging DISABLED")
            End If
            ToolStripProgressBar1.Increment(98)
            ' StartSvc sits inside the AUA Try, so an exception in any AUA step skips the fsma
            ' start, and that case is only logged under AUA.
            dbg.StartSvc("fsma")
            dbg.LogEvt("Logfile.log", "APPLY", "Service started: FSMA")

        Catch ex As Exception
            dbg.LogEx("Logfile.log", "AUA", ex)
        End Try

        'FINALLY RESTART FS PROCESSES AND SERVICES
        Try
            ' The host service stopped near the start is started again with the same prod test.
            ' prod holds one of the two values, so exactly one start is issued. This runs even
            ' when component steps failed, because each step caught its own errors.
            If prod = "corporate" Then
                dbg.StartSvc("fsgkhs")
                dbg.LogEvt("Logfile.log", "APPLY", "Service started: FSGKHS")
            ElseIf prod = "consumer" Then
                dbg.StartSvc("fshoster")
                dbg.LogEvt("Logfile.log", "APPLY", "Service started: fshoster")
            End If
            ToolStripProgressBar1.Increment(99)
            dbg.LogEvt("Logfile.log", "APPLY", "Apply changes finished")
        Catch ex As Exception
            dbg.LogEx("Logfile.log", "APPLY", ex)
        End Try

        ' This is reached on every run not ended by an early exit, however many component steps
        ' logged errors. Resetting Value to 0 lets the next Apply count its increments up from
        ' zero again.
        Enable_Controls()
        ToolStripProgressBar1.Value = 0
    End Sub

#End Region

End Class
#End Region
