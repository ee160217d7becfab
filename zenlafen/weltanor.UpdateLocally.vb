' Lets the user replace the debug binaries from a local archive. The update handler first deletes
' any old LatestDebugBins.zip in the folder named by the __CD__ environment variable. It then
' copies the archive the user picks there, empties or creates the dbgbins subfolder, and extracts
' every entry into it. The form's controls stay disabled from the start until Enable_Controls runs
' on the exit paths. Progress is shown on ToolStripProgressBar1 and each step or exception is
' written through dbgtool to Logfile.log. A second handler opens Logfile.log from the same folder.
Imports DbgTools
Imports System.IO
Imports System.ServiceProcess
Imports Ionic.Zip

Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The updateLocalBtn button and the UpdateBinsLocal menu item both run this same update.
    ''' </summary>
    Private Sub updateLocalBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles updateLocalBtn.Click, UpdateBinsLocal.Click
        'VARIABLES & CLASSES
        Dim varCD As String = Environ("__CD__") 'finding out the current working directory
        ' A new logger per click; every log call in this method writes to Logfile.log.
        Dim dbg As New dbgtool()


        ' Disables the controls first so the update cannot be started twice while it runs; each
        ' exit path below calls Enable_Controls to undo this.
        Call Disable_Controls()
        ToolStripProgressBar1.Increment(25)
        dbg.LogEvt("Logfile.log", "UPDATE ", "Updating latest binaries from local source")

        'deleting LatestDebugBins.zip if its present
        Try
            ' The old copy is removed because File.Copy further down does not overwrite. If this
            ' delete fails, it is only logged, and the later copy then throws and ends the update.
            If My.Computer.FileSystem.FileExists(varCD & "\LatestDebugBins.zip") = True Then
                My.Computer.FileSystem.DeleteFile(varCD & "\LatestDebugBins.zip")
            End If
        Catch ex As Exception
            dbg.LogEx("Logfile.log", "Update", ex)
        End Try

        '------ Open File Dialog for LatestDebugBins.zip ------'
        Dim OpenFileDialog1 As New OpenFileDialog
        ' Stays empty when the dialog is cancelled. The name check below then finds no match, so
        ' cancelling is reported as a failed update.
        Dim filePath As String = ""
        With OpenFileDialog1
            .Title = "Open LatestDebugBins.zip file..."
            .InitialDirectory = "C:\"
            .Filter = "All files (*.*)|*.*|All Files (*.*)|*.*"
            .FilterIndex = 2
            .RestoreDirectory = True
        End With

        If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            filePath = OpenFileDialog1.FileName
        End If
        'RUNS STRING CHECK: IF FOUND IN STRING RUNS FILE COPY/MOVE
        If InStr(filePath, "LatestDebugBins.zip") > 0 Then
            Try
                ' Copies without overwrite into the working folder. The extraction reads the
                ' archive from that fixed path, not from where the user picked it.
                File.Copy(filePath, varCD & "\LatestDebugBins.zip")
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "Update", ex)
                MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", MsgBoxStyle.OkOnly, "Update failed")
                Call Enable_Controls()
                ' Every early exit resets the progress bar to 0 and re-enables the controls,
                ' leaving the form ready for another try.
                ToolStripProgressBar1.ProgressBar.Value = 0
                Exit Sub
            End Try
        Else
            dbg.LogEvt("Logfile.log", "UPDATE ", "- ERROR - Given File does not meet requirements for Debug Binary Update File")
            MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", MsgBoxStyle.OkOnly, "Update failed")
            Call Enable_Controls()
            ToolStripProgressBar1.ProgressBar.Value = 0
            Exit Sub
        End If


        ' Checks that the copy step really left the archive in place before the old binaries are
        ' touched.
        If My.Computer.FileSystem.FileExists(varCD & "\LatestDebugBins.zip") = True Then
            Try
                If My.Computer.FileSystem.DirectoryExists(varCD & "\dbgbins\") = False Then
                    dbg.LogEvt("Logfile.log", "UPDATE ", "'dbgbins' folder does not exist: creating folder")
                    My.Computer.FileSystem.CreateDirectory(varCD & "\dbgbins\")
                Else
                    dbg.LogEvt("Logfile.log", "UPDATE ", "'dbgbins' folder exists: deleting content and re-creating folder")
                    ' Deleting and recreating the folder means no files from an earlier update
                    ' survive next to the new ones.
                    My.Computer.FileSystem.DeleteDirectory(varCD & "\dbgbins\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(varCD & "\dbgbins\")
                End If
            Catch ex As Exception
                dbg.LogEx("Logfile.log", "Update", ex)
                MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", MsgBoxStyle.OkOnly, "Update failed")
                Call Enable_Controls()
                ToolStripProgressBar1.ProgressBar.Value = 0
                Exit Sub
            End Try
            ToolStripProgressBar1.Increment(70)
            dbg.LogEvt("Logfile.log", "UPDATE ", "Unzipping latest binaries")
            Dim ZipFileToExtract As String
            Dim DirectoryToExtractTo As String
            Try
                'extract code
                ZipFileToExtract = varCD & "\LatestDebugBins.zip"
                DirectoryToExtractTo = varCD & "\dbgbins\"
                Using Zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZipFileToExtract)
                    Dim e1 As ZipEntry
                    ' The full path gets a trailing separator so the prefix test below cannot
                    ' match a sibling folder. For example, a base of C:\app\dbgbins would also be
                    ' a prefix of C:\app\dbgbins2\x.dll.
                    Dim baseFullPath As String = Path.GetFullPath(DirectoryToExtractTo)
                    If Not baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                        baseFullPath &= Path.DirectorySeparatorChar
                    End If
                    ' here, we extract every entry
                    For Each e1 In Zip1
                        ' Each entry is resolved to its absolute target path. An entry named
                        ' ../evil.dll resolves to C:\app\evil.dll, which does not start with
                        ' C:\app\dbgbins\, so the loop throws. The Catch below then reports the
                        ' failure, while entries already extracted stay on disk.
                        Dim entryFullPath As String = Path.GetFullPath(Path.Combine(baseFullPath, e1.FileName.Replace("/"c, Path.DirectorySeparatorChar)))
                        If Not entryFullPath.StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("Archive entry lies outside the target folder: " & e1.FileName)
                        End If
                        ' Existing files are overwritten without prompting, since an entry can
                        ' repeat a file name already extracted.
                        e1.Extract(DirectoryToExtractTo, ExtractExistingFileAction.OverwriteSilently)
                    Next
                End Using
                dbg.LogEvt("Logfile.log", "UPDATE ", "Unzipping done")

                ToolStripProgressBar1.Increment(99)
                MsgBox("Debug Binaries have been updated.", MsgBoxStyle.OkOnly, "Update Completed")
                dbg.LogEvt("Logfile.log", "UPDATE ", "Updating Debug Binaries from local source completed")

            Catch ex As Exception
                dbg.LogEx("Logfile.log", "Update", ex)
                MsgBox("Debug Binaries have not been updated. See logfile.log for more information or contact JalviBex Customer Care.", MsgBoxStyle.OkOnly, "Update failed")
                Call Enable_Controls()
            End Try
            ' Runs after both success and a caught extraction error, so the controls are
            ' re-enabled in either case.
            Call Enable_Controls()
            ToolStripProgressBar1.ProgressBar.Value = 0
        Else
            Call Enable_Controls()
            MsgBox("Local Debug Binaries have not been found.", MsgBoxStyle.OkOnly, "Update failed")
            dbg.LogEvt("Logfile.log", "UPDATE ", "Updating Debug Binaries from local source failed: LatestDebugBins.zip not found")
            ToolStripProgressBar1.ProgressBar.Value = 0
        End If
    End Sub

    Private Sub ShowLogfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowLogfile.Click
        Dim varCD As String = Environ("__CD__") 'finding out the current working directory

        Dim dbg As New dbgtool()
        If My.Computer.FileSystem.FileExists(varCD & "\Logfile.log") = True Then
            ' Opens the log with whatever program the shell associates with .log files.
            System.Diagnostics.Process.Start(varCD & "\Logfile.log")
        Else
            MsgBox("Logfile.log could not be found.", MsgBoxStyle.Information, "File not found")
            dbg.LogEvt("Logfile.log", "LOGFILE ", "Logfile.log not found")
        End If

    End Sub

End Class
