' Resets the AUA/AUS data of an installed product when the ResetAUA button is clicked and the user
' confirms. It reads install folders from the registry and decides between a consumer and a
' corporate install by the agent directory. It stops if no install path is found or if the product
' reports major version 9. It then stops the single service for that install type and deletes
' files in the FSAUA cache folders and the machine TEMP fsaua.tmp folder, plus spool and FSAUS.PM
' data for some corporate layouts, recreating some folders empty. Finally it appends an entry to
' fsaua.log, restarts the service, and records progress through the status-strip bar and the
' dbgtool logs.
Imports System.IO
Imports System.ServiceProcess
Imports DbgTools

Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

#Region "RESET AUA/AUS functions"
    ''' <summary>
    ''' All work runs inside this handler on the UI thread: registry reads, service waits and file
    ''' deletions. The form stays busy until the handler returns. Choosing No at the prompt returns
    ''' without touching the controls, the bar or any service. After Yes, each exit calls
    ''' Enable_Controls and sets the bar back to 0. That covers the two product checks, the version
    ''' check and the normal end.
    ''' </summary>
    Private Sub ResetAUA_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetAUA.Click

        'Stops and wait for service FSMA
        Dim fsmasvc As New ServiceProcess.ServiceController("FSMA")
        ' Both controllers are created up front, but only the one matching ProductType is stopped
        ' and later started. The other never has a service call made on it.
        Dim fshostersvc As New ServiceProcess.ServiceController("fshoster")

        ' FSAUApath is set only in the two consumer branches below. For corporate it stays empty,
        ' so the corporate product check tests fprodpath1 alone.
        Dim FSAUApath As String
        ' agentDir is assigned in both arms of the bitness test. ProductType and InstallDIR get
        ' defaults before they are read. WFSVersion is read from the registry before its only
        ' numeric test. None of these is read unassigned.
        Dim agentDir, WFSVersion, InstallDIR, ProductType, consumerDir64, consumerDir32, corporateDir64, corporateDir32 As String
        ' Overwritten with "n/a" before the version table runs, so the bitness suffix is always
        ' appended to a real string.
        Dim OSPlatform As String = Nothing
        ' Both this and delresources_tblfile are assigned only inside the FSAUS.PM block of the
        ' first corporate layout. There each names a single file under Data\misc.
        Dim delpresentationsfile As String = Nothing

        Dim delresources_tblfile As String = Nothing
        ' Only Major and Minor are compared. For example, 6.1 picks the win7_2008 tag, and 6.3
        ' shares win8_2012 with 6.2.
        Dim osVersion As Version = Environment.OSVersion.Version
        ' The machine-wide application data folder is the root of the alternative FSAUA layout and
        ' of the preferred fsaua.log location.
        Dim CommonAppDataFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        ' The full OS name only splits the corporate path. A name containing "20", such as one
        ' ending in "Server 2012 R2 Standard", takes the second corporate branch; other names take
        ' the first.
        Dim osver As String = My.Computer.Info.OSFullName
        ' TEMP is read from the machine environment, not the user's, and the folder is appended
        ' with a trailing separator. If the machine variable is not set, the result is Nothing and
        ' the path becomes "\fsaua.tmp\", which resolves against the current drive's root.
        Dim delAuaTempFiles As String = Environment.GetEnvironmentVariable("TEMP", EnvironmentVariableTarget.Machine) & "\fsaua.tmp\"
        ' The process id as text, later left-padded with tchar to five characters. For example,
        ' "812" becomes "  812"; ids with five or more digits are left as they are.
        Dim Fprocessid = Process.GetCurrentProcess().Id.ToString
        ' Captured once at click time, before the prompt is answered. The fsaua.log entry
        ' therefore shows when the reset started, not when the entry is written after all
        ' deletions.
        Dim uLogTime As String = System.DateTime.Now.ToString("HH:mm:ss")
        ' Pad character for the process id in the fsaua.log entry.
        Dim tchar As Char = " "
        ' One logging helper serves the whole run. LogEvt and LogEx take the file name first: step
        ' headings and exceptions go to Logfile.log, and the per-file deletion record goes to
        ' reset.log.
        Dim dbgt As New dbgtool
        ' Only a Yes answer is acted on; any other result skips the whole body.
        Dim answer1 = MsgBox("Do you really want to reset AUA / AUS?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo, "JalviBex Debugging Tools")
        If answer1 = MsgBoxResult.Yes Then
            ' These start empty so that if one registry read in the Try below throws, the folders
            ' not yet read stay empty strings. The product check then rejects them.
            WFSVersion = ""
            consumerDir64 = ""
            consumerDir32 = ""
            corporateDir64 = ""
            corporateDir32 = ""

            'Get FS paths
            '**************************************************
            Try
                ' Registry.GetValue returns Nothing when the key or value is missing, and the
                ' result is converted implicitly to String. Only these four reads are inside the
                ' Try; the agentDir and version reads below are not.
                consumerDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF", "InstallationFolder", Nothing)
                ' Both the Wow6432Node and the plain keys are read whatever the bitness. The
                ' branch on ProductType and bitness below decides which value counts.
                consumerDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF", "InstallationFolder", Nothing)
                corporateDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
                corporateDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
            Catch ex As Exception
                ' A failed read is logged and the run continues. An empty folder then fails the
                ' text test further down, before any service is touched.
                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
            End Try

            ' ProductType is always overwritten by the agent test. OSPlatform keeps "n/a" for
            ' versions not in the table and only gains the suffix, giving for example "n/a_64".
            OSPlatform = "n/a"
            ProductType = "n/a"
            FSAUApath = ""
            ' InstallDIR is replaced in every combination of product type and bitness below. It
            ' can become Nothing when the chosen registry value is missing.
            InstallDIR = ""
            '**************************************************

            Me.Disable_Controls()

            ' Increment adds to the current value rather than setting it, and the bar clamps at
            ' its maximum. Starting from 0, the bar reads 3 here, 8 after the product checks and
            ' 17 once the service is stopped; the later steps push it well past 100.
            ToolStripProgressBar1.Increment(3)
            'Get Windows platform.
            If osVersion.Major = 5 And osVersion.Minor = 1 Then
                ' Major 5 with Minor 1, for example, gives "winxp". The suffix below turns it into
                ' "winxp_32" or "winxp_64".
                OSPlatform = "winxp"
            ElseIf osVersion.Major = 5 And osVersion.Minor = 2 Then
                OSPlatform = "win2003"
            ElseIf osVersion.Major = 6 And osVersion.Minor = 0 Then
                OSPlatform = "winvista_2008"
            ElseIf osVersion.Major = 6 And osVersion.Minor = 1 Then
                OSPlatform = "win7_2008"
            ElseIf osVersion.Major = 6 And osVersion.Minor = 2 Then
                OSPlatform = "win8_2012"
            ElseIf osVersion.Major = 6 And osVersion.Minor = 3 Then
                ' 6.3 maps to the same tag as 6.2, so OSPlatform does not tell the two apart.
                OSPlatform = "win8_2012"
            End If
            ' Bitness comes from the operating system, not from this process. The same property
            ' picks the Wow6432Node keys for the agent and version reads.
            If Environment.Is64BitOperatingSystem = False Then
                OSPlatform += "_32"
            ElseIf Environment.Is64BitOperatingSystem Then
                OSPlatform += "_64"
            End If


            'Check whether it is consumer of corporate platform
            If Environment.Is64BitOperatingSystem Then
                ' The agent directory is used only to decide the product type; it never becomes
                ' part of a path that is deleted.
                agentDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            Else
                agentDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)
            End If

            ' InStr returns a 1-based position, which VB treats as True when it is nonzero. If
            ' agentDir is Nothing (the key is absent), InStr returns 0 and the product counts as
            ' corporate.
            If InStr(agentDir, "ComputerSecurity") Then
                ProductType = "consumer"
            Else
                ProductType = "corporate"
            End If

            ' The four branches cover every pairing of the two product types with the two bitness
            ' values, so exactly one of them runs.
            If ProductType = "corporate" And Environment.Is64BitOperatingSystem = True Then
                ' Corporate takes the PrilaNix root directory, using Wow6432Node on 64-bit and
                ' the plain key on 32-bit.
                InstallDIR = corporateDir64
            ElseIf ProductType = "corporate" And Environment.Is64BitOperatingSystem = False Then
                InstallDIR = corporateDir32
            ElseIf ProductType = "consumer" And Environment.Is64BitOperatingSystem = True Then
                ' A consumer install uses the consumer InstallationFolder value both as InstallDIR
                ' and as the base of FSAUApath.
                InstallDIR = consumerDir64
                ' The registry folder is concatenated without a separator, so it has to end in a
                ' backslash. For example, "C:\Program Files (x86)\JalviBex\" gives "C:\Program
                ' Files (x86)\JalviBex\apps\ComputerSecurity\".
                FSAUApath = consumerDir64 & "apps\" & "ComputerSecurity\"

            ElseIf ProductType = "consumer" And Environment.Is64BitOperatingSystem = False Then
                ' Same as the 64-bit consumer case, but taken from the key without Wow6432Node.
                InstallDIR = consumerDir32
                FSAUApath = consumerDir32 & "apps\" & "ComputerSecurity\"
            End If

            ' A Nothing InstallDIR shows as an empty directory here, because string concatenation
            ' treats Nothing as empty.
            dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Installation Directory: " & InstallDIR)
            ' Only Logfile.log has been written so far; reset.log is first opened after the
            ' service is stopped.
            dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start applying changes")

            ' Only the text of these two paths is tested for "JalviBex". The files themselves are
            ' never looked up.
            Dim fprodpath2 = FSAUApath & "\Anti-Virus\fssm32.exe"
            ' Both paths append a segment that starts with a backslash, so a folder ending in a
            ' separator gives a doubled backslash. For a consumer folder this reads
            ' "...\ComputerSecurity\\Anti-Virus\...". This only affects the text test.
            Dim fprodpath1 = InstallDIR & "\Anti-Virus\fssm32.exe"
            ' Starting from 0, the bar now stands at 8 (3 + 5).
            ToolStripProgressBar1.Increment(5)
            If ProductType = "consumer" Then
                ' For consumer, both paths are built from the same registry value, so the two
                ' tests pass or fail together. A Nothing folder yields "\Anti-Virus\fssm32.exe",
                ' which has no "JalviBex" and ends the run.
                If InStr(fprodpath2, "JalviBex") = 0 Or InStr(fprodpath1, "JalviBex") = 0 Then
                    ' No service has been stopped and no file deleted at this point, so leaving
                    ' only needs the controls re-enabled and the bar cleared.
                    MsgBox("No JalviBex Installation detected." & vbCrLf & "If you have any JalviBex product installed please contact Customer Care.", MsgBoxStyle.Exclamation, "No JalviBex product found")
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "No FS product detected. Exiting application")
                    Me.Enable_Controls()
                    ToolStripProgressBar1.Value = 0
                    Exit Sub
                End If
            Else
                ' Corporate tests fprodpath1 alone because its FSAUApath is still the empty
                ' string.
                If InStr(fprodpath1, "JalviBex") = 0 Then
                    MsgBox("No JalviBex Installation detected." & vbCrLf & "If you have any JalviBex product installed please contact Customer Care.", MsgBoxStyle.Exclamation, "No JalviBex product found")
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "No FS product detected. Exiting application")
                    Me.Enable_Controls()
                    ToolStripProgressBar1.Value = 0
                    Exit Sub
                End If
            End If

            If Environment.Is64BitOperatingSystem Then
                ' The version is read only after the product check has passed, so a missing
                ' install ends the run before this key is consulted.
                WFSVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", Nothing)
            Else
                WFSVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", Nothing)
            End If

            ' This runs before any service is stopped, so leaving here never leaves the product
            ' stopped. Only the major version counts: a missing registry value gives Nothing, Val
            ' returns 0 and the check passes.
            If Int(Val(WFSVersion)) = 9 Then
                ' Val stops at the first character that cannot continue a number. "9.30.1234"
                ' gives 9.3, Int gives 9, and the run ends here; "10.50" gives 10 and the reset
                ' goes on.
                MsgBox("Unsupported JalviBex Installation detected." & vbCrLf & "JalviBex products version 9 are not supported by this tool.", MsgBoxStyle.Exclamation, "Unsupported JalviBex product found")
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "JalviBex product version 9 detected. Exiting application")
                Me.Enable_Controls()
                ToolStripProgressBar1.Value = 0
                Exit Sub
            End If


            ' Only one service is stopped, chosen by ProductType. It stays stopped through every
            ' deletion below and is started again only after the fsaua.log entry. A service that
            ' is already stopped or not installed can't be stopped: that is logged and the reset
            ' goes on.
            Try
                ' ProductType is always one of these two values by now, so exactly one service is
                ' addressed.
                If ProductType = "corporate" Then
                    fsmasvc.Stop()
                    ' WaitForStatus has no timeout here. The handler does not go on to the
                    ' deletions until FSMA reports Stopped.
                    fsmasvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Service stopped: FSMA")
                ElseIf ProductType = "consumer" Then
                    fshostersvc.Stop()
                    ' Same wait with no time limit as for FSMA, here for fshoster.
                    fshostersvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Service stopped: fshoster")
                End If
            Catch ex As Exception
                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
            End Try

            ' Starting from 0, the bar now reads 17 (3 + 5 + 9).
            ToolStripProgressBar1.Increment(9)
            ' Corporate has three layouts. The OS name test picks the first; when the name
            ' contains "20", the location of the content folder picks one of the other two.
            ' Consumer has a single layout under the application data folder.
            If ProductType = "corporate" Then
                ' InStr gives 0 when "20" is absent, so only OS names without those two characters
                ' take this branch. It is also the only branch that clears FSAUS.PM data.
                If InStr(osver, "20") = 0 Then

                    ' Only this branch stamps the reset.log opening line with the UTC time; the
                    ' other three write a plain opening line.
                    dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Reset.log opened at (UTC) " & (Now.ToUniversalTime))
                    'Borrar archivos extras del TEMP
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Temp folder")
                    ' A missing fsaua.tmp simply skips this pass, as a missing folder does in each
                    ' pass below.
                    If My.Computer.FileSystem.DirectoryExists(delAuaTempFiles) Then

                        ' AllDirectories lists files in every subfolder too, but only files are
                        ' deleted, so the subfolder tree under fsaua.tmp stays. Unlike the FSAUA
                        ' listings, this call is not wrapped in its own If that falls back to an
                        ' empty array.
                        Dim uauaTempfilestodelete As String() = System.IO.Directory.GetFiles(delAuaTempFiles, "*.*", System.IO.SearchOption.AllDirectories)

                        For Each filestodeletetmp As String In uauaTempfilestodelete
                            Try
                                ' Each file gets its own Try, so a locked or read-only file is
                                ' logged to Logfile.log and the loop moves on. Only deletes that
                                ' returned without error reach reset.log.
                                File.Delete(filestodeletetmp)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & filestodeletetmp)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next
                    End If
                    ' Starting from 0, the bar now reads 37 (17 + 20).
                    ToolStripProgressBar1.Increment(20)
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/Content folder")
                    ' InstallDIR has already passed the "JalviBex" text test. For example,
                    ' "C:\Program Files\JalviBex" gives "C:\Program
                    ' Files\JalviBex\FSAUA\content\".
                    Dim auacontentfolder = InstallDIR & "\FSAUA\content\"
                    ' A missing folder gives no files. The array is a snapshot taken before any
                    ' deletion.
                    Dim contentfilestodelete As String() = If(Directory.Exists(auacontentfolder), System.IO.Directory.GetFiles(auacontentfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                    ' The per-file pass leaves a "Deleted:" line for each listed file. The folder
                    ' removal below then takes the subfolders and anything this pass could not
                    ' delete.
                    For Each acfilestodelete As String In contentfilestodelete
                        Try
                            File.Delete(acfilestodelete)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & acfilestodelete)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next

                    ' The file pass never removes the folder itself, so this test normally
                    ' succeeds whenever the folder existed at the start.
                    If My.Computer.FileSystem.DirectoryExists(InstallDIR & "\FSAUA\content\") Then
                        Try
                            ' DeleteAllContents removes the folder with its whole tree, and
                            ' CreateDirectory then leaves it present but empty. If the delete
                            ' throws, the create in the same Try is skipped and only the exception
                            ' is logged.
                            My.Computer.FileSystem.DeleteDirectory(InstallDIR & "\FSAUA\content\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                            My.Computer.FileSystem.CreateDirectory(InstallDIR & "\FSAUA\content\")
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: Content Folder")
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: Content Folder")
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    End If

                    'Borrar archivos extras del Header
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/header folder")
                    ' In this layout the header folder is cleared both file by file and by
                    ' delete-and-recreate, like content. The other corporate layouts and consumer
                    ' only delete its files.
                    Dim auaheaderfolder = InstallDIR & "\FSAUA\header\"
                    Dim headerfilestodelete As String() = If(Directory.Exists(auaheaderfolder), System.IO.Directory.GetFiles(auaheaderfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                    For Each ahfilestodelete As String In headerfilestodelete
                        Try
                            File.Delete(ahfilestodelete)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & ahfilestodelete)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next

                    If My.Computer.FileSystem.DirectoryExists(InstallDIR & "\FSAUA\header\") Then
                        Try
                            My.Computer.FileSystem.DeleteDirectory(InstallDIR & "\FSAUA\header\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                            My.Computer.FileSystem.CreateDirectory(InstallDIR & "\FSAUA\header\")
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: Header Folder")
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: Header Folder")
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    End If

                    ' Starting from 0, this brings the bar to 67 (37 + 30).
                    ToolStripProgressBar1.Increment(30)
                    'Borrar archivos segmentation_rules de FSAUA
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/segmentation_rules folder")
                    ' For segmentation_rules, installation_status and Common\Spool only files are
                    ' deleted; the folders and any empty subfolders remain.
                    Dim auasegmentationfolder = InstallDIR & "\FSAUA\segmentation_rules\"
                    Dim asegmentationfilestodelete As String() = If(Directory.Exists(auasegmentationfolder), System.IO.Directory.GetFiles(auasegmentationfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                    For Each asegmentationtodelete As String In asegmentationfilestodelete
                        Try
                            File.Delete(asegmentationtodelete)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & asegmentationtodelete)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next

                    'Borrar archivos installation_status de FSAUA
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/installation_status folder")
                    Dim instatsfolder = InstallDIR & "\FSAUA\installation_status\"
                    Dim instatsfilestodelete As String() = If(Directory.Exists(instatsfolder), System.IO.Directory.GetFiles(instatsfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                    For Each instatstodelete As String In instatsfilestodelete
                        Try
                            File.Delete(instatstodelete)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & instatstodelete)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next
                    ' The running total now passes 100, so from here on the bar simply stays at
                    ' its maximum.
                    ToolStripProgressBar1.Increment(40)
                    'Borrar archivos de Common/Spool
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Common/Spool folder")
                    ' Spool is taken from InstallDIR in every corporate layout and has no consumer
                    ' counterpart.
                    Dim spoolfolder = InstallDIR & "\Common\Spool\"
                    Dim spoolfilestodelete As String() = If(Directory.Exists(spoolfolder), System.IO.Directory.GetFiles(spoolfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                    For Each spoolfiletodelete As String In spoolfilestodelete
                        Try
                            File.Delete(spoolfiletodelete)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & spoolfiletodelete)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next

                    'Borrar archivos de \FSAUS.PM\Data
                    If My.Computer.FileSystem.DirectoryExists(InstallDIR & "\FSAUS.PM\") Then

                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUS.PM\Data folder")
                        ' Only Data\db is cleared recursively. Elsewhere under Data, only the two
                        ' misc files below are removed.
                        Dim datadbfolder = InstallDIR & "\FSAUS.PM\Data\db\"
                        Dim datadbfilestodelete As String() = If(Directory.Exists(datadbfolder), System.IO.Directory.GetFiles(datadbfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each datadbtodelete As String In datadbfilestodelete
                            Try
                                File.Delete(datadbtodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & datadbtodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        ' The db folder is recreated empty, in the same way as the FSAUA content
                        ' folder.
                        If My.Computer.FileSystem.DirectoryExists(InstallDIR & "\FSAUS.PM\Data\db\") Then
                            Try
                                My.Computer.FileSystem.DeleteDirectory(InstallDIR & "\FSAUS.PM\Data\db\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                                My.Computer.FileSystem.CreateDirectory(InstallDIR & "\FSAUS.PM\Data\db\")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: \FSAUS.PM\Data\db\ Folder")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: \FSAUS.PM\Data\db\ Folder")
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        End If

                        ' File.Delete does not throw for an absent file, so the "Deleted:" line is
                        ' written whether or not it existed. It does throw when Data\misc itself
                        ' is missing, and then only the exception is logged.
                        delresources_tblfile = InstallDIR & "\FSAUS.PM\Data\misc\resources_tbl"
                        Try
                            File.Delete(delresources_tblfile)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & delresources_tblfile)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                        ToolStripProgressBar1.Increment(50)
                        ' Same handling as resources_tbl: a missing file is still logged as
                        ' deleted.
                        delpresentationsfile = InstallDIR & "\FSAUS.PM\Data\misc\presentations"
                        Try
                            File.Delete(delpresentationsfile)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & delpresentationsfile)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    End If


                    ' Products with WFS the version 10
                Else
                    ' Re-reads the same value with the same bitness rule as the version check
                    ' before the service stop.
                    If Environment.Is64BitOperatingSystem Then
                        WFSVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", Nothing)
                    Else
                        WFSVersion = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\FSAVCSIN", "CurrentVersion", Nothing)
                    End If

                    ' This choice of layout decides where the FSAUA folders are taken from:
                    ' ProgramData\JalviBex if its content folder exists, otherwise InstallDIR.
                    If My.Computer.FileSystem.DirectoryExists(CommonAppDataFolder & "\JalviBex\FSAUA\content\") Then

                        ' This layout takes every FSAUA folder from the application data folder
                        ' but still takes Common\Spool from InstallDIR.
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Reset.log opened")
                        'Borrar archivos extras del TEMP

                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Temp folder")
                        ' The fsaua.tmp pass is the same in all four layouts, including its
                        ' unconditional listing once the folder exists.
                        If My.Computer.FileSystem.DirectoryExists(delAuaTempFiles) Then

                            Dim uauaTempfilestodelete As String() = System.IO.Directory.GetFiles(delAuaTempFiles, "*.*", System.IO.SearchOption.AllDirectories)

                            For Each filestodeletetmp As String In uauaTempfilestodelete
                                Try
                                    File.Delete(filestodeletetmp)
                                    dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & filestodeletetmp)
                                Catch ex As Exception
                                    dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                                End Try
                            Next
                        End If
                        ToolStripProgressBar1.Increment(20)
                        'Borrar archivos extras del Content
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/Content folder")
                        ' The content folder exists here, since its existence selected this
                        ' branch. Its files are listed, then the folder is recreated.
                        Dim auacontentfolder = CommonAppDataFolder & "\JalviBex\FSAUA\content\"
                        Dim contentfilestodelete As String() = If(Directory.Exists(auacontentfolder), System.IO.Directory.GetFiles(auacontentfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each acfilestodelete As String In contentfilestodelete
                            Try
                                File.Delete(acfilestodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & acfilestodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        ' The folder is removed with its tree and recreated empty, as in the other
                        ' layouts; a failure skips the recreate.
                        If My.Computer.FileSystem.DirectoryExists(CommonAppDataFolder & "\JalviBex\FSAUA\content\") Then
                            Try
                                My.Computer.FileSystem.DeleteDirectory(CommonAppDataFolder & "\JalviBex\FSAUA\content\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                                My.Computer.FileSystem.CreateDirectory(CommonAppDataFolder & "\JalviBex\FSAUA\content\")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: Content Folder")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: Content Folder")
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        End If

                        'Borrar archivos extras del Header
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/header folder")
                        ' Header files are deleted, but in this layout the header folder is not
                        ' removed and recreated.
                        Dim auaheaderfolder = CommonAppDataFolder & "\JalviBex\FSAUA\header\"
                        Dim headerfilestodelete As String() = If(Directory.Exists(auaheaderfolder), System.IO.Directory.GetFiles(auaheaderfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each ahfilestodelete As String In headerfilestodelete
                            Try
                                File.Delete(ahfilestodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & ahfilestodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/segmentation_rules folder")
                        ' This layout adds 35 here where the first corporate layout added 30;
                        ' either way the bar is at or near its maximum.
                        ToolStripProgressBar1.Increment(35)
                        'Borrar archivos segmentation_rules de FSAUA
                        Dim auasegmentationfolder = CommonAppDataFolder & "\JalviBex\FSAUA\segmentation_rules\"
                        Dim asegmentationfilestodelete As String() = If(Directory.Exists(auasegmentationfolder), System.IO.Directory.GetFiles(auasegmentationfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each asegmentationtodelete As String In asegmentationfilestodelete
                            Try
                                File.Delete(asegmentationtodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & asegmentationtodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        'Borrar archivos installation_status de FSAUA
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/installation_status folder")
                        Dim instatsfolder = CommonAppDataFolder & "\JalviBex\FSAUA\installation_status\"
                        Dim instatsfilestodelete As String() = If(Directory.Exists(instatsfolder), System.IO.Directory.GetFiles(instatsfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each instatstodelete As String In instatsfilestodelete
                            Try
                                File.Delete(instatstodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & instatstodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next
                        ToolStripProgressBar1.Increment(45)
                        'Borrar archivos de Common/Spool
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Common/Spool folder")
                        ' Spool still comes from InstallDIR, not from the application data folder,
                        ' even though the FSAUA folders above do not.
                        Dim spoolfolder = InstallDIR & "\Common\Spool\"
                        Dim spoolfilestodelete As String() = If(Directory.Exists(spoolfolder), System.IO.Directory.GetFiles(spoolfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each spoolfiletodelete As String In spoolfilestodelete
                            Try
                                File.Delete(spoolfiletodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & spoolfiletodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next
                        ' Products with WFS the version 8 & 9
                    Else
                        ' Chosen when the application data content folder is missing. Every folder
                        ' then comes from InstallDIR, as in the first corporate layout, but
                        ' without the FSAUS.PM step or a header recreate.
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Reset.log opened")
                        'Borrar archivos extras del TEMP
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Temp folder")
                        If My.Computer.FileSystem.DirectoryExists(delAuaTempFiles) Then

                            Dim uauaTempfilestodelete As String() = System.IO.Directory.GetFiles(delAuaTempFiles, "*.*", System.IO.SearchOption.AllDirectories)

                            For Each filestodeletetmp As String In uauaTempfilestodelete
                                Try
                                    File.Delete(filestodeletetmp)
                                    dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & filestodeletetmp)
                                Catch ex As Exception
                                    dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                                End Try
                            Next
                        End If
                        ToolStripProgressBar1.Increment(20)
                        'Borrar archivos extras del Content
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/Content folder")
                        Dim auacontentfolder = InstallDIR & "\FSAUA\content\"
                        ' The layout without ProgramData uses InstallDIR for every folder.
                        Dim contentfilestodelete As String() = If(Directory.Exists(auacontentfolder), System.IO.Directory.GetFiles(auacontentfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each acfilestodelete As String In contentfilestodelete
                            Try
                                File.Delete(acfilestodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & acfilestodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        If My.Computer.FileSystem.DirectoryExists(InstallDIR & "\FSAUA\content\") Then
                            Try
                                My.Computer.FileSystem.DeleteDirectory(InstallDIR & "\FSAUA\content\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                                My.Computer.FileSystem.CreateDirectory(InstallDIR & "\FSAUA\content\")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: Content Folder")
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: Content Folder")
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        End If

                        'Borrar archivos extras del Header
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/header folder")
                        ' As in the application data layout, the header folder is kept and only
                        ' its files go.
                        Dim auaheaderfolder = InstallDIR & "\FSAUA\header\"
                        Dim headerfilestodelete As String() = If(Directory.Exists(auaheaderfolder), System.IO.Directory.GetFiles(auaheaderfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each ahfilestodelete As String In headerfilestodelete
                            Try
                                File.Delete(ahfilestodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & ahfilestodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        'Borrar archivos segmentation_rules de FSAUA
                        ToolStripProgressBar1.Increment(35)
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/segmentation_rules folder")
                        Dim auasegmentationfolder = InstallDIR & "\FSAUA\segmentation_rules\"
                        ' A missing folder gives an empty array, so the loop below does nothing
                        ' rather than throwing.
                        Dim asegmentationfilestodelete As String() = If(Directory.Exists(auasegmentationfolder), System.IO.Directory.GetFiles(auasegmentationfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each asegmentationtodelete As String In asegmentationfilestodelete
                            Try
                                File.Delete(asegmentationtodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & asegmentationtodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        'Borrar archivos installation_status de FSAUA
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/installation_status folder")
                        Dim instatsfolder = InstallDIR & "\FSAUA\installation_status\"
                        Dim instatsfilestodelete As String() = If(Directory.Exists(instatsfolder), System.IO.Directory.GetFiles(instatsfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each instatstodelete As String In instatsfilestodelete
                            Try
                                File.Delete(instatstodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & instatstodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next
                        dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Common/Spool folder")
                        ToolStripProgressBar1.Increment(40)
                        'Borrar archivos de Common/Spool
                        Dim spoolfolder = InstallDIR & "\Common\Spool\"
                        Dim spoolfilestodelete As String() = If(Directory.Exists(spoolfolder), System.IO.Directory.GetFiles(spoolfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                        For Each spoolfiletodelete As String In spoolfilestodelete
                            Try
                                File.Delete(spoolfiletodelete)
                                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & spoolfiletodelete)
                            Catch ex As Exception
                                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                            End Try
                        Next

                        ' Only this corporate layout adds a final step of 50 before the common
                        ' closing lines.
                        ToolStripProgressBar1.Increment(50)
                    End If
                End If
            ElseIf ProductType = "consumer" Then
                ' Consumer always uses the application data paths without checking that the layout
                ' exists. Missing folders give empty file lists, and the content recreate is
                ' skipped by its own test.
                dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Reset.log opened")
                'Borrar archivos extras del TEMP
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from Temp folder")
                If My.Computer.FileSystem.DirectoryExists(delAuaTempFiles) Then

                    Dim uauaTempfilestodelete As String() = System.IO.Directory.GetFiles(delAuaTempFiles, "*.*", System.IO.SearchOption.AllDirectories)

                    For Each filestodeletetmp As String In uauaTempfilestodelete
                        Try

                            File.Delete(filestodeletetmp)
                            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & filestodeletetmp)
                        Catch ex As Exception
                            dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                        End Try
                    Next
                End If
                ToolStripProgressBar1.Increment(20)
                'Borrar archivos extras del Content
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/Content folder")
                ' A missing folder gives no files. The DirectoryExists test below guards the
                ' delete-and-recreate step.
                Dim auacontentfolder = CommonAppDataFolder & "\JalviBex\FSAUA\content\"
                ' The listing is a snapshot, so files written by another process after this call
                ' are left for the folder removal below.
                Dim contentfilestodelete As String() = If(Directory.Exists(auacontentfolder), System.IO.Directory.GetFiles(auacontentfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                For Each acfilestodelete As String In contentfilestodelete
                    Try
                        File.Delete(acfilestodelete)
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & acfilestodelete)
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try
                Next

                ' Content is the only consumer folder that is removed and recreated; header,
                ' segmentation_rules and installation_status keep their folders.
                If My.Computer.FileSystem.DirectoryExists(CommonAppDataFolder & "\JalviBex\FSAUA\content\") Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory(CommonAppDataFolder & "\JalviBex\FSAUA\content\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                        My.Computer.FileSystem.CreateDirectory(CommonAppDataFolder & "\JalviBex\FSAUA\content\")
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: Content Folder")
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Re-Created: Content Folder")
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try
                End If

                'Borrar archivos extras del Header
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/header folder")
                ' Header files only; the folder itself stays, as in the second and third corporate
                ' layouts.
                Dim auaheaderfolder = CommonAppDataFolder & "\JalviBex\FSAUA\header\"
                Dim headerfilestodelete As String() = If(Directory.Exists(auaheaderfolder), System.IO.Directory.GetFiles(auaheaderfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                For Each ahfilestodelete As String In headerfilestodelete
                    Try
                        File.Delete(ahfilestodelete)
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & ahfilestodelete)
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try
                Next
                ToolStripProgressBar1.Increment(30)
                'Borrar archivos segmentation_rules de FSAUA
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/segmentation_rules folder")
                Dim auasegmentationfolder = CommonAppDataFolder & "\JalviBex\FSAUA\segmentation_rules\"
                ' Files under nested subfolders are included by AllDirectories; the emptied
                ' subfolders remain.
                Dim asegmentationfilestodelete As String() = If(Directory.Exists(auasegmentationfolder), System.IO.Directory.GetFiles(auasegmentationfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                For Each asegmentationtodelete As String In asegmentationfilestodelete
                    Try
                        File.Delete(asegmentationtodelete)
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & asegmentationtodelete)
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try
                Next

                'Borrar archivos installation_status de FSAUA
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Start deleting files from FSAUA/installation_status folder")
                Dim instatsfolder = CommonAppDataFolder & "\JalviBex\FSAUA\installation_status\"
                Dim instatsfilestodelete As String() = If(Directory.Exists(instatsfolder), System.IO.Directory.GetFiles(instatsfolder, "*.*", System.IO.SearchOption.AllDirectories), New String() {})

                For Each instatstodelete As String In instatsfilestodelete
                    Try
                        File.Delete(instatstodelete)
                        dbgt.LogEvt("reset.log", "RESET AUA/AUS", "Deleted: " & instatstodelete)
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try
                Next
                ' Consumer ends its pass here. No spool or FSAUS.PM step follows, and InstallDIR
                ' is not used for any deletion.
                ToolStripProgressBar1.Increment(45)
            End If


            ' These two lines close reset.log for every product type, after whichever deletion
            ' pass ran.
            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "RESET AUA/AUS Done deleting files")
            dbgt.LogEvt("reset.log", "RESET AUA/AUS", "### Reset.log closed ###")
            ' Like the increments before it, this only keeps the bar at its maximum.
            ToolStripProgressBar1.Increment(60)
            ' Everything from the log entry to the service start is inside this Try. If Start or
            ' the wait throws, the later progress steps and the finished line are skipped. The
            ' lines after End Try still re-enable the controls and clear the bar.
            Try
                If ProductType = "corporate" Then

                    ' The ProgramData log is preferred if it exists. Otherwise the entry goes to
                    ' InstallDIR\FSAUA\fsaua.log, which WriteAllText creates if only the folder is
                    ' there. A failed write is logged and FSMA is still started again.
                    Try
                        ' The application data log is used only when that file already exists, so
                        ' this call never creates it there.
                        If My.Computer.FileSystem.FileExists(CommonAppDataFolder & "\JalviBex\Logs\FSAUA\fsaua.log") Then
                            ' WriteAllText with True appends to the file and adds no line break of
                            ' its own. The entry is "[", the padded id, "]", the first three
                            ' characters of the localized weekday name, a space, the first three
                            ' of the month name, the day number, the click time, the year and the
                            ' fixed marker text.
                            My.Computer.FileSystem.WriteAllText(CommonAppDataFolder & "\JalviBex\Logs\FSAUA\fsaua.log", "[" & Fprocessid.PadLeft(5, tchar) & "]" & (WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString), False, FirstDayOfWeek.Sunday)).Substring(0, 3) & " " & (MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString))).Substring(0, 3) & " " & DateAndTime.Day(My.Computer.Clock.LocalTime.Date.ToShortDateString) & " " & (uLogTime) & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  ### JalviBex Debugging Tools AUA Reset has been executed ###", True)
                        Else
                            ' The date goes through ToShortDateString and back through Weekday,
                            ' Month and Day, which convert that string under the current culture;
                            ' Year reads the Date directly. The entry is the same as above, only
                            ' the target file differs.
                            My.Computer.FileSystem.WriteAllText(InstallDIR & "\FSAUA\fsaua.log", "[" & Fprocessid.PadLeft(5, tchar) & "]" & (WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString), False, FirstDayOfWeek.Sunday)).Substring(0, 3) & " " & (MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString))).Substring(0, 3) & " " & DateAndTime.Day(My.Computer.Clock.LocalTime.Date.ToShortDateString) & " " & (uLogTime) & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  ### JalviBex Debugging Tools AUA Reset has been executed ###", True)
                        End If
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try

                    ' FSMA is started after the log write, whether or not the write succeeded,
                    ' because that Try is closed above.
                    fsmasvc.Start()
                    ToolStripProgressBar1.Increment(70)
                    ' Another wait with no timeout. If FSMA never reaches Running, the handler
                    ' stays here and the controls stay disabled.
                    fsmasvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
                    ToolStripProgressBar1.Increment(80)
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Service started: FSMA")

                ElseIf ProductType = "consumer" Then

                    ' As in the corporate branch, a failed log write here is logged and fshoster
                    ' is still started again.
                    Try
                        If My.Computer.FileSystem.FileExists(CommonAppDataFolder & "\JalviBex\Logs\FSAUA\fsaua.log") Then
                            ' Same entry format and same choice of target file as the corporate
                            ' branch.
                            My.Computer.FileSystem.WriteAllText(CommonAppDataFolder & "\JalviBex\Logs\FSAUA\fsaua.log", "[" & Fprocessid.PadLeft(5, tchar) & "]" & (WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString), False, FirstDayOfWeek.Sunday)).Substring(0, 3) & " " & (MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString))).Substring(0, 3) & " " & DateAndTime.Day(My.Computer.Clock.LocalTime.Date.ToShortDateString) & " " & (uLogTime) & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  ### JalviBex Debugging Tools AUA Reset has been executed ###", True)
                        Else
                            My.Computer.FileSystem.WriteAllText(InstallDIR & "\FSAUA\fsaua.log", "[" & Fprocessid.PadLeft(5, tchar) & "]" & (WeekdayName(Weekday(My.Computer.Clock.LocalTime.Date.ToShortDateString), False, FirstDayOfWeek.Sunday)).Substring(0, 3) & " " & (MonthName(Month(My.Computer.Clock.LocalTime.Date.ToShortDateString))).Substring(0, 3) & " " & DateAndTime.Day(My.Computer.Clock.LocalTime.Date.ToShortDateString) & " " & (uLogTime) & " " & Year(My.Computer.Clock.LocalTime.Date) & "(4):  ### JalviBex Debugging Tools AUA Reset has been executed ###", True)
                        End If
                    Catch ex As Exception
                        dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
                    End Try

                    ' fshoster is started only on the consumer path, matching the earlier stop.
                    fshostersvc.Start()
                    ToolStripProgressBar1.Increment(70)
                    ' Waits without a time limit for fshoster to report Running before the
                    ' finished line is logged.
                    fshostersvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
                    ToolStripProgressBar1.Increment(80)
                    dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Service started: fshoster")
                End If

                ' Steps 70, 80 and 90 run only after a successful start. By this point the bar is
                ' already at its maximum in every layout.
                ToolStripProgressBar1.Increment(90)
                dbgt.LogEvt("Logfile.log", "RESET AUA/AUS ", "Reset AUA/AUS finished")
            Catch ex As Exception
                dbgt.LogEx("Logfile.log", "RESET AUA/AUS", ex)
            End Try
            ' This Increment is followed at once by setting Value to 0, so the bar ends empty
            ' either way.
            ToolStripProgressBar1.Increment(100)
            ' Runs whether or not the restart Try caught an exception, re-enabling the controls
            ' that Disable_Controls turned off at the start.
            Me.Enable_Controls()
            ToolStripProgressBar1.Value = 0
        End If
    End Sub
#End Region

End Class
