''' <summary>
''' Checks the menu items for About, ReadMe, Show Logfile and Exit. Each test shows the form, clicks
''' an item by designer name, and reads the texts Sandbox collected from the dialogs and
''' Logfile.log. Exit is answered No and then Yes to cover both branches.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub AboutShowsTheVersion()
        Using box As New Sandbox()
            box.Show()
            box.Click("AboutToolStripMenuItem")
            ' The About box is no message box: AnswerBoxes records its label texts in Messages and
            ' clicks its AcceptButton.
            Assert.Contains("Version " & GetType(zenlafen.weltanor).Assembly.GetName().Version.ToString(), box.Messages)
            Assert.Contains("JalviBex Corporation", box.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ShowReadMeWithoutReadmeSaysSo()
        Using box As New Sandbox()
            box.Show()
            ' The start folder holds no readme, so the item shows one message and logs a line.
            box.Click("ContentsToolStripMenuItem")
            Assert.Equal("The ReadMe file could not be found.", box.Messages.Single())
            Assert.Contains(Sandbox.Entry("README ", "ReadMe File not found"), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ShowLogfileOpensTheLogThatLogEvtWrote()
        Using box As New Sandbox()
            box.Show()
            ' The log exists: the job goes on to open it, which Mono cannot do for a document.
            Assert.ThrowsAny(Of ComponentModel.Win32Exception)(Sub() box.Click("ShowLogfile"))
            ' No message appears before the exception, since the log exists.
            Assert.Empty(box.Messages)
            ' Once Logfile.log is deleted, the second click reports it missing instead of opening
            ' it.
            File.Delete(Path.Combine(box.Start, "Logfile.log"))
            box.Click("ShowLogfile")
            Assert.Equal("Logfile.log could not be found.", box.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ExitAnsweredNoKeepsTheFormAndYesLogsTheClosingLine()
        Using box As New Sandbox()
            box.Show()
            ' No keeps the form visible and writes no closing line; Yes then logs it under the
            ' feature DbgTools.
            box.Click("ExitToolStripMenuItem1", "No")
            Assert.Equal("Do you really want to exit JalviBex Debugging Tools?", box.Messages.Single())
            Assert.True(box.Form.Visible)
            Assert.DoesNotContain("### Logfile closed ###", box.Log())
            box.Click("ExitToolStripMenuItem1", "Yes")
            Assert.Contains(Sandbox.Entry("DbgTools", "### Logfile closed ###"), box.Log())
        End Using
    End Sub
End Class
