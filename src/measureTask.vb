' Builds the relay command tables for one electrode-array measurement task and holds its settings.
' A task starts with defaults from InitMparam. MakeCmd then maps the switch box relay ranges to an
' ordered electrode list and keeps every ElInc-th electrode from ElStart to ElEnd. An
' array-specific builder turns that list into Cmd1, one row per current pair, and splits each row
' into Cmds rows of at most NoAdChUse channels. EstimateTime needs the NoCmd the builders set, and
' ResetControlParameter copies the finished mParam into cParam. Option Compare Text makes the task
' type string tests case-insensitive.
Option Compare Text
Imports System.IO
Imports Newtonsoft.Json

Public Class measureTask
    '1. task params
    ' task type, array type, electrode spacing,
    ' electrodes (object to convert set of startE to endE and incremental, array
    ' saved on the file or not
    Structure MeasureParameter
        Public TaskType As String 'DC or IP
        Public JSONDir As String
        Public DataDir As String
        Public FileNameBase As String
        Public OnOff As Boolean
        Public TestOnOff As Boolean
        Public Arraytype As Integer
        Public MUX As Integer 'set automatically by Arraytype
        Public Elspacing As Single
        Public MaxN As Integer 'no. channels used in cycle
        Public NoAdChUse As Integer 'No. of ADC channel used (fixed)
        Public NoStack As Integer 'No. of Stacking in one command transfer
        ''' <summary>
        ''' Index into the per-task-type cycle tables; CycleLenVal holds the value looked up with
        ''' it.
        ''' </summary>
        Public CycleLen As Integer 'cycle in msec, 0,1,2,3,4, 0: 31.25
        Public CycleLenVal As Single
        Public OnTime As Integer
        Public OffTime As Integer
        Public MaxV As Integer '16V
        Public MaxVval As Integer '16
        Public MaxI As Integer
        Public MaxIval As Integer
        Public ErrorLimit As Integer 'error repeats in one command
        Public ElStart As Integer
        Public ElEnd As Integer
        Public ElInc As Integer
        ''' <summary>
        ''' Indexed by relay number; holds that relay's 1-based position in the order MakeCmd
        ''' builds, and 0 for relays in no range.
        ''' </summary>
        Public electrodes As Integer()
        Public NoCmd As Integer 'No. of Commands
        ''' <summary>
        ''' One row per command: columns 0 and 1 hold the current relays, the rest the potential
        ''' relays; the width depends on which builder filled it.
        ''' </summary>
        Public Cmds As Integer(,) 'cmds 
        ''' <summary>
        ''' Intermediate table with one row per current pair, its potential electrodes from column 2
        ''' up to column MaxN+2, before it is split into Cmds.
        ''' </summary>
        Public Cmd1 As Integer(,)
        ''' <summary>
        ''' Per Cmd1 row, the channel count that decides how many Cmds rows that row is split into.
        ''' </summary>
        Public NoCh As Integer()
        Public Interval As Integer
        Public EndDate As Date
        Public StartDate As Date
        Public JST As Date 'current JST time
        Public EstTime As Integer 'estimated time in sec to finish this task
        Public SBGroup As Integer 'switch box group
        Public calV As Single()
        Public calC As Single
        Public relay2023 As Boolean
    End Structure
    '2. control params
    ' from the task params. New file name with time,
    ' expanded command for switch transfer (by reclassify electorodes)
    Structure ControlParameter
        Public TaskType As String 'DC or IP
        Public Arraytype As Integer
        Public MUX As Integer
        Public ElStart As Integer
        Public ElEnd As Integer
        Public ElInc As Integer
        Public Elspacing As Single
        Public JSONDir As String
        Public DataDir As String
        Public FileNameBase As String
        Public MaxN As Integer 'no. channels used in cycle
        Public NoAdChUse As Integer
        Public CycleLenval As Single
        Public OnTime As Integer
        Public OffTime As Integer
        Public IpMode As Integer
        Public NoStack As Integer 'No. of Stacking in one command transfer
        Public MaxVval As Integer
        Public MaxIval As Integer
        Public Vdly As Integer
        Public Mdly As Integer
        Public Tw As Integer()
        Public NoCmd As Integer 'No. of Commands
        Public Cmds As Integer(,) 'cmds
        Public NoTestCmds As Integer
        ''' <summary>
        ''' Adjacent electrode pairs from MakeCmdTest, four columns per row.
        ''' </summary>
        Public TestCmds As Integer(,)
        Public DoElectrodeTest As Boolean
        Public NoTestADCCmds As Integer
        Public TestADCCmds As Integer(,)
        Public DoADCTest As Boolean
        Public electrodes As Integer()
        Public relay2023 As Boolean
    End Structure
    'Electrode configuration table:
    ' 1. Added all electrodes into column 1 of the table (except 0 node)
    Public mParam As MeasureParameter
    ''' <summary>
    ''' Filled from mParam by ResetControlParameter, except the test command fields, which
    ''' MakeCmdTest and MakeCmdTestADC write here directly.
    ''' </summary>
    Public cParam As ControlParameter

    ''' <summary>
    ''' The task type has to be set before InitMparam, which chooses the cycle table and the on/off
    ''' times from it.
    ''' </summary>
    Public Sub New(tasktype As String)
        mParam.TaskType = tasktype
        InitMparam()
    End Sub
    Private Sub InitMparam()
        mParam.Arraytype = 0 'Dipole-dipole
        mParam.MUX = mux(mParam.Arraytype)
        mParam.NoAdChUse = 10 '2023 10, 8
        mParam.MaxV = 2 '2023
        mParam.MaxI = 2
        mParam.MaxVval = maxVvals(mParam.MaxV)
        mParam.MaxIval = maxIvals(mParam.MaxI)
        mParam.SBGroup = 0
        ' A type other than DC, IP or SP leaves CycleLen and CycleLenVal at 0.
        Select Case mParam.TaskType
            Case "DC"
                mParam.CycleLen = 4
                mParam.CycleLenVal = cyclelenvalsDC(mParam.CycleLen)
            Case "IP"
                mParam.CycleLen = 0
                mParam.CycleLenVal = cyclelenvalsIP(mParam.CycleLen)
                ResetIPparam()
            Case "SP"
                mParam.CycleLen = 0
                mParam.CycleLenVal = cyclelenvalsSP(mParam.CycleLen)
        End Select
        mParam.MaxN = 10
        mParam.Elspacing = 5 'm
        mParam.NoStack = 1 'has to be 1
        mParam.ErrorLimit = 5
        mParam.Interval = interval 'min
        mParam.EstTime = 0 'will be estimated
        mParam.ElInc = 1
        ' Runs after CycleLen is chosen above because the on/off tables are indexed by it; SP gets
        ' no on/off times.
        ResetOnOffTime()
        mParam.TestOnOff = False
        mParam.relay2023 = relay2023
    End Sub
    Public Sub ResetIPparam()
    End Sub
    ''' <summary>
    ''' Call again after changing CycleLen so OnTime and OffTime follow it; any type other than DC
    ''' or IP keeps its previous values.
    ''' </summary>
    Public Sub ResetOnOffTime()
        If mParam.TaskType = "DC" Then
            mParam.OnTime = dcOntime(mParam.CycleLen)
            mParam.OffTime = dcOfftime(mParam.CycleLen)
        ElseIf mParam.TaskType = "IP" Then
            mParam.OnTime = ipOntime(mParam.CycleLen)
            mParam.OffTime = ipOfftime(mParam.CycleLen)
        End If
    End Sub
    Public Sub EstimateTime()
        ' Depends on NoCmd from the command builders, so it gives 0 before they run; the Single
        ' product is rounded when stored in the Integer field.
        mParam.EstTime = mParam.CycleLenVal * mParam.NoCmd * mParam.NoStack * esttimeMult 'sec
    End Sub
    ''' <summary>
    ''' Arrays such as Cmds and electrodes are copied by reference, so cParam shares them with
    ''' mParam until a builder ReDims new arrays into mParam. Call this again after rebuilding
    ''' commands. Test commands and Tw, Vdly, Mdly and IpMode are left untouched.
    ''' </summary>
    Public Sub ResetControlParameter()
        cParam.TaskType = mParam.TaskType
        cParam.JSONDir = mParam.JSONDir
        cParam.DataDir = mParam.DataDir
        cParam.FileNameBase = mParam.FileNameBase
        cParam.MaxN = mParam.MaxN
        cParam.CycleLenval = mParam.CycleLenVal
        cParam.MaxVval = mParam.MaxVval
        cParam.MaxIval = mParam.MaxIval
        cParam.OnTime = mParam.OnTime
        cParam.OffTime = mParam.OffTime
        cParam.NoStack = mParam.NoStack
        cParam.NoCmd = mParam.NoCmd
        cParam.Cmds = mParam.Cmds
        cParam.NoAdChUse = mParam.NoAdChUse
        cParam.Arraytype = mParam.Arraytype
        cParam.ElStart = mParam.ElStart
        cParam.ElEnd = mParam.ElEnd
        cParam.ElInc = mParam.ElInc
        cParam.Elspacing = mParam.Elspacing
        cParam.electrodes = mParam.electrodes
        cParam.MUX = mParam.MUX
        cParam.relay2023 = mParam.relay2023
    End Sub
    Public Sub ResetStartDate()
        ' Moves StartDate forward by timeSpan minutes only while DateDiff still counts EndDate as
        ' later in minutes; once the two meet, StartDate stays put.
        If DateDiff(DateInterval.Minute, mParam.StartDate, mParam.EndDate) > 0 Then
            mParam.StartDate = mParam.StartDate.AddMinutes(timeSpan)
        End If
    End Sub

    Public Sub SetFileNameBase(str As String)
        mParam.FileNameBase = str
    End Sub
    Public Sub SetJST(_d As Date)
        mParam.JST = _d
    End Sub
    Public Sub CopyDirStructure(_json As String, _datadir As String)
        mParam.JSONDir = _json
        mParam.DataDir = _datadir
    End Sub
    ''' <summary>
    ''' Splits the electrode list into boxes of MaxN+1 consecutive electrodes, with neighbouring
    ''' boxes sharing their boundary electrode and both current columns set to 0. nBox is the last
    ''' row index. E.g. nEl 25, MaxN 10: CInt(24/10) = 2, and the rows cover electrodes 0–10, 10–20
    ''' and 20–24 with NoCh 10, 10 and 4.
    ''' </summary>
    Public Sub MakeCmdSP(nEl As Integer, ByRef relay2 As Integer())

        Dim nBox As Integer = CInt((nEl - 1) / mParam.MaxN)
        Dim noMeasure As Integer
        Dim chOffset As Integer
        'Make commands for each box
        ReDim mParam.Cmd1(nBox, mParam.MaxN + 2) 'set command data
        ReDim mParam.NoCh(nBox)
        '400 ADC
        For i = 0 To nBox
            mParam.Cmd1(i, 0) = 0 '2023
            mParam.Cmd1(i, 1) = 0 '2023
            Dim n As Integer = 0
            Dim start As Integer = i * mParam.MaxN
            Dim final As Integer = Math.Min((i + 1) * mParam.MaxN, nEl - 1)
            For j = start To final
                mParam.Cmd1(i, j - start + 2) = relay2(j)
                n += 1
            Next
            ' NoCh counts the gaps between the row's electrodes, one less than the number copied.
            mParam.NoCh(i) = n - 1
        Next

        noMeasure = 0
        For i = 0 To nBox
            ' Ceiling gives the number of Cmds rows each Cmd1 row needs; a row with NoCh 0 adds
            ' none.
            noMeasure += Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse)
        Next
        ' A width of NoAdChUse+3 holds the two current columns plus NoAdChUse+1 potential
        ' electrodes.
        ReDim mParam.Cmds(noMeasure - 1, mParam.NoAdChUse + 2)
        chOffset = 0
        Dim k As Integer = 0 'count command
        mParam.NoCmd = 0
        For i = 0 To nBox
            ' Each Cmd1 row is cut into chunks of NoAdChUse channels; chOffset is the column offset
            ' into that row.
            For j = 0 To Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse) - 1
                mParam.Cmds(k, 0) = mParam.Cmd1(i, 0)
                mParam.Cmds(k, 1) = mParam.Cmd1(i, 1)
                ' The upper bound is inclusive, so a chunk takes NoAdChUse+1 electrodes and shares
                ' its last one with the next chunk. E.g. NoAdChUse 10, NoCh 15: the first chunk
                ' takes Cmd1 columns 2..12, the second 12..17, then chOffset 20 ≥ 15 resets to 0 for
                ' the next row.
                For n = chOffset + 2 To Math.Min(mParam.NoAdChUse + chOffset + 2, mParam.NoCh(i) + 2) '2023
                    mParam.Cmds(k, n - chOffset) = mParam.Cmd1(i, n)
                Next
                mParam.NoCmd += 1
                chOffset += mParam.NoAdChUse
                k += 1
                If chOffset >= mParam.NoCh(i) Then chOffset = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds one 13-column ADC test command. Current electrodes c1 and c2 go in columns 0 and 1,
    ''' then p1 fills every even column from 2 to 12 and p2 every odd column from 3 to 11, giving
    ''' six p1 and five p2. It writes to cParam directly, so ResetControlParameter does not
    ''' overwrite it.
    ''' </summary>
    Public Sub MakeCmdTestADC(c1 As Integer, c2 As Integer, p1 As Integer, p2 As Integer)
        Dim els As Integer = 12
        cParam.NoTestADCCmds = 1 'very good for 1 testADCCmd 
        ReDim cParam.TestADCCmds(cParam.NoTestADCCmds - 1, els)
        For i = 0 To cParam.NoTestADCCmds - 1
            cParam.TestADCCmds(i, 0) = c1
            cParam.TestADCCmds(i, 1) = c2
            For j = 2 To els
                If j Mod 2 = 0 Then
                    cParam.TestADCCmds(i, j) = p1
                Else
                    cParam.TestADCCmds(i, j) = p2
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds one test command per adjacent pair in relay2, with zero in columns 2 and 3. E.g.
    ''' relays 3, 5, 8 give (3,5) and (5,8). nEl must not exceed the length of relay2.
    ''' </summary>
    Public Sub MakeCmdTest(nEl As Integer, ByRef relay2 As Integer())
        Dim noTestCmds As Integer = nEl - 1
        ReDim cParam.TestCmds(noTestCmds - 1, 3)
        cParam.NoTestCmds = noTestCmds
        For i = 0 To noTestCmds - 1
            cParam.TestCmds(i, 0) = relay2(i)
            cParam.TestCmds(i, 1) = relay2(i + 1)
            cParam.TestCmds(i, 2) = 0
            cParam.TestCmds(i, 3) = 0
        Next
    End Sub
    ''' <summary>
    ''' Turns the switch box relay ranges into mParam.electrodes and the command tables. Each box
    ''' has up to two ranges, in columns 0–1 and 2–3, used only when the start relay is positive and
    ''' walked in either direction. E.g. ranges 1–4 and 8–6 give relay1 = 1,2,3,4,8,7,6 and
    ''' electrodes(8) = 5. nRelay must be at least the highest relay number.
    ''' </summary>
    Public Sub MakeCmd(ByRef SB As Mainform.switchBox, ByVal nRelay As Integer)
        Dim nSwitchbox As Integer = SB.noSB
        Dim RelayNo(,) As Integer = SB.relayNo
        Dim relay1() As Integer, relay2() As Integer
        Dim nEl As Integer = 0 'total no electrodes
        Dim counter As Integer
        Dim step1 As Integer
        For i = 0 To nSwitchbox - 1
            If RelayNo(i, 0) > 0 Then
                nEl += Math.Abs(RelayNo(i, 0) - RelayNo(i, 1)) + 1
            End If
            If RelayNo(i, 2) > 0 Then
                nEl += Math.Abs(RelayNo(i, 2) - RelayNo(i, 3)) + 1
            End If
        Next
        ReDim relay1(nEl - 1)
        ' ReDim clears the map, so relays outside every range read 0.
        ReDim mParam.electrodes(nRelay)
        counter = 0
        For i = 0 To nSwitchbox - 1 'all electrodes
            If RelayNo(i, 0) > 0 Then
                step1 = 1
                If RelayNo(i, 0) > RelayNo(i, 1) Then step1 = -1
                For j = RelayNo(i, 0) To RelayNo(i, 1) Step step1
                    relay1(counter) = j
                    mParam.electrodes(j) = counter + 1
                    counter += 1
                Next
            End If
            If RelayNo(i, 2) > 0 Then
                step1 = 1
                If RelayNo(i, 2) > RelayNo(i, 3) Then step1 = -1
                For j = RelayNo(i, 2) To RelayNo(i, 3) Step step1
                    relay1(counter) = j
                    mParam.electrodes(j) = counter + 1
                    counter += 1
                Next
            End If
        Next
        'For Dipole-Dipole, Schlumberger, Wenner, ... electrode spacing is a gap
        'to measure electrode spacing MN << AB
        counter = 0
        ' ElStart, ElEnd and ElInc are 1-based positions in relay1. E.g. ElStart 1, ElEnd 7, ElInc
        ' 2 give nEl = 6/2 + 1 = 4 and take positions 1, 3, 5 and 7, which are relays 1, 3, 8 and
        ' 6 in the example above.
        nEl = Int((mParam.ElEnd - mParam.ElStart) / mParam.ElInc) + 1
        ReDim relay2(nEl - 1)
        For i As Integer = mParam.ElStart To mParam.ElEnd Step mParam.ElInc
            relay2(counter) = relay1(i - 1)
            counter += 1
        Next

        'define the command array
        MakeCmdTest(nEl, relay2)
        ' Schlumberger and Wenner share makeMPPcommand; types 3 and 4 build nothing, so Cmds, Cmd1
        ' and NoCmd keep whatever they held before.
        Select Case mParam.Arraytype
            Case 0 'Dipole-dipole
                makeDPDPcommand(nEl, relay2)
            Case 1 'Schlumberger
                makeMPPcommand(nEl, relay2)
            Case 2 'Wenner
                makeMPPcommand(nEl, relay2)
            Case 3 'Pole Dipole
            Case 4
        End Select
    End Sub
    ''' <summary>
    ''' Builds dipole-dipole rows. Row i drives current through the neighbours relay2(i) and
    ''' relay2(i+1) and lists up to MaxN+1 potential electrodes from relay2(i+2), in Cmd1 columns 2
    ''' onward. Rows stop at nEl-4 so the last row still has two potential electrodes. E.g. nEl 6,
    ''' MaxN 10: row 0 takes potentials 2–5 (NoCh 3) and row 2 takes 4–5 (NoCh 1).
    ''' </summary>
    Private Sub makeDPDPcommand(nEl As Integer, ByRef relay2() As Integer)
        ReDim mParam.Cmd1(nEl - 4, mParam.MaxN + 2) 'set command data (cmd1)
        ReDim mParam.NoCh(nEl - 4)
        '400 ADC
        For i = 0 To nEl - 4
            mParam.Cmd1(i, 0) = relay2(i)
            mParam.Cmd1(i, 1) = relay2(i + 1)
            Dim n As Integer = 0
            Dim start As Integer = i + 2
            Dim final As Integer = Math.Min(i + mParam.MaxN + 2, nEl - 1)
            For j = start To final
                mParam.Cmd1(i, j - i) = relay2(j)
                n += 1
            Next
            ' NoCh is the number of potential dipoles formed by consecutive electrodes.
            mParam.NoCh(i) = n - 1
        Next

        Dim noMeasure As Integer = 0
        For i = 0 To nEl - 4
            noMeasure += Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse)
        Next
        ReDim mParam.Cmds(noMeasure - 1, mParam.NoAdChUse + 2)
        Dim chOffset As Integer = 0
        Dim k As Integer = 0 'count command
        mParam.NoCmd = 0
        For i = 0 To nEl - 4
            For j = 0 To Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse) - 1
                mParam.Cmds(k, 0) = mParam.Cmd1(i, 0)
                mParam.Cmds(k, 1) = mParam.Cmd1(i, 1)
                For n = chOffset + 2 To Math.Min(mParam.NoAdChUse + chOffset + 2, mParam.NoCh(i) + 2)
                    mParam.Cmds(k, n - chOffset) = mParam.Cmd1(i, n)
                Next
                mParam.NoCmd += 1
                chOffset += mParam.NoAdChUse
                k += 1
                If chOffset >= mParam.NoCh(i) Then chOffset = 0
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds rows with relay2(0) fixed in column 0 and relay2(i+1) in column 1. The potential
    ''' electrodes start at relay2(i+2) and leave out the last electrode, relay2(nEl-1), which
    ''' always goes in column MaxN+2 and is paired with each of them. E.g. nEl 6, MaxN 10: row 0 has
    ''' relay2(2..4) in columns 2–4, relay2(5) in column 12, and NoCh 3.
    ''' </summary>
    Private Sub makeMPPcommand(nEl As Integer, ByRef relay2() As Integer)
        ReDim mParam.Cmd1(nEl - 4, mParam.MaxN + 2) 'set command data (cmd1)
        ReDim mParam.NoCh(nEl - 4)
        '4000 ADC
        For i = 0 To nEl - 4
            mParam.Cmd1(i, 0) = relay2(0)
            mParam.Cmd1(i, 1) = relay2(i + 1)
            Dim n As Integer = 0
            Dim start As Integer = i + 2
            ' The -1 keeps the last electrode out of the potential run, so those columns stop at
            ' MaxN+1 and never reach column MaxN+2.
            Dim final As Integer = Math.Min(i + mParam.MaxN + 2, nEl - 1) - 1
            For j = start To final
                mParam.Cmd1(i, j - i) = relay2(j)
                n += 1
            Next
            mParam.Cmd1(i, mParam.MaxN + 2) = relay2(nEl - 1)
            ' Unlike the dipole-dipole rows, NoCh counts electrodes, each of them measured against
            ' the final one.
            mParam.NoCh(i) = n
        Next
        ' Both branches split the same Cmd1 rows: here each channel gets its own pair of columns,
        ' while below all channels share one final-electrode column.
        If relay2023 Then
            Dim noMeasure As Integer = 0
            For i = 0 To nEl - 4
                noMeasure += Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse)
            Next
            ' A width of 2*NoAdChUse+3 fits NoAdChUse pairs in columns 2 to 2*NoAdChUse+1.
            ReDim mParam.Cmds(noMeasure - 1, mParam.NoAdChUse * 2 + 2)
            Dim chOffset As Integer = 0
            Dim k As Integer = 0 'count command
            mParam.NoCmd = 0
            For i = 0 To nEl - 4
                ' Because the inner upper bound subtracts 1, chunks here share no electrodes: NoCh
                ' 15 with NoAdChUse 10 gives potentials at n 2–11, then n 12–16.
                For j = 0 To Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse) - 1
                    mParam.Cmds(k, 0) = mParam.Cmd1(i, 0)
                    mParam.Cmds(k, 1) = mParam.Cmd1(i, 1)
                    ' At most NoAdChUse potential electrodes per command. Each goes in an even
                    ' column from 2, with the final electrode, Cmd1 column MaxN+2, in the odd column
                    ' after it.
                    For n = chOffset + 2 To Math.Min(mParam.NoAdChUse + chOffset + 2, mParam.NoCh(i) + 2) - 1
                        'parallel connection for final electrode
                        mParam.Cmds(k, (n - chOffset - 1) * 2) = mParam.Cmd1(i, n) '1,8,10,11
                        mParam.Cmds(k, (n - chOffset - 1) * 2 + 1) = mParam.Cmd1(i, mParam.MaxN + 2)
                    Next
                    mParam.NoCmd += 1
                    chOffset += mParam.NoAdChUse
                    k += 1
                    If chOffset >= mParam.NoCh(i) Then chOffset = 0
                Next
            Next
        Else
            Dim noMeasure As Integer = 0
            For i = 0 To nEl - 4
                noMeasure += Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse)
            Next
            ' A width of NoAdChUse+3 puts potentials in columns 2 to NoAdChUse+1 and the final
            ' electrode in the last column; columns a short chunk leaves unused stay 0 from the
            ' ReDim.
            ReDim mParam.Cmds(noMeasure - 1, mParam.NoAdChUse + 2)
            Dim chOffset As Integer = 0
            Dim k As Integer = 0 'count command
            mParam.NoCmd = 0
            For i = 0 To nEl - 4
                For j = 0 To Math.Ceiling(mParam.NoCh(i) / mParam.NoAdChUse) - 1
                    mParam.Cmds(k, 0) = mParam.Cmd1(i, 0)
                    mParam.Cmds(k, 1) = mParam.Cmd1(i, 1)
                    For n = chOffset + 2 To Math.Min(mParam.NoAdChUse + chOffset + 2, mParam.NoCh(i) + 2) - 1
                        mParam.Cmds(k, n - chOffset) = mParam.Cmd1(i, n)
                    Next
                    'parallel connection for final electrode
                    mParam.Cmds(k, mParam.NoAdChUse + 2) = mParam.Cmd1(i, mParam.MaxN + 2)
                    mParam.NoCmd += 1
                    chOffset += mParam.NoAdChUse
                    k += 1
                    If chOffset >= mParam.NoCh(i) Then chOffset = 0
                Next
            Next
        End If
    End Sub
End Class
