' Builds a tab page where the user picks a system and DC or DCIP data, chooses a JSON
' control-parameter file, and views the matching .d60 binary waveforms one block at a time in a
' scrolling grid of 6 by 2 ScottPlot charts. A change of system or radio button refills the file
' list through setFileListBox. Choosing a file runs SetSelectedJsonFile, which reads the JSON into
' P through readJson, derives the block length nr60 and column count nc, loads the .d60 file into
' D and draws block curIcmd. The - and + buttons move curIcmd between 1 and maxIcmd and redraw. P,
' D, nr60, nc, curIcmd and maxIcmd are shared by these calls, so a file must be loaded before
' drawing shows anything.
Option Compare Text
Imports System.IO
Imports Newtonsoft.Json
Imports ScottPlot.Plottables
Imports ScottPlot.WinForms

Public Class TimeSeriesView

    Public WithEvents fileListBox As ListBox
    Private WithEvents pP As New Button
    Private WithEvents mM As New Button
    Public WithEvents rb_viewDC As New RadioButton
    Public WithEvents rb_viewDCIP As New RadioButton
    Private WithEvents scrollablePanel As Panel
    Private WithEvents adjustPanel As Panel
    Public WithEvents sysListBox As ComboBox
    Public selectedJSONFile As String = ""
    Public selectedJSONFileFull As String = ""
    Public syslistLabel As Label
    Public tabPage As TabPage
    Private _top As Integer
    Private _left As Integer
    Private Aprj As New Mainform.dcData
    Private cols As Integer = 2
    ''' <summary>
    ''' curIcmd is the 1-based block now drawn and maxIcmd the number of blocks; both are 0 while no
    ''' file is loaded, which plotWaveforms treats as nothing to draw.
    ''' </summary>
    Private curIcmd As Integer = 0
    ''' <summary>
    ''' Holds the whole .d60 file as nr60 * maxIcmd rows by nc columns, filled by readD60.
    ''' </summary>
    Private D(,) As Single
    Private dataDir As String
    ''' <summary>
    ''' SetSelectedJsonFile invokes this with the JSON name when the .d60 file is not found.
    ''' </summary>
    Private DCraw2apr As New delegateDCraw2apr(AddressOf Mainform.DCraw2apr)
    Private icmd As Integer
    Private labCmd As New Label
    Private maxIcmd As Integer = 0
    Private nr As Integer
    Private nr60 As Integer
    Private nc As Integer
    Private P As New measureTask.ControlParameter
    Private plotgapW As Integer
    Private plotgapH As Integer
    Private plotWidth As Integer
    Private plotHeight As Integer
    Private rows As Integer = 6
    Private rtbox_fileinfo As RichTextBox
    Private Serializer As New JsonSerializer
    Private SR As StreamReader
    Private tickFontSize As Integer = 9
    Private titleFontSize As Integer = 9

    ''' <summary>
    ''' Has one empty slot until the constructor resizes it to rows * cols plots; clearwaveform
    ''' stops at that empty slot when it runs during construction.
    ''' </summary>
    Dim formsPlot(0) As FormsPlot


    Public Sub New()
        tabPage = New TabPage("View T.S.")
        fileListBox = New ListBox()
        ' Focusing on hover sends mouse-wheel input to the list without a click; the panel handler
        ' below does the same for the plot area.
        AddHandler fileListBox.MouseEnter, AddressOf filelistbox_MouseEnter

        sysListBox = New ComboBox()
        syslistLabel = New Label()

        scrollablePanel = New Panel()
        AddHandler scrollablePanel.MouseEnter, AddressOf scrollablePanel_MouseEnter
        rtbox_fileinfo = New RichTextBox()

        tabPage.Controls.Add(scrollablePanel)
        tabPage.Controls.Add(mM)
        tabPage.Controls.Add(pP)
        tabPage.Controls.Add(labCmd)
        tabPage.Controls.Add(fileListBox)
        tabPage.Controls.Add(rtbox_fileinfo)
        tabPage.Controls.Add(sysListBox)
        tabPage.Controls.Add(syslistLabel)
        tabPage.Controls.Add(rb_viewDC)
        tabPage.Controls.Add(rb_viewDCIP)

        ' setDrawArea checks rb_viewDC, which already raises _SelectedSysChanded; no system is
        ' listed yet, so its Path.Combine gets Nothing and the exception is swallowed there.
        setDrawArea()
        setButtons()
        For Each sysname As String In Mainform._basicsetting.SystemList
            sysListBox.Items.Add(sysname)
        Next
        ' SystemList needs at least one entry, or setting index 0 throws. This selection runs
        ' _SelectedSysChanded, which fills the file list while formsPlot still holds only its
        ' empty slot.
        sysListBox.SelectedIndex = 0

        ' Plots are built only after the layout, since initializeWaveformPlot sizes them from the
        ' panel that setDrawArea sets.
        ReDim formsPlot(rows * cols - 1)

        initializeWaveformPlot()

    End Sub

    Private Sub scrollablePanel_MouseEnter(sender As Object, e As EventArgs)
        scrollablePanel.Focus()
    End Sub

    Private Sub filelistbox_MouseEnter(sender As Object, e As EventArgs)
        fileListBox.Focus()
    End Sub

    Public Sub initializeWaveformPlot()

        scrollablePanel.AutoScroll = True
        scrollablePanel.BackColor = Color.LightBlue

        ' Integer division rounds its Double operands first. With the 500 by 300 panel: plotWidth
        ' = 450 \ 2 = 225, plotHeight = 300 \ 3 = 100 (6 / 1.9 = 3.16 rounds to 3), plotgapW = 25
        ' \ 2 = 12, plotgapH = 30 \ 6 = 5.
        plotWidth = scrollablePanel.Width * 0.9 \ cols
        plotHeight = scrollablePanel.Height \ (rows / 1.9)
        plotgapW = scrollablePanel.Width * 0.05 \ cols
        plotgapH = scrollablePanel.Height * 0.1 \ rows

        ' Here that is 450 by 600, taller than the 300-pixel panel, so the grid scrolls
        ' vertically.
        scrollablePanel.AutoScrollMinSize = New Size(cols * plotWidth, rows * plotHeight)


        For i As Integer = 0 To rows - 1
            For j As Integer = 0 To cols - 1
                Dim index As Integer = i * cols + j
                formsPlot(index) = New FormsPlot()
                formsPlot(index).Size = New Size(plotWidth, plotHeight)
                ' The fractional gap offsets are rounded when converted to Integer; row 0, column
                ' 1 sits at x = 225 + 12 * 1.8 = 246.6, rounded to 247, and y = 5 * 0.8 = 4.
                formsPlot(index).Location = New Point(j * plotWidth + plotgapW * (j + 0.8), i * plotHeight + plotgapH * (i + 0.8))
                formsPlot(index).Plot.Axes.Bottom.TickLabelStyle.FontSize = tickFontSize
                formsPlot(index).Plot.Axes.Left.TickLabelStyle.FontSize = tickFontSize
                scrollablePanel.Controls.Add(formsPlot(index))

            Next

        Next

    End Sub

    ''' <summary>
    ''' Loads the control parameters of the selected JSON file and shows them. P is reset first, so
    ''' a file that can't be read leaves it without a FileNameBase. Any exception is swallowed, and
    ''' the info box may be left partly filled.
    ''' </summary>
    Public Sub readJson()
        Try
            P = New measureTask.ControlParameter
            ' A name with a separator is taken as a full path, and a bare name is looked up in
            ' dataDir, so setFileListBox must have set dataDir first.
            If selectedJSONFile.Contains(Path.DirectorySeparatorChar) Or selectedJSONFile.Contains(Path.AltDirectorySeparatorChar) Then
                selectedJSONFileFull = selectedJSONFile
            Else
                selectedJSONFileFull = Path.Combine(dataDir, selectedJSONFile)
            End If

            SR = New StreamReader(selectedJSONFileFull)
            Serializer = New JsonSerializer()
            P = CType(Serializer.Deserialize(SR, P.GetType()), measureTask.ControlParameter)
            SR.Close()
            SR.Dispose()

            rtbox_fileinfo.Clear()

            ' The info line shows dataDir only from its first "cRho" onward, matched regardless of
            ' case.
            Dim k As Integer = dataDir.IndexOf("cRho", StringComparison.OrdinalIgnoreCase)
            Dim info As String = " Time : " & P.FileNameBase & "  Data Dir : " & dataDir.Substring(k)
            rtbox_fileinfo.AppendText(info & vbCrLf)

            info = " " & arraytypename(P.Arraytype) & "  EL # : " & CStr(P.ElStart) & " ~ " _
                & CStr(P.ElEnd) & " Spacing=" & CStr(P.Elspacing) & " N=" & CStr(P.MaxN) _
                & " cycleLen=" & CStr(P.CycleLenval) & " Stack=" & CStr(P.NoStack)
            rtbox_fileinfo.AppendText(info)

        Catch ex As Exception
            SR?.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The directory is listed first. If the list box belongs to another thread, the whole call is
    ''' repeated on that thread through Invoke, which lists the directory again.
    ''' </summary>
    Public Sub setFileListBox(_datadir As String)
        dataDir = _datadir

        Dim filepaths As String() = Directory.GetFiles(dataDir, "*.json")
        Array.Sort(filepaths)
        If fileListBox.InvokeRequired Then
            fileListBox.Invoke(New delegate_filelist(AddressOf setFileListBox), dataDir)
        Else
            ' Clearing while an item is selected can raise SelectedValueChanged with nothing
            ' selected, and SetSelectedJsonFile's empty check turns that away.
            fileListBox.Items.Clear()
            For Each fp As String In filepaths
                fileListBox.Items.Add(Path.GetFileName(fp))
            Next
        End If
    End Sub

    Public Sub SetSelectedJsonFile(_fnjson As String)

        If String.IsNullOrEmpty(_fnjson) Then Exit Sub
        selectedJSONFile = _fnjson
        readJson()
        ' An unreadable file shows nothing, and - and + have no other file's commands to step to.
        If String.IsNullOrEmpty(P.FileNameBase) Then
            rtbox_fileinfo.Clear()
            curIcmd = 0
            maxIcmd = 0
            setCmdLabel()
            clearwaveform()
            Exit Sub
        End If
        ' nr is (OnTime + OffTime) * 4 * NoStack * SampleRate / 1000, and nr60 is nr divided by
        ' the samples per power-line cycle; both round on assignment. E.g. OnTime + OffTime =
        ' 2000, NoStack = 1 and SampleRate = 1000 give nr = 8000; with powerLineFreq 50 (20
        ' samples per cycle), nr60 = 400.
        nr = ((P.OnTime + P.OffTime) * 4 * P.NoStack * Mainform._basicsetting.SampleRate / 1000) '60Hz cycle
        nr60 = nr / (Mainform._basicsetting.SampleRate / powerLineFreq)    '60Hz cycle for view
        ' nc is the number of Single columns in each .d60 row; the last two columns become the Tx
        ' plots.
        nc = Mainform._basicsetting.nCols - 1
        Dim fn As String
        ' Option Compare Text makes this match regardless of case, so "dc" also picks the DC
        ' folder; any other TaskType uses the IP folder.
        If P.TaskType = "DC" Then
            fn = Path.Combine(Mainform.dirstruct.DCProcessedDir, P.FileNameBase + ".d60")
        Else
            fn = Path.Combine(Mainform.dirstruct.IPProcessedDir, P.FileNameBase + ".d60") 'present filenames are same for DC and IP for example Arr-7-8642-09.d20
        End If
        If Not File.Exists(fn) Then
            If String.IsNullOrEmpty(selectedJSONFile) Then Exit Sub
            Debug.WriteLine(" Create d60 file")
            ' The call runs to completion before fn is measured and read below.
            DCraw2apr.Invoke(selectedJSONFile)
        End If
        Dim fi As New FileInfo(fn)
        Dim n As Integer = fi.Length
        ' Bytes / 4 per Single / nc columns / nr60 rows gives the block count, rounded; a
        ' 52800-byte file with nc = 11 and nr60 = 400 gives 52800 / 4 / 11 / 400 = 3.
        maxIcmd = n / 4 / nc / nr60  ' N_buffer / rx / nr60
        curIcmd = 1
        ' Reads exactly nr60 * maxIcmd rows; where rounding makes that more than the file holds,
        ' readD60 fills the rest with zeros.
        D = readD60(fn, nr60 * maxIcmd, nc)
        plotWaveforms()

    End Sub

    Private Sub _SelectedDataFile(sender As Object, e As EventArgs) Handles fileListBox.SelectedValueChanged
        SetSelectedJsonFile(fileListBox.SelectedItem)
    End Sub

    ''' <summary>
    ''' Serves both radio buttons and the system box, and unchecking a radio also raises it, so a
    ''' switch between DC and DCIP can run it twice. Any exception is swallowed, such as
    ''' Directory.GetFiles failing on a missing data folder.
    ''' </summary>
    Private Sub _SelectedSysChanded(sender As Object, e As EventArgs) Handles rb_viewDC.CheckedChanged, rb_viewDCIP.CheckedChanged, sysListBox.SelectedValueChanged
        Try
            rtbox_fileinfo.Clear()
            If rb_viewDC.Checked Then
                setFileListBox(Path.Combine(Mainform.dirstruct.HomeDir, sysListBox.SelectedItem, "DataDC"))
                Debug.WriteLine(" viewDC selected")
                clearwaveform()
            ElseIf rb_viewDCIP.Checked Then
                setFileListBox(Path.Combine(Mainform.dirstruct.HomeDir, sysListBox.SelectedItem, "DataIP"))
                Debug.WriteLine(" viewDCIP selected")
                clearwaveform()
            Else
                ' Checking DC re-enters this handler, which lists the DC folder and clears the
                ' plots; the call below then lists it again.
                rb_viewDC.Checked = True
                setFileListBox(Path.Combine(Mainform.dirstruct.HomeDir, sysListBox.SelectedItem, "DataDC"))
            End If
        Catch ex As Exception
        End Try


    End Sub

    Private Sub clearwaveform()
        For i As Integer = 0 To rows * cols - 1
            ' Stops at the first missing plot, as happens before the constructor has built the
            ' grid.
            If formsPlot(i) Is Nothing Then Exit Sub
            formsPlot(i).Plot.Clear()
            formsPlot(i).Refresh()
        Next

    End Sub

    Private Sub mM_Click(sender As Object, e As EventArgs) Handles mM.Click
        ' At block 1 it stays put and skips the redraw, so the label is not refreshed then either.
        curIcmd -= 1
        If curIcmd < 1 Then
            curIcmd = 1
            Exit Sub
        End If

        plotWaveforms()

    End Sub
    Private Sub plotwaveform(x() As Single, y() As Single, i As Integer)
        ' Every single-plot redraw scrolls the panel back to its top-left corner.
        scrollablePanel.AutoScrollPosition = New Point(0, 0)

        formsPlot(i).Plot.Clear()
        Dim l1 As Scatter = formsPlot(i).Plot.Add.Scatter(x, y)
        l1.MarkerStyle = ScottPlot.MarkerStyle.None
        l1.LineColor = ScottPlot.Color.FromSDColor(Drawing.Color.Black)
        Dim titlestr As String = ""
        ' Indexes 0 and 1 hold the Tx traces; from index 2 on the title is N = index - 1, so plot
        ' 2 reads N = 1.
        If i > 1 Then
            titlestr = String.Format(" N =  {0}", i - 1)
        ElseIf i = 0 Then
            titlestr = " Tx V"
        ElseIf i = 1 Then
            titlestr = " Tx I"
        End If
        Dim t = formsPlot(i).Plot.Add.Annotation(titlestr, ScottPlot.Alignment.LowerLeft)
        t.LabelFontSize = titleFontSize
        t.LabelBackgroundColor = ScottPlot.Color.FromSDColor(Drawing.Color.Yellow).WithAlpha(0.2)

        formsPlot(i).Plot.Axes.AutoScale()
        ' Mouse pan and zoom are off, so each plot stays at its autoscaled view.
        formsPlot(i).UserInputProcessor.IsEnabled = False
        formsPlot(i).Refresh()

    End Sub
    Private Sub plotWaveforms()
        'plot c. 60Hz
        setCmdLabel()
        Debug.WriteLine("curIcmd = " & curIcmd.ToString & " maxIcmd = " & maxIcmd.ToString)
        ' The label above is still updated, e.g. to TX = 0 / 0 after a failed load.
        If curIcmd < 1 Or maxIcmd < 1 Then Exit Sub

        ' Block curIcmd covers rows (curIcmd - 1) * nr60 through curIcmd * nr60 - 1 of D; with
        ' nr60 = 400, block 2 is rows 400 to 799.
        Dim ind1 As Integer = (curIcmd - 1) * nr60
        Dim ind2 As Integer = curIcmd * nr60 - 1
        Debug.WriteLine(" ind1 = " & ind1.ToString & " ind2 = " & ind2.ToString)
        Debug.WriteLine(D.GetUpperBound(0).ToString & "  " & D.GetUpperBound(1))
        Dim j As Integer = 0
        ' The last two columns go first, sign-flipped, into plots 0 and 1; j then carries on from
        ' 2.
        For i As Integer = nc - 2 To nc - 1
            Dim tt() As Single
            Dim dat(nr60 - 1) As Single
            Dim dt As Single = 1 / powerLineFreq
            ' The x values run from dt to nr60 * dt in steps of 1 / powerLineFreq, one point per
            ' row.
            tt = Enumerable.Range(1, nr60).Select(Function(n) n * dt).ToArray
            For k As Integer = ind1 To ind2
                dat(k - ind1) = -D(k, i)
            Next
            plotwaveform(tt, dat, j)
            j += 1
        Next

        ' Column i lands in plot i + 2, titled N = i + 1.
        For i As Integer = 0 To nc - 3
            Dim tt() As Single
            Dim dat(nr60 - 1) As Single
            Dim dt As Single = 1 / powerLineFreq
            tt = Enumerable.Range(1, nr60).Select(Function(n) n * dt).ToArray
            For k As Integer = ind1 To ind2
                dat(k - ind1) = D(k, i)
            Next
            plotwaveform(tt, dat, j)
            j += 1
        Next

    End Sub

    Private Sub pP_Click(sender As Object, e As EventArgs) Handles pP.Click
        curIcmd += 1
        ' Clamps at maxIcmd without redrawing; with nothing loaded, maxIcmd is 0, so curIcmd goes
        ' back to 0.
        If curIcmd > maxIcmd Then
            curIcmd = maxIcmd
            Exit Sub
        End If

        plotWaveforms()

    End Sub

    ''' <summary>
    ''' Reads Singles row by row from the start of the file; rows and cols here hide the grid fields
    ''' of the same names. Values past the end of the file become 0, so a short file still gives a
    ''' full-size array.
    ''' </summary>
    Private Function readD60(fn As String, rows As Integer, cols As Integer) As Single(,)
        Dim D(rows - 1, cols - 1) As Single
        Using fs As New FileStream(fn, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                For r As Integer = 0 To rows - 1
                    For c As Integer = 0 To cols - 1
                        If fs.Position < fs.Length Then
                            D(r, c) = br.ReadSingle()
                        Else
                            Debug.WriteLine(" Data is incomplete")
                            D(r, c) = 0
                        End If
                    Next
                Next
            End Using
        End Using
        Return D
    End Function

    Private Sub setButtons()
        ' With the 500-pixel panel, the label starts at x 520, - at 520 + 150 + 10 = 680 and + at
        ' 520 + 40 + 150 + 20 = 730.
        Dim labtopBtn As Integer = 64
        Dim btnHeight As Integer = 30
        Dim LabLeft As Integer = 20 + scrollablePanel.Width
        Dim btnWidth As Integer = 40
        With labCmd
            .Text = ""
            .Width = 150
            .Left = LabLeft
            .Top = labtopBtn + 5
        End With
        ' Shows TX = 0 / 0 until a file is loaded.
        setCmdLabel()
        With mM
            .Text = "-"
            .Width = btnWidth
            .Left = LabLeft + labCmd.Width + 10
            .Top = labtopBtn
            .Height = btnHeight
        End With

        With pP
            .Text = "+"
            .Width = btnWidth
            .Left = LabLeft + btnWidth + labCmd.Width + 20
            .Top = labtopBtn
            .Height = btnHeight
        End With

    End Sub

    Private Sub setCmdLabel()
        labCmd.Text = "TX = " & curIcmd.ToString & " / " & maxIcmd.ToString
    End Sub

    Private Sub setDrawArea()
        With scrollablePanel
            .AutoScroll = True
            ' Every plot size and control position worked out later depends on this panel size.
            .Width = 500
            .Height = 300
            .Left = 10
            .Top = 10
        End With

        With rtbox_fileinfo
            .Width = scrollablePanel.Width
            .Left = scrollablePanel.Left
            .Top = scrollablePanel.Top + scrollablePanel.Height + 5
            .Height = 40
        End With

        Dim sysbtnTop As Integer = 5
        With syslistLabel
            .Left = 20 + scrollablePanel.Width
            .Top = 15 - sysbtnTop
            .Height = 20
            .Width = 150
            .Text = "Select System"
        End With

        With sysListBox
            .Left = 20 + scrollablePanel.Width + 130
            .Top = 2 * 5 - sysbtnTop
            .Height = 20
            .Width = 120
        End With

        Dim rbOffset As Integer = 30
        With rb_viewDC
            .Left = syslistLabel.Left
            .Top = sysListBox.Top + rbOffset
            .Text = "DC"
        End With

        With rb_viewDCIP
            .Left = sysListBox.Left
            .Top = sysListBox.Top + rbOffset
            .Text = "DCIP"
        End With

        If rb_viewDC.Checked = False And rb_viewDCIP.Checked = False Then
            rb_viewDC.Checked = True
        End If

        With fileListBox
            .Left = 20 + scrollablePanel.Width
            .Top = 99
            ' Half the panel height less 20, which is 130 pixels here.
            .Height = scrollablePanel.Height / 2 - 20
            .Width = 250
        End With

    End Sub

    Public Delegate Sub delegateDCraw2apr(_p As String)
    Public Delegate Sub delegate_filelist(_p As String)

End Class
