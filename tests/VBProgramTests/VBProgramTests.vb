' The programs poll in tight loops; run one at a time so that each gets the machine.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class VBProgramTests

    <Fact>
    Public Sub ContinuousScanCountGrowsUntilQ()
        Using t As New Terminal("AnalogInputfloatScan.exe")
            t.EnterIP()
            t.WaitFor("Press 'Q' to stop capturing data")
            ' Waits a second so the scan count has time to change before the capture is stopped.
            Threading.Thread.Sleep(1000)
            t.Type("q")
            Dim output As String = t.WaitFor("Press 'Q' to quit program")
            ' Drops everything before the capture prompt so that earlier numbers are not read as
            ' scan counts.
            Dim capture As String = output.Substring(output.IndexOf("Press 'Q' to stop capturing data"))
            ' Takes every run of digits that ends in a carriage return, where each count
            ' overwrites the previous one on the same line.
            Dim counts = Regex.Matches(capture, "(\d+)\r").Cast(Of Match)().Select(Function(m) Long.Parse(m.Groups(1).Value)).ToList()
            Dim read As Long = Long.Parse(Regex.Match(output, "AP total read = (\d+)").Groups(1).Value)
            ' More than one distinct value shows that the count changed while capturing.
            Assert.True(counts.Distinct().Count() > 1, "the count did not grow")
            Assert.True(read > 0)
            ' The last count shown must equal the final total read.
            Assert.Equal(counts.Last(), read)
        End Using
    End Sub

    <Fact>
    Public Sub FourChannelLogIsReadBack()
        Using t As New Terminal("PETAR400AILogNSample.exe")
            t.EnterIP()
            t.WaitFor("Press 'Q' to quit program")
            ' The line must match exactly, so a total such as 40000 would fail.
            Assert.Contains("AP total read = 4000", t.Lines())
            Assert.Contains("0 ==> " & t.Folder & "/", t.Output)
            Assert.Contains("Ch= 4,Gain= 0,", t.Output)
            Assert.Contains("Samplecount= 4000,", t.Output)
            Assert.Equal(10, Rows.Of(t, 4, Rows.Float).Length)
        End Using
    End Sub

    ' /proc takes no new files, not even from root, so the logger cannot start there.
    <Fact>
    Public Sub LoggerThatCannotStartIsNotWaitedFor()
        Using t As New Terminal("PETAR400AILogNSample.exe", "/proc")
            t.EnterIP()
            Dim output As String = t.WaitFor("Press 'Q' to quit program")
            ' Reaching the quit prompt shows that the run goes on after the error.
            Assert.Contains("Error code2 0x", output)
            Assert.Contains("No File!!", output)
        End Using
    End Sub

End Class
