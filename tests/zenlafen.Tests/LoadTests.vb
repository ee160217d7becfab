''' <summary>
''' Checks what showing the form does on load. It reads the flags stored under Sandbox.Dbg, ticks
''' the matching boxes, and writes "0" for each flag it checks that was never stored. It also
''' enables boxes by edition and writes the product details to Logfile.log. A flag stored before
''' Show is seen at load; one stored after Show is picked up only by the "active" button.
''' </summary>
Public Class LoadTests

    <Fact>
    Public Sub LoadLogsProductTicksStoredFlagsAndDefaultsTheRest()
        Using box As New Sandbox("corporate")
            ' Stored before Show so that loading the form reads it.
            Registry.SetValue(Sandbox.Dbg, "smgkdbg", "1")
            box.Show()
            Assert.Empty(box.Messages)
            Assert.True(box.Item("SMGK").Checked)
            Assert.False(box.Item("NIF").Checked)
            Assert.Equal("0", box.Flag("nifdbg"))
            Assert.Equal("0", box.Flag("auadbg"))
            ' Corporate disables CCF and enables AVH; the consumer test below expects the reverse.
            Assert.False(box.Item("CCF").Enabled)
            Assert.True(box.Item("AVH").Enabled)
            Assert.Contains("### Logfile opened ###", box.Log())
            Assert.Contains(Sandbox.Entry("Corporate or Consumer Product: ", "corporate"), box.Log())
            Assert.Contains(Sandbox.Entry("Product Name: ", "JalviBex Anti-Virus for Workstations"), box.Log())
            Assert.Contains(Sandbox.Entry("SMGK Debugging ", "ENABLED"), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub LoadOnConsumerDisablesAvhAndAsksForDebugBins()
        ' dbgbins:=False leaves the start folder without the debug binaries, so loading raises
        ' exactly one message about them.
        Using box As New Sandbox("consumer", dbgbins:=False)
            box.Show()
            Assert.StartsWith("Debugging Tools was not able to find Debug Binaries.", box.Messages.Single())
            Assert.False(box.Item("AVH").Enabled)
            Assert.True(box.Item("CCF").Enabled)
            Assert.Contains(Sandbox.Entry("Corporate or Consumer Product: ", "consumer"), box.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ShowActiveDebugsTicksTheBoxesOfTheStoredFlags()
        Using box As New Sandbox("corporate")
            box.Show()
            ' Stored after load, so only the "active" button can pick these up.
            Registry.SetValue(Sandbox.Dbg, "gkddbg", "1")
            Registry.SetValue(Sandbox.Dbg, "auadbg", "1")
            box.Tick("NIF")
            box.Click("active")
            Assert.True(box.Item("GKD").Checked)
            Assert.True(box.Item("AUA").Checked)
            ' NIF, ticked by hand, ends unticked: the button sets every box from the stored flags
            ' rather than only adding ticks.
            Assert.False(box.Item("NIF").Checked)
            Assert.Contains("Checkboxes updated", box.Log())
        End Using
    End Sub
End Class
