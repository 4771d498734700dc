''' <summary>
''' Runs the ObdaTor process manager against a real process started by the test: a copy of the sleep
''' program named obdatortest, kept alive for 600 seconds. LoadListing puts that name in
''' dontIgnoreList, and the last test shows this is what gets the windowless process listed at all,
''' while ignoreList hides it again. Only an unlocked manager's kill button ends the process. Each
''' test kills its process in Finally so it does not linger after the test.
''' </summary>
Public Class Part011Tests
    ' A program of the test's own, under a name of its own, is the one application listed.
    Private Shared Function StartOwnProgram() As Process
        Dim program As String = Path.Combine(Path.GetTempPath(), "obdatortest")
        ' Copied once and then reused; the distinct file name is what the listing shows and what
        ' both lists match on.
        If Not IO.File.Exists(program) Then IO.File.Copy("/bin/sleep", program)
        ' 600 seconds keeps it running far longer than any test needs.
        Return Process.Start(program, "600")
    End Function

    Private Shared Function LoadListing(ByVal unlocked As Boolean) As Object
        Dim manager As Object = Host.Load("ObdaTor", unlocked)
        Host.SetField(manager, "dontIgnoreList", "obdatortest")
        Return manager
    End Function

    <Fact>
    Public Sub ListsTheApplicationAndItsKillButtonEndsIt()
        Dim own As Process = StartOwnProgram()
        Try
            Dim manager As Object = LoadListing(True)
            Host.Draw(manager)
            ' Exactly one process may be listed, so every other running program must be filtered
            ' out.
            Dim listed As Object = Assert.Single(manager.getProcesses())
            Assert.Equal("obdatortest", listed.exe)
            ' The kill button of the first row: left of the arrow column, level with the row.
            Host.Tap(manager, 420 - 5 - 32 - 10 - 24 + 12, 5 + 12)
            ' Up to five seconds for the kill to take effect.
            Assert.True(own.WaitForExit(5000))
            Host.Draw(manager)
            Assert.Empty(manager.getProcesses())
            ' With the list empty, a tap at (399, 100) in the arrow column must raise no message
            ' box.
            Assert.Empty(Host.MessageBoxes(Sub() Host.Tap(manager, 420 - 5 - 16, 100)))
        Finally
            If Not own.HasExited Then own.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub LockedTheKillButtonIsNotThere()
        Dim own As Process = StartOwnProgram()
        Try
            Dim manager As Object = LoadListing(False)
            Host.Draw(manager)
            Host.Tap(manager, 420 - 5 - 32 - 10 - 24 + 12, 5 + 12)
            ' Still running after half a second shows that the locked tap did nothing.
            Assert.False(own.WaitForExit(500))
        Finally
            own.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub OnlyListedWindowlessProgramsShowAndTheIgnoreListHidesThem()
        Dim own As Process = StartOwnProgram()
        Try
            Dim manager As Object = LoadListing(False)
            Assert.Single(manager.getProcesses())
            ' Naming the process in ignoreList hides it even though dontIgnoreList still names it.
            Host.SetField(manager, "ignoreList", "notes,obdatortest")
            Assert.Empty(manager.getProcesses())
            Host.SetField(manager, "ignoreList", "")
            Host.SetField(manager, "dontIgnoreList", "")
            ' Once neither list names it, the windowless process drops out of the listing.
            Assert.Empty(manager.getProcesses())
        Finally
            own.Kill()
        End Try
    End Sub
End Class
