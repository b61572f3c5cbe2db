Imports ScottPlot.Plottables
Imports ScottPlot.WinForms

''' <summary>The main window and its two tabs, run on the device stand-in's measurements.</summary>
Public Class ViewTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance, so the constructor below rebuilds the data folders and
    ''' opens a new main window for every test, and Dispose closes it afterwards.
    ''' </summary>
    Private ReadOnly form As Mainform

    Public Sub New()
        TestHome.Fresh()
        form = New Mainform()
        form.Show()
        ' Processes the window messages queued by Show, so the form has loaded its file lists
        ' before any test reads them.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' The cast throws if any list entry is not a String, which makes a wrongly filled list fail
    ''' the test.
    ''' </summary>
    Private Function Items(lb As ListBox) As String()
        Return lb.Items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub MainWindowListsTheSystemsMeasurements()
        Dim tabs As TabControl = form.Controls.OfType(Of TabControl)().Single()
        Assert.Equal({"DataView", "View T.S."}, tabs.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text))
        Dim dc As String() = {DCDipole & ".json", DCWenner & ".json"}
        ' Both tabs start on the DC folder, listing only the two DC measurements by file name.
        Assert.Equal(dc, Items(form.dataView.fileListBox))
        Assert.Equal(dc, Items(form.viewTS.fileListBox))
        ' Checking this option on each tab must switch that tab's list to the IP folder, which
        ' holds only the one IP measurement.
        form.dataView.rb_viewDCIP.Checked = True
        form.viewTS.rb_viewDCIP.Checked = True
        Assert.Equal({IPDipole & ".json"}, Items(form.dataView.fileListBox))
        Assert.Equal({IPDipole & ".json"}, Items(form.viewTS.fileListBox))
    End Sub

    <Fact>
    Public Sub DataViewComputesAndDrawsThePseudoSection()
        Dim view As colorMap = form.dataView
        Dim info As RichTextBox = view.tabPage.Controls.OfType(Of RichTextBox)().Single()
        ' No apparent-resistivity file exists yet, so the info box must report that it is missing.
        view.fileListBox.SelectedIndex = 0
        Assert.Contains("No corresponding aprj file", info.Text)

        ' Recalculating writes the .aprj file into the DC processed folder and prints the survey's
        ' header in the info box.
        FindButton(view.tabPage, "ReCal App Rho").PerformClick()
        Assert.True(File.Exists(Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".aprj")))
        Assert.Contains("Time : " & DCDipole & "  Data Dir : cRho", info.Text)
        Assert.Contains("Dipole-Dipole  EL # : 1 ~ 24 Spacing=5 N=10 cycleLen=2 Stack=1", info.Text)
        Dim bmp As Bitmap = Snapshot(view.pictureBox)
        ' ColourAt maps electrode units at 20 pixels each with a 20-pixel margin, so x 11.25 and
        ' depth 3.25 below y0 20 read pixel (245, 85).
        Assert.True(IsRed(ColourAt(bmp, 11.25, 3.25, 20)), "the body under the middle")
        Assert.True(IsBlue(ColourAt(bmp, 4.25, 2.25, 20)), "the ground beside it")

        ' Single fails unless exactly one panel on the tab holds buttons, which identifies the
        ' colour-scale adjustment panel.
        Dim adjust As Panel = view.tabPage.Controls.OfType(Of Panel)().Single(Function(p) p.Controls.OfType(Of Button).Any())
        Dim linlog As Button = adjust.Controls.OfType(Of Button)().First(Function(b) b.Name = "btn_linlogAppR")
        linlog.PerformClick()
        Assert.Equal("Lin", linlog.Text)
        Dim lin As Bitmap = Snapshot(view.pictureBox)
        ' The bar's labels, right of the bar from x 520: 100, 132, 173, 228, 300 become 100, 150, ...
        Dim labels = Function(b As Bitmap) Enumerable.Range(20, 110).SelectMany(Function(y) Enumerable.Range(520, 30).Select(Function(x) b.GetPixel(x, y).ToArgb())).ToArray()
        ' Compares a 30 by 110 pixel strip at x 520 to 549 and y 20 to 129, so the bar's labels
        ' must be redrawn after the switch to a linear scale.
        Assert.NotEqual(labels(bmp), labels(lin))
        adjust.Controls.OfType(Of Button)().First(Function(b) b.Name = "btn_appRMaxInc").PerformClick()
        ' With a higher maximum, the body's 400 ohm m no longer reaches the red end of the scale.
        Assert.False(IsRed(ColourAt(Snapshot(view.pictureBox), 11.25, 3.25, 20)), "400 is below the raised maximum")

        Dim width As Integer = view.pictureBox.Width
        ' Zooming in must widen the picture box.
        FindButton(view.tabPage, "+").PerformClick()
        Dim zoomed As Size = view.pictureBox.Size
        Assert.True(zoomed.Width > width)
        ' Another file of 24 electrodes, picked while zoomed, keeps the zoomed box.
        view.fileListBox.SelectedIndex = 1
        Assert.Equal(zoomed, view.pictureBox.Size)
        ' Zooming out once must restore the original width.
        FindButton(view.tabPage, "-").PerformClick()
        Assert.Equal(width, view.pictureBox.Width)
    End Sub

    <Fact>
    Public Sub UniformGroundIsDrawnWithAColourRange()
        Dim view As colorMap = form.dataView
        view.fileListBox.SelectedIndex = 0
        FindButton(view.tabPage, "ReCal App Rho").PerformClick()
        Dim aprj As String = Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".aprj")
        ' Loads the saved results, sets every resistivity and the range to 100, and writes them
        ' back so the next load shows uniform ground.
        Dim apr = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Mainform.dcData)(File.ReadAllText(aprj))
        apr.Rhoa01 = apr.Rhoa01.Select(Function(v) 100.0F).ToList()
        apr.Ra01.ForEach(Sub(p) p.Value = 100)
        apr.Rhoamin = 100
        apr.Rhoamax = 100
        File.WriteAllText(aprj, Newtonsoft.Json.JsonConvert.SerializeObject(apr))
        ' Selecting a different file and then the first again reloads it, because setting the same
        ' index would not raise a selection change.
        view.fileListBox.SelectedIndex = 1
        view.fileListBox.SelectedIndex = 0
        ' 100 is the scale's minimum, with the next rhoRange entry above it as the maximum.
        Assert.True(IsBlue(ColourAt(Snapshot(view.pictureBox), 11.25, 3.25, 20)))
    End Sub

    <Fact>
    Public Sub UnreadableJsonShowsNoOtherFilesData()
        ' The file is cut off mid-object, so JSON parsing of it fails.
        File.WriteAllText(Path.Combine(Mainform.dirstruct.DCDataDir, "bad.json"), "{""TaskType"": ""DC"", broken")
        Dim view As colorMap = form.dataView
        ' Switching to the IP list and back re-reads the DC folder, so the new file appears as the
        ' third entry after the two dated names.
        view.rb_viewDCIP.Checked = True
        view.rb_viewDC.Checked = True
        view.fileListBox.SelectedIndex = 0
        ' Computing data for the first file beforehand ensures that the broken file's view cannot
        ' simply keep showing it.
        FindButton(view.tabPage, "ReCal App Rho").PerformClick()
        view.fileListBox.SelectedIndex = 2
        Assert.Contains("No corresponding aprj file", view.tabPage.Controls.OfType(Of RichTextBox)().Single().Text)
        Assert.False(IsRed(ColourAt(Snapshot(view.pictureBox), 11.25, 3.25, 20)))

        Dim ts As TimeSeriesView = form.viewTS
        ts.rb_viewDCIP.Checked = True
        ts.rb_viewDC.Checked = True
        ts.fileListBox.SelectedIndex = 0
        ' The first file is loaded before the broken one, so the time-series plots must be cleared
        ' rather than keep its data.
        ts.fileListBox.SelectedIndex = 2
        FindButton(ts.tabPage, "+").PerformClick()
        Assert.Equal("", ts.tabPage.Controls.OfType(Of RichTextBox)().Single().Text)
        ' Stepping forward on the broken file still leaves the command counter at zero of zero.
        Assert.Equal("TX = 0 / 0", ts.tabPage.Controls.OfType(Of Label)().First(Function(l) l.Text.StartsWith("TX =")).Text)
        Assert.All(ts.tabPage.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of FormsPlot)()),
                   Sub(p) Assert.Empty(p.Plot.GetPlottables()))
    End Sub

    <Fact>
    Public Sub ViewTSPlotsOneCommandAndStepsThroughThem()
        Dim view As TimeSeriesView = form.viewTS
        form.Controls.OfType(Of TabControl)().Single().SelectedTab = view.tabPage
        Dim label As Label = view.tabPage.Controls.OfType(Of Label)().First(Function(l) l.Text.StartsWith("TX ="))
        view.fileListBox.SelectedIndex = 0
        ' Selecting a file writes its .d60 file into the DC processed folder and starts at command
        ' 1 of 21.
        Assert.True(File.Exists(Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".d60")))
        Assert.Equal("TX = 1 / 21", label.Text)

        Dim plots As FormsPlot() = view.tabPage.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of FormsPlot)()).ToArray()
        ' Twelve plots: transmitter voltage, transmitter current and one per level N = 1 to 10.
        Assert.Equal(12, plots.Length)
        Dim title = Function(i As Integer) plots(i).Plot.GetPlottables().OfType(Of Annotation)().Single().Text
        ' Reads the Y value of the first point of the plot's single scatter series.
        Dim first = Function(i As Integer) plots(i).Plot.GetPlottables().OfType(Of Scatter)().Single().Data.GetScatterPoints()(0).Y
        Assert.Equal({" Tx V", " Tx I", " N =  1", " N =  10"}, {title(0), title(1), title(2), title(11)})
        ' Compares to three decimal places.
        Assert.Equal(48, first(0), 3)
        Assert.Equal(0.2, first(1), 3)
        ' Plot 4 is level N = 3, since levels start at plot 2.
        Dim n3 As Double = first(4)
        Assert.True(n3 <> 0)

        ' Command 9 puts the third channel (electrodes 9, 10 to 13, 14) over the body, 400 ohm m
        ' against the ground's 100 under command 1, with the same geometric factor.
        Dim plus As Button = FindButton(view.tabPage, "+")
        ' Eight clicks move from command 1 to command 9.
        For k As Integer = 2 To 9
            plus.PerformClick()
        Next
        Assert.Equal("TX = 9 / 21", label.Text)
        ' 400 against 100 with the same geometric factor gives a ratio of 4.
        Assert.Equal(4, first(4) / n3, 3)
        FindButton(view.tabPage, "-").PerformClick()
        Assert.Equal("TX = 8 / 21", label.Text)
    End Sub

    <Fact>
    Public Sub InversionWritesAndDrawsTheModelSection()
        Dim elris As String = Path.Combine(Mainform.dirstruct.HomeDir, "elris")
        Directory.CreateDirectory(elris)
        ' Copies the inversion script from the test output folder into the elris folder under
        ' HOME.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "elris", "invert.m"), Path.Combine(elris, "invert.m"), True)
        Dim view As colorMap = form.dataView
        Dim inversion As Button = FindButton(view.tabPage, "Inversion")
        ' With no file selected, inversion must write no .invj file.
        inversion.PerformClick()
        Assert.Empty(Directory.GetFiles(Mainform.dirstruct.DCProcessedDir, "*.invj"))

        view.fileListBox.SelectedIndex = 0
        FindButton(view.tabPage, "ReCal App Rho").PerformClick()
        inversion.PerformClick()
        ' After inversion finishes, the button's text and enabled state must be restored.
        Assert.Equal("Inversion", inversion.Text)
        Assert.True(inversion.Enabled)
        Dim invj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Mainform.invData)(
            File.ReadAllText(Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".invj")))
        For r As Integer = 0 To invj.InvModel.GetUpperBound(0)
            ' Column 0 must lie within the line's length, 23 spacings of 5, and column 2 within 5
            ' spacings.
            Assert.InRange(invj.InvModel(r, 0), 0, 23 * 5)
            Assert.InRange(invj.InvModel(r, 2), 0, 5 * 5)
        Next
        Dim bmp As Bitmap = Snapshot(view.pictureBox)
        ' The model section is drawn with y0 160, so this reads pixel (245, 225).
        Assert.True(IsRed(ColourAt(bmp, 11.25, 3.25, 160)), "the model's body under the middle")
        Assert.True(IsBlue(ColourAt(bmp, 4.25, 1.25, 160)), "the model's ground beside it")
    End Sub
End Class
