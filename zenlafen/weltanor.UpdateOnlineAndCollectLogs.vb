Imports System.Net
Imports System.IO
Imports DbgTools
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports Ionic.Zip
Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

    'Update DbgChkBoxes
    Private Sub active_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles active.Click
        'Declaring variables
        Dim nif_Checked As String
        Dim smgk_Checked As String
        Dim gkd_Checked As String
        Dim uss_Checked As String
        Dim avh_Checked As String
        Dim ccf_Checked As String
        Dim aua_Checked As String
        ' tool is used only for the closing log entry. The handler changes no settings; it only
        ' copies seven registry flags onto the seven checkboxes.
        Dim tool As dbgtool

        'Set value of variables
        nif_Checked = ""
        smgk_Checked = ""
        gkd_Checked = ""
        uss_Checked = ""
        avh_Checked = ""
        ccf_Checked = ""
        aua_Checked = ""
        tool = New dbgtool


        'Get values from registry
        If Environment.Is64BitOperatingSystem Then
            ' GetValue returns the given default, Nothing, when the key or the value is missing,
            ' and the String variable keeps that Nothing. On 64-bit Windows the flags are read
            ' from the Wow6432Node branch, which is the 32-bit view of the registry.
            nif_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "nifdbg", Nothing)
            smgk_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "smgkdbg", Nothing)
            gkd_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "gkddbg", Nothing)
            uss_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ussdbg", Nothing)
            avh_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "avhdbg", Nothing)
            ccf_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "ccfdbg", Nothing)
            aua_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg", "auadbg", Nothing)

        Else
            ' On 32-bit Windows the same value names are read directly under SOFTWARE.
            nif_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "nifdbg", Nothing)
            smgk_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "smgkdbg", Nothing)
            gkd_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "gkddbg", Nothing)
            uss_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ussdbg", Nothing)
            avh_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "avhdbg", Nothing)
            ccf_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "ccfdbg", Nothing)
            aua_Checked = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FSDBGTools\dbg", "auadbg", Nothing)
        End If

        'Update checkboxes from registry values
        If nif_Checked = "1" Then
            ' A box is ticked only for the exact text "1". Nothing, "0" or any other text clears
            ' it, because VB compares Nothing as "", so a missing flag shows as off.
            NIF.Checked = True
        Else
            NIF.Checked = False
        End If
        If smgk_Checked = "1" Then
            SMGK.Checked = True
        Else
            SMGK.Checked = False
        End If
        If gkd_Checked = "1" Then
            GKD.Checked = True
        Else
            GKD.Checked = False
        End If
        If uss_Checked = "1" Then
            USS.Checked = True
        Else
            USS.Checked = False
        End If
        If avh_Checked = "1" Then
            AVH.Checked = True
        Else
            AVH.Checked = False
        End If
        If ccf_Checked = "1" Then
            CCF.Checked = True
        Else
            CCF.Checked = False
        End If
        If aua_Checked = "1" Then
            AUA.Checked = True
        Else
            AUA.Checked = False
        End If

        ' This entry is written on every run, whether or not any flag was found.
        tool.LogEvt("Logfile.log", "UPD_DBGs", "Checkboxes updated")

    End Sub

    'Update Debug Binaries
    Private Sub updatebtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updatebtn.Click, DownloadLatestDebugBinsToolStripMenuItem.Click
        'Declaring variables
        Dim bytesDownloaded As Integer
        ' byteCounter holds the count from each Read, and bytesDownloaded holds their running
        ' total. The buffer below has an upper bound of 1023, so each Read fetches at most 1024
        ' bytes.
        Dim byteCounter As Integer
        'declare local variables
        Dim buffer(1023) As Byte

        Dim currentFolder As String = Environ("__CD__")
        Dim inst As DbgTools.dbgtool
        ' Both streams are declared outside the Try and start as Nothing, so the Catch can close
        ' whichever one was opened before a failure.
        Dim inputstream As System.IO.Stream = Nothing
        Dim ostream As System.IO.Stream = Nothing

        inst = New DbgTools.dbgtool

        ' Increment clamps the value to the bar's Maximum, so the steps in this method (20, 35,
        ' 50, 70, 75 and 99) stop at the maximum rather than overflowing. The bar is set back to 0
        ' at the end of a successful run.
        ToolStripProgressBar1.Increment(20)

        inst.LogEvt("Logfile.log", "UPDATE ", "Downloading latest binaries")

        ' While DoEvents runs in the download loop below, the disabled controls keep a second
        ' click from starting another download. Each failure path and the success path call
        ' Enable_Controls again.
        Disable_Controls()

        'Delete the old zip file if it exists
        Try
            ' If deleting fails, for example because the file is locked, the update ends here
            ' before any download starts.
            If My.Computer.FileSystem.FileExists(currentFolder & "\LatestDebugBins.zip") Then
                My.Computer.FileSystem.DeleteFile(currentFolder & "\LatestDebugBins.zip")
            End If

        Catch ex As Exception
            inst.LogEx("Logfile.log", "Update", ex)
            ' With the Buttons argument omitted, MsgBox shows only an OK button.
            MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", , "Update failed")
            Enable_Controls()
            Exit Sub
        End Try

        ToolStripProgressBar1.Increment(35)

        'Download latest debug binaries
        Try
            ' WebRequest.Create picks its implementation from the URL scheme, so the DirectCast to
            ' FtpWebRequest holds for this ftp address. The request logs in anonymously.
            Dim sourceUrl As String = "ftp://ftp.vendor.example/support/tools/debugtools/LatestDebugBins.zip"
            Dim reqObj As System.Net.FtpWebRequest
            reqObj = DirectCast(WebRequest.Create(sourceUrl), FtpWebRequest)
            reqObj.Credentials = New NetworkCredential("anonymous", "fssupportools")

            'type of operation
            reqObj.Method = WebRequestMethods.Ftp.DownloadFile
            ' GetResponse opens the connection and starts the transfer. A wrong path or a refused
            ' login throws here and goes to the Catch below.
            Dim inputstreamResponse = reqObj.GetResponse()
            'Stream object to temporary store downloaded file
            inputstream = inputstreamResponse.GetResponseStream()

            ToolStripProgressBar1.Increment(50)
            'open stream to write file
            ostream = File.Create(currentFolder & "\LatestDebugBins.zip")
            'download from FTP and save into stream
            byteCounter = 1

            'check for downloaded file
            While (byteCounter >= 1)
                ' Read returns at most buffer.Length bytes and returns 0 only at the end of the
                ' stream. byteCounter starts at 1 so the loop runs at least once. For example, a
                ' 2500-byte file could arrive as 1024, 1024 and 452 bytes; the next Read returns
                ' 0, the loop ends, and the status bar shows 2500.
                byteCounter = inputstream.Read(buffer, 0, buffer.Length)
                If byteCounter > 0 Then
                    ' Only byteCounter bytes are written, because the last chunk usually fills the
                    ' buffer only partly.
                    ostream.Write(buffer, 0, byteCounter)
                    bytesDownloaded = bytesDownloaded + byteCounter
                    mainStatusBar.Text = bytesDownloaded.ToString & " Bytes Downloaded"
                    ' DoEvents lets the form repaint the status text and the progress bar between
                    ' chunks, since the download runs on the UI thread.
                    Application.DoEvents()
                End If
            End While

            ToolStripProgressBar1.Increment(70)
            ' Closing the output stream flushes it and releases the file, which the unzip step
            ' opens by name further down.
            ostream.Close()
            inputstream.Close()

        Catch ex As Exception
            ' The streams are closed on failure so the partly written archive is not left open.
            ' The next run deletes that file before it downloads again.
            If ostream IsNot Nothing Then ostream.Close()
            If inputstream IsNot Nothing Then inputstream.Close()
            inst.LogEx("Logfile.log", "Update", ex)
            MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", , "Update failed")
            Enable_Controls()
            Exit Sub
        End Try

        '***********************************************************************************************
        'Pack new files

        ToolStripProgressBar1.Increment(75)
        inst.LogEvt("Logfile.log", "UPDATE ", "Downloading latest binaries DONE")

        Try
            ' As in the local update, an existing dbgbins folder is deleted with its contents and
            ' created again, so only files from this archive end up in it.
            If Not My.Computer.FileSystem.DirectoryExists(currentFolder & "\dbgbins\") Then
                inst.LogEvt("Logfile.log", "UPDATE ", "'dbgbins' folder does not exist: creating folder")
                My.Computer.FileSystem.CreateDirectory(currentFolder & "\dbgbins\")
            Else
                inst.LogEvt("Logfile.log", "UPDATE ", "'dbgbins' folder exists: deleting content and re-creating folder")
                My.Computer.FileSystem.DeleteDirectory(currentFolder & "\dbgbins\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                My.Computer.FileSystem.CreateDirectory(currentFolder & "\dbgbins\")
            End If

        Catch ex As Exception
            inst.LogEx("Logfile.log", "Update", ex)
            ' If the folder can't be removed, for example because a file in it is in use, the
            ' update stops and the downloaded archive stays in the current folder.
            MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", , "Update failed")
            Enable_Controls()
            Exit Sub
        End Try

        inst.LogEvt("Logfile.log", "UPDATE ", "Unzipping latest binaries")

        Try
            ' targetFolder ends with a separator, and GetFullPath keeps it. The prefix test below
            ' therefore needs the entry inside dbgbins, not in a sibling folder whose name merely
            ' starts the same way.
            Dim zipFileToOpen As String = currentFolder & "\LatestDebugBins.zip"
            Dim targetFolder As String = currentFolder & "\dbgbins\"

            ' Using disposes the ZipFile, so the archive is closed even when an entry throws.
            Using zip As ZipFile = ZipFile.Read(zipFileToOpen)
                For Each e_Zip As ZipEntry In zip
                    ' As in the local update, an entry whose path leads out of dbgbins stops the update.
                    If Not Path.GetFullPath(Path.Combine(targetFolder, e_Zip.FileName)).StartsWith(Path.GetFullPath(targetFolder), StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException("Archive entry lies outside the target folder: " & e_Zip.FileName)
                    End If
                    e_Zip.Extract(targetFolder, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using


        Catch ex As Exception
            ' A failed extraction leaves dbgbins holding the entries that were extracted before
            ' the error.
            inst.LogEx("Logfile.log", "Update", ex)
            MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", , "Update failed")
            Enable_Controls()
            Exit Sub
        End Try
        inst.LogEvt("Logfile.log", "UPDATE ", "Unzipping done")
        ToolStripProgressBar1.Increment(99)
        ' Controls are re-enabled before the modal completion message, and the bar goes back to 0
        ' afterwards for the next run.
        Enable_Controls()
        MsgBox("Debug Binaries have been updated.", , "Update Completed")
        inst.LogEvt("Logfile.log", "UPDATE ", "Updating Debug Binaries completed")
        ToolStripProgressBar1.ProgressBar.Value = 0

    End Sub

    'Collect logs
    Private Sub collect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles collect.Click, CollectLogsToolStripMenuItem.Click
        ' whatInstalled and the four install folders come from the registry and may be Nothing
        ' when a product is absent. The Catch at the end turns any failure into one message.
        Dim inst As New dbgtool
        Dim whatInstalled As String
        Dim ProductType As String
        Dim osVersion As String
        Dim regValueCL As String
        Dim tempFolder As String
        Dim exportFolderAppData As String
        Dim regValueGPC As String
        Dim consumerDir32 As String
        Dim corporateDir32 As String
        Dim consumerDir64 As String
        Dim corporateDir64 As String
        Dim versionNumber As System.Version


        Try
            'temp folders to store collected logs
            tempFolder = Environ("allusersprofile") & "\JalviBex\"
            exportFolderAppData = Environ("allusersprofile") & "\Application Data\JalviBex\"
            versionNumber = System.Environment.OSVersion.Version
            ' All four install folders are read up front, but only the one matching the product
            ' type and bitness is kept in regValueGPC.
            consumerDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\JalviBex\CCF", "InstallationFolder", Nothing)
            consumerDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\JalviBex\CCF", "InstallationFolder", Nothing)
            corporateDir64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
            corporateDir32 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex", "InstallationRootDirectory", Nothing)
            osVersion = ""
            regValueGPC = ""
            regValueCL = ""
            whatInstalled = ""
            ProductType = ""

            'find what os is installed
            If versionNumber.Major = 5 And versionNumber.Minor = 1 Then 'windows xp
                ' If Major and Minor match none of these pairs, osVersion stays empty. Both 6.2
                ' and 6.3 map to "win8_2012", so they follow the same paths later.
                osVersion = "winxp"
            ElseIf versionNumber.Major = 5 And versionNumber.Minor = 2 Then 'windows 2003 server
                osVersion = "win2003"
            ElseIf versionNumber.Major = 6 And versionNumber.Minor = 0 Then ' windows vista / windows server 2008
                osVersion = "winvista_2008"
            ElseIf versionNumber.Major = 6 And versionNumber.Minor = 1 Then 'windows 7 / windows server 2008 r2
                osVersion = "win7_2008"
            ElseIf versionNumber.Major = 6 And versionNumber.Minor = 2 Then 'windows 8 / windows server 2012
                osVersion = "win8_2012"
            ElseIf versionNumber.Major = 6 And versionNumber.Minor = 3 Then 'windows blue / windows server 2012 R2
                osVersion = "win8_2012"
            End If

            'what is installed- consumer or corporate products
            If Environment.Is64BitOperatingSystem Then
                ' On 64-bit Windows this value is read from the 32-bit view of the registry.
                whatInstalled = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)

            Else
                whatInstalled = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\PrilaNix\JalviBex\Management Agent", "InstallationDirectory", Nothing)

            End If

            ' InStr returns 0 when the text is absent or whatInstalled is Nothing, so a missing
            ' value makes the product "corporate".
            If InStr(whatInstalled, "ComputerSecurity") Then
                ProductType = "consumer"
            Else
                ProductType = "corporate"

            End If

            'find where program is installed
            If ProductType = "corporate" And Environment.Is64BitOperatingSystem Then 'for corp 64bits OS
                ' ProductType is always one of the two values here, so exactly one branch sets
                ' regValueGPC. It is still Nothing if that registry value was missing.
                regValueGPC = corporateDir64
            ElseIf ProductType = "corporate" And Not Environment.Is64BitOperatingSystem Then 'for corp 32 bits OS
                regValueGPC = corporateDir32
            ElseIf ProductType = "consumer" And Environment.Is64BitOperatingSystem Then ' for conumer 64bits OS
                regValueGPC = consumerDir64
            ElseIf ProductType = "consumer" And Not Environment.Is64BitOperatingSystem Then 'for consumer
                regValueGPC = consumerDir32
            End If

            ' InStr gives a 1-based position or 0, so the Or of the three calls is non-zero when
            ' any prefix matches; "win7_2008" gives 1 Or 0 Or 0. The second branch parses as
            ' (32-bit And winxp) Or (64-bit And win2003), because And binds tighter than Or. Any
            ' other case, such as 32-bit "win7_2008", leaves regValueCL empty, and the
            ' destinations below then become relative paths starting with "Logs\FSAV\".
            If Environment.Is64BitOperatingSystem And (InStr(osVersion, "win7") Or InStr(osVersion, "win8") Or InStr(osVersion, "winvista")) Then
                ' for 64 bits vista, win7 and win8 OS
                regValueCL = tempFolder
            ElseIf Not Environment.Is64BitOperatingSystem And osVersion = "winxp" Or Environment.Is64BitOperatingSystem And osVersion = "win2003" Then
                'for 32 bits Xp, 64 bits win 2003
                regValueCL = exportFolderAppData
            End If

            ' Every copy below overwrites an existing file. The first copy that throws skips all
            ' later copies and the diagnostics launch, and goes straight to the Catch.
            inst.LogEvt("Logfile.log", "Collect Logs ", "Collecting Logs started")
            'copy USS logs to appropriate folder
            If My.Computer.FileSystem.FileExists("C:\USSlog.txt") Then
                My.Computer.FileSystem.CopyFile("C:\USSlog.txt", regValueCL & "Logs\FSAV\USSlog.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "USS Log(s) copied")
            End If

            'copy smgk logs to appropriate folder
            If My.Computer.FileSystem.FileExists("C:\scan_log.txt") Then
                My.Computer.FileSystem.CopyFile("C:\scan_log.txt", regValueCL & "Logs\FSAV\scan_log.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "SM/GK Log(s) copied")
            End If

            'copy nif logs to appropriate folder
            If My.Computer.FileSystem.FileExists("c:\fsni_trace.txt") Then
                ' The base trace file and the numbered traces 00 to 05 are each copied only if
                ' present, so any subset of them may be missing.
                My.Computer.FileSystem.CopyFile("c:\fsni_trace.txt", regValueCL & "Logs\FSAV\fsni_trace.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace00.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace00.txt", regValueCL & "Logs\FSAV\fsni_trace00.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_00 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace01.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace01.txt", regValueCL & "Logs\FSAV\fsni_trace01.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_01 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace02.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace02.txt", regValueCL & "Logs\FSAV\fsni_trace02.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_02 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace03.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace03.txt", regValueCL & "Logs\FSAV\fsni_trace03.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_03 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace04.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace04.txt", regValueCL & "Logs\FSAV\fsni_trace04.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_04 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists("c:\fsni_trace05.txt") Then
                My.Computer.FileSystem.CopyFile("c:\fsni_trace05.txt", regValueCL & "Logs\FSAV\fsni_trace05.txt", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "NIF_05 Log(s) copied")
            End If

            'copy gkd logs to appropriate folder
            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs00.log") Then
                ' Files 00 to 07 are read from the minifilter folder under regValueGPC. When
                ' regValueGPC is Nothing, the path starts at "\Anti-Virus", which is the root of
                ' the current drive.
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs00.log", regValueCL & "Logs\FSAV\gkdbgs00.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_00 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs01.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs01.log", regValueCL & "Logs\FSAV\gkdbgs01.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_01 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs02.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs02.log", regValueCL & "Logs\FSAV\gkdbgs02.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_02 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs03.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs03.log", regValueCL & "Logs\FSAV\gkdbgs03.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_03 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs04.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs04.log", regValueCL & "Logs\FSAV\gkdbgs04.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_04 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs05.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs05.log", regValueCL & "Logs\FSAV\gkdbgs05.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_05 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs06.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs06.log", regValueCL & "Logs\FSAV\gkdbgs06.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_06 Log(s) copied")
            End If

            If My.Computer.FileSystem.FileExists(regValueGPC & "\Anti-Virus\minifilter\gkdbgs07.log") Then
                My.Computer.FileSystem.CopyFile(regValueGPC & "\Anti-Virus\minifilter\gkdbgs07.log", regValueCL & "Logs\FSAV\gkdbgs07.log", True)
                inst.LogEvt("Logfile.log", "Collect Logs ", "GKD_07 Log(s) copied")
            End If

            ' reset.log is logged as copied before the copy runs, so a failed copy still leaves
            ' that entry in the log.
            If My.Computer.FileSystem.FileExists(CurDir() & "\reset.log") Then
                inst.LogEvt("Logfile.log", "Collect Logs ", "reset.log copied")
                My.Computer.FileSystem.CopyFile(CurDir() & "\reset.log", regValueCL & "Logs\FSAV\reset.log", True)
            End If

            ' The tool's own log is copied under the name dbgtools.log. The support-tool message
            ' is logged in both branches, so it appears whether or not the copy happened.
            If My.Computer.FileSystem.FileExists(CurDir() & "\Logfile.log") Then
                inst.LogEvt("Logfile.log", "Collect Logs ", "DbgTools Log copied")
                inst.LogEvt("Logfile.log", "Collect Logs ", "Calling Support Tool to create fsdiag package")
                My.Computer.FileSystem.CopyFile(CurDir() & "\Logfile.log", regValueCL & "Logs\FSAV\dbgtools.log", True)
            Else
                inst.LogEvt("Logfile.log", "Collect Logs ", "Calling Support Tool to create fsdiag package")
            End If

            ' Process.Start returns without waiting. The final log entry therefore marks the end
            ' of this method, not the end of the launched program, whose path differs by product
            ' type.
            If ProductType = "consumer" Then
                Process.Start(regValueGPC & "\diagnostics\fsdiag.exe")
            Else
                Process.Start(regValueGPC & "\common\fsdiag.exe")
            End If

            inst.LogEvt("Logfile.log", "Collect Logs ", "FSDIAG started. Collecting logs finished.")

        Catch ex As Exception
            ' Failures here are logged under the "Update" category, the same one the update
            ' handlers use.
            inst.LogEx("Logfile.log", "Update", ex)
            MsgBox("Logs have not been collected. See logfile.log for more information or contact JalviBex Customer Care.", , "Collecting logs failed")

        End Try
    End Sub

    'open ReadMe file
    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
        ' As with the log file viewer, the file opens in its associated program only if it exists.
        ' Otherwise a message is shown and a log entry is written.
        Dim currentFolder As String = Environ("__CD__")
        Dim tool As dbgtool
        tool = New dbgtool
        If My.Computer.FileSystem.FileExists(currentFolder & "\readme.txt") Then
            System.Diagnostics.Process.Start(currentFolder & "\readme.txt")
        Else
            MsgBox("The ReadMe file could not be found.", MsgBoxStyle.Information, "File not found")
            tool.LogEvt("Logfile.log", "README ", "ReadMe File not found")
        End If
    End Sub

End Class
