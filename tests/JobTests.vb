''' <summary>The measurement-job classes: measureTask, SubJobList, ScheduledJob and Sub_Fun.</summary>
Public Class JobTests
    ''' <summary>By default two switch boxes, relays 1-12 and 13-24 laid downward, so relay 13 is electrode 24.</summary>
    Private Function Task(arraytype As Integer, Optional elStart As Integer = 1, Optional elEnd As Integer = 24, Optional elInc As Integer = 1,
                          Optional noAdChUse As Integer = 10, Optional relayNo As Integer(,) = Nothing, Optional maxN As Integer = 10) As measureTask
        ' Each test builds its job through Task: a DC measureTask whose fields that MakeCmd reads
        ' are set before MakeCmd is called, and 24 is passed as the electrode count.
        Dim t As New measureTask("DC")
        t.mParam.Arraytype = arraytype
        t.mParam.MaxN = maxN
        t.mParam.ElStart = elStart
        t.mParam.ElEnd = elEnd
        t.mParam.ElInc = elInc
        t.mParam.NoAdChUse = noAdChUse
        ' A caller's relayNo replaces the default two-box table only when one is given.
        t.MakeCmd(New Mainform.switchBox With {.noSB = 2, .relayNo = If(relayNo, {{1, 12, 0, 0}, {24, 13, 0, 0}})}, 24)
        Return t
    End Function

    ''' <summary>
    ''' Row copies one row of a 2-D table into an array, so xUnit can compare it with a sequence;
    ''' the width comes from GetLength(1).
    ''' </summary>
    Private Function Row(table As Integer(,), r As Integer) As Integer()
        Return Enumerable.Range(0, table.GetLength(1)).Select(Function(c) table(r, c)).ToArray()
    End Function

    <Fact>
    Public Sub NewTaskTakesItsTypesDefaults()
        ' Puts four timing fields of a new task in one array, so a single Assert checks each
        ' type's defaults.
        Dim got = Function(type As String)
                      Dim p = New measureTask(type).mParam
                      Return New Single() {p.CycleLen, p.CycleLenVal, p.OnTime, p.OffTime}
                  End Function
        Assert.Equal({4.0F, 2, 250, 250}, got("DC"))
        ' Lower-case "ip" is expected to get the IP defaults, and the unknown "XX" is expected to
        ' get zeros.
        Assert.Equal({0.0F, 4, 500, 500}, got("ip"))
        Assert.Equal({0.0F, 1, 0, 0}, got("SP"))
        Assert.Equal({0.0F, 0, 0, 0}, got("XX"))
        Dim dc = New measureTask("DC").mParam
        ' MaxVval 16 is maxVvals(2), and Interval 60 matches PredefinedValues.interval.
        Assert.Equal({16, 1000, 10, 10, 60}, {dc.MaxVval, dc.MaxIval, dc.MaxN, dc.NoAdChUse, dc.Interval})
    End Sub

    <Fact>
    Public Sub MakeCmdBuildsTheDipoleDipoleTable()
        Dim t As measureTask = Task(0)
        ' 24 electrodes give 21 rows. Row 0 is A 1, B 2, then eleven potential electrodes for ten
        ' channels, ending at relay 24 (position 13). Row 20 is relays 16..13, the last four
        ' positions.
        Assert.Equal(21, t.mParam.NoCmd)
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 24}, Row(t.mParam.Cmds, 0))
        Assert.Equal({16, 15, 14, 13, 0, 0, 0, 0, 0, 0, 0, 0, 0}, Row(t.mParam.Cmds, 20))
        Assert.Equal({13, 24}, {t.mParam.electrodes(24), t.mParam.electrodes(13)})
        ' The test commands are the 23 adjacent pairs; row 11 joins position 12 with relay 24,
        ' across the two boxes.
        Assert.Equal(23, t.cParam.NoTestCmds)
        Assert.Equal({12, 24, 0, 0}, Row(t.cParam.TestCmds, 11))
    End Sub

    <Fact>
    Public Sub DipoleDipoleChunksShareAnElectrode()
        Dim t As measureTask = Task(0, noAdChUse:=4)
        ' With 4 channels a row has five potential electrodes. Row 1 starts at 7, the last of row
        ' 0, so consecutive chunks share one electrode. Row 3 moves the current pair on to 2, 3.
        Assert.Equal({1, 2, 3, 4, 5, 6, 7}, Row(t.mParam.Cmds, 0))
        Assert.Equal({1, 2, 7, 8, 9, 10, 11}, Row(t.mParam.Cmds, 1))
        Assert.Equal({1, 2, 11, 12, 24, 0, 0}, Row(t.mParam.Cmds, 2))
        Assert.Equal({2, 3, 4, 5, 6, 7, 8}, Row(t.mParam.Cmds, 3))
        Assert.Equal(12 * 3 + 3 + 4 * 2 + 4, t.mParam.NoCmd)
    End Sub

    <Fact>
    Public Sub SchlumbergerAndWennerUseTheFinalElectrodeInParallel()
        ' Each of a row's ten potential electrodes is paired with the final one, relay 13.
        Dim paired = Function(els As IEnumerable(Of Integer)) els.SelectMany(Function(e) {e, 13})
        ' In the 2023 layout channel c uses columns 2+2c and 3+2c, which channelPoint reads. A row
        ' therefore has 23 columns, and the last stays 0.
        Assert.Equal({1, 2}.Concat(paired(Enumerable.Range(3, 10))).Concat({0}), Row(Task(1).mParam.Cmds, 0))
        Assert.Equal({1, 3}.Concat(paired(Enumerable.Range(4, 9).Concat({24}))).Concat({0}), Row(Task(2).mParam.Cmds, 1))
        ' With maxN 6 only six pairs are filled and the remaining nine columns stay 0; the row
        ' width does not shrink.
        Assert.Equal({1, 2}.Concat(paired(Enumerable.Range(3, 6))).Concat(New Integer(8) {}), Row(Task(2, maxN:=6).mParam.Cmds, 0))
        ' relay2023 is shared by all tests, so the Finally puts it back even when an Assert fails.
        PredefinedValues.relay2023 = False
        Try
            Dim t As measureTask = Task(2)
            ' Without the 2023 layout, relay 13 sits alone in column 12, which is channelPoint's
            ' NoAdChUse + 2.
            Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13}, Row(t.mParam.Cmds, 0))
            Assert.Equal({1, 15, 14, 0, 0, 0, 0, 0, 0, 0, 0, 0, 13}, Row(t.mParam.Cmds, 20))
        Finally
            PredefinedValues.relay2023 = True
        End Try
    End Sub

    <Fact>
    Public Sub ElectrodeRangePicksTheElectrodes()
        ' Every second of positions 1..23: relays 1, 3, .. 11, then 24, 22, .. 14 on the downward box.
        Dim t As measureTask = Task(0, 1, 23, 2)
        Assert.Equal(11, t.cParam.NoTestCmds)
        Assert.Equal({11, 24, 0, 0}, Row(t.cParam.TestCmds, 5))
        Assert.Equal({16, 14, 0, 0}, Row(t.cParam.TestCmds, 10))
        ' Positions 13..24 are the second box alone.
        Assert.Equal({24, 23, 22, 21}, Row(Task(0, 13, 24).mParam.Cmds, 0).Take(4))
    End Sub

    <Fact>
    Public Sub RangeStartingAtZeroIsLeftOut()
        ' Box 1's range (0, 9) and box 2's range (0, 7) start at 0, so positions 1..5 come out as
        ' relays 3, 2, 1, 4 and 5.
        Dim t As measureTask = Task(0, 1, 5, relayNo:={{0, 9, 3, 1}, {4, 5, 0, 7}})
        ' Relays 3, 2, 1 of box 1's second range, then 4, 5 of box 2's first.
        Assert.Equal({3, 2, 0, 0}, Row(t.cParam.TestCmds, 0))
        Assert.Equal({1, 4, 0, 0}, Row(t.cParam.TestCmds, 2))
        Assert.Equal({4, 5, 0, 0}, Row(t.cParam.TestCmds, 3))
        ' Relay 9 appears only in the range that is left out, so no position maps to it.
        Assert.Equal(0, t.mParam.electrodes(9))
    End Sub

    <Fact>
    Public Sub MakeCmdSPSplitsTheElectrodesIntoBoxes()
        Dim t As New measureTask("SP")
        ' Relays 101..124 make each copied number easy to trace. Each row has 11 relays after two
        ' zero current columns, and each row starts with the last relay of the row before.
        Dim relays As Integer() = Enumerable.Range(101, 24).ToArray()
        t.MakeCmdSP(24, relays)
        Assert.Equal(3, t.mParam.NoCmd)
        Assert.Equal(New Integer() {0, 0}.Concat(Enumerable.Range(101, 11)), Row(t.mParam.Cmds, 0))
        Assert.Equal(New Integer() {0, 0}.Concat(Enumerable.Range(111, 11)), Row(t.mParam.Cmds, 1))
        Assert.Equal({0, 0, 121, 122, 123, 124, 0}, Row(t.mParam.Cmds, 2).Take(7))
    End Sub

    <Fact>
    Public Sub TestADCCommandAlternatesThePotentialPair()
        Dim t As New measureTask("DC")
        ' Columns 2 on repeat M 3 and N 4 in turn, filling all 13 columns.
        t.MakeCmdTestADC(1, 2, 3, 4)
        Assert.Equal(1, t.cParam.NoTestADCCmds)
        Assert.Equal({1, 2, 3, 4, 3, 4, 3, 4, 3, 4, 3, 4, 3}, Row(t.cParam.TestADCCmds, 0))
    End Sub

    <Fact>
    Public Sub EstimateAndControlParametersFollowTheCommands()
        Dim t As measureTask = Task(0)
        t.EstimateTime()
        ' 21 commands times the DC default CycleLenVal of 2 s gives 42 s.
        Assert.Equal(2 * 21, t.mParam.EstTime)
        t.CopyDirStructure("j/", "d")
        t.SetFileNameBase("20261216-100000")
        t.ResetControlParameter()
        ' ResetControlParameter is expected to share mParam's Cmds array rather than copy it.
        ' After a second MakeCmd, cParam keeps the old table until Reset is called again.
        Assert.Same(t.mParam.Cmds, t.cParam.Cmds)
        Assert.Equal({"DC", "j/", "d", "20261216-100000"}, {t.cParam.TaskType, t.cParam.JSONDir, t.cParam.DataDir, t.cParam.FileNameBase})
        Assert.Equal({21, 1, 24, 250, 16}, {t.cParam.NoCmd, t.cParam.ElStart, t.cParam.ElEnd, t.cParam.OnTime, t.cParam.MaxVval})
        t.mParam.Arraytype = 2
        t.MakeCmd(New Mainform.switchBox With {.noSB = 1, .relayNo = {{1, 24, 0, 0}}}, 24)
        Assert.NotSame(t.mParam.Cmds, t.cParam.Cmds)
        t.ResetControlParameter()
        Assert.Equal(2, t.cParam.Arraytype)
        Assert.Same(t.mParam.Cmds, t.cParam.Cmds)
    End Sub

    <Fact>
    Public Sub StartDateMovesOnOnlyBeforeTheEndDate()
        Dim t As New measureTask("DC")
        t.mParam.StartDate = #12/16/2026 10:00#
        t.mParam.EndDate = #12/16/2026 11:30#
        ' timeSpan is 60 min: 10:00 moves to 11:00 and then to 12:00. The third call leaves 12:00
        ' unchanged, since it is already past the 11:30 EndDate.
        t.ResetStartDate()
        Assert.Equal(#12/16/2026 11:00#, t.mParam.StartDate)
        t.ResetStartDate()
        Assert.Equal(#12/16/2026 12:00#, t.mParam.StartDate)
        t.ResetStartDate()
        Assert.Equal(#12/16/2026 12:00#, t.mParam.StartDate)
    End Sub

    <Fact>
    Public Sub SubJobListWritesKeepsAndRemovesJobs()
        ' The file names depend on what is already in JSONDir, so the folder is emptied first.
        For Each f As String In Directory.GetFiles(Mainform.dirstruct.JSONDir)
            File.Delete(f)
        Next
        Dim dc As New measureTask("DC")
        dc.mParam.EstTime = 100
        Dim ip As New measureTask("IP")
        ip.mParam.EstTime = 200
        Dim jobs As New SubJobList()
        jobs.Add(ip)
        jobs.Add(dc)
        ' Work is expected in name order, so DC001 comes before IP001 although IP was added first.
        Assert.Equal({"DC001.json", "IP001.json"}, jobs.Work.Select(Function(w) w.Item2))
        ' EstTime sums the jobs and adds intervalBetweenSubJobs once for each gap between two
        ' jobs: 100 + 200 + 10.
        Assert.Equal(300 + intervalBetweenSubJobs, jobs.EstTime)
        Dim saved = Newtonsoft.Json.JsonConvert.DeserializeObject(Of measureTask.MeasureParameter)(File.ReadAllText(Mainform.dirstruct.JSONDir & "IP001.json"))
        Assert.Equal({Mainform.dirstruct.JSONDir, Mainform.dirstruct.IPDataDir}, {saved.JSONDir, saved.DataDir})

        ' AddFromFile keeps the given name DC005 and is not expected to write a file; JSONDir
        ' still holds two files.
        jobs.AddFromFile(5, "DC005.json", New measureTask("DC") With {.mParam = New measureTask.MeasureParameter With {.TaskType = "DC", .EstTime = 50}})
        Assert.Equal({"DC001.json", "DC005.json", "IP001.json"}, jobs.Work.Select(Function(w) w.Item2))
        Assert.Equal(2, Directory.GetFiles(Mainform.dirstruct.JSONDir).Length)
        Assert.Equal(350 + 2 * intervalBetweenSubJobs, jobs.EstTime)

        jobs.Remove(Mainform.dirstruct.JSONDir & "DC001.json", 0)
        Assert.False(File.Exists(Mainform.dirstruct.JSONDir & "DC001.json"))
        Assert.Equal(250 + intervalBetweenSubJobs, jobs.EstTime)
        jobs.Remove(Mainform.dirstruct.JSONDir & "IP001.json", 1)
        ' With one job left there is no gap, so EstTime is that job's 50 s alone.
        Assert.Equal(50, jobs.EstTime)
        jobs.Add(New measureTask("DC"))
        Assert.Equal("DC002.json", jobs.Work(0).Item2)
        Assert.True(File.Exists(Mainform.dirstruct.JSONDir & "DC002.json"))
    End Sub

    <Fact>
    Public Sub ScheduledJobRunsTimersOnTheMessageLoop()
        Dim jobs As New ScheduledJob()
        Dim seen As New List(Of Object)
        ' Add's second argument becomes the timer's Tag, which the handler records.
        jobs.Add(10, "job 1", Sub(sender, e) seen.Add(CType(sender, Timer).Tag))
        Dim t As Timer = jobs.getTimers()(0)
        Assert.Equal({1, "job 1"}, {jobs.timerCount(), jobs.tag(t)})
        Dim until As Date = Now.AddSeconds(5)
        ' The form Timer ticks only while messages are pumped, so DoEvents runs until two ticks
        ' are seen or 5 s pass.
        While seen.Count < 2 AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.Equal({"job 1", "job 1"}, seen.Take(2))

        jobs.Remove(t)
        ' Remove is expected to set the caller's variable to Nothing.
        Assert.Null(t)
        Assert.Equal(0, jobs.timerCount())
        jobs.Add(10, 1, Sub(sender, e) seen.Add(0))
        jobs.Add(10, 2, Sub(sender, e) seen.Add(0))
        Dim timers As Timer() = jobs.getTimers().ToArray()
        jobs.Clear()
        Assert.Equal(0, jobs.timerCount())
        ' Clear is expected to disable every timer it held, not just drop them from the list.
        Assert.All(timers, Sub(x) Assert.False(x.Enabled))
    End Sub

    <Fact>
    Public Sub SubFunReadsAndInsertsNumbers()
        Assert.True(ContainsThreeConsecutiveNumbers("Arr-7-8642"))
        ' "86" is only two digits in a row.
        Assert.False(ContainsThreeConsecutiveNumbers("Arr-7-86.d60"))
        Assert.Equal(9, GetNumberBeforeExtension("Arr-009.d60"))
        Assert.Equal(0, GetNumberBeforeExtension("Arr"))
        Assert.Equal("Arr-009.d60", InsertNumberBeforeExtension("Arr-.d60", "009"))
        Assert.Equal("a.b7.d60", InsertNumberBeforeExtension("a.b.d60", "7"))
        ' A name that already holds "8642" is returned unchanged.
        Assert.Equal("Arr-7-8642", InsertNumberBeforeExtension("Arr-7-8642", "009"))
    End Sub
End Class
