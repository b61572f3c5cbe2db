' Shows a "DataView" tab page where the user picks a system and a DC or DCIP data folder, then a
' JSON file in it. For that file it draws a gridded apparent-resistivity section at the top and an
' inverted model section below, each with its own colour bar. Choosing a file runs readJson, which
' reads the control parameters and derives the aprj and invj paths, then readAprj, which loads
' both files and sets the electrode count, the depth count and the colour range. resetDrawArea
' then sizes the picture box, and the Paint handler interpolates the scattered values onto a
' regular grid and colours each cell inside the section outline. Colour limits are kept as indices
' into PredefinedValues.rhoRange, shared by findnearestindex and the scale buttons, with the
' matching values held in colorAdj. Other buttons zoom, recompute apparent resistivity through a
' Mainform delegate, or run an Octave inversion and reload its output.
Option Compare Text
Imports Newtonsoft.Json
Public Class colorMap
    ''' <summary>
    ''' Delegate types for one-string calls: the first matches Mainform.DCraw2apr, and the second
    ''' lets setFileListBox call itself again on the list's UI thread.
    ''' </summary>
    Public Delegate Sub delegateDCraw2apr(ByVal _p As String)
    Public Delegate Sub delegate_filelist(ByVal _p As String)
    ''' <summary>
    ''' The ten scale buttons. setadjButtons gives each one its Name, text, place and size by its
    ''' position in this list.
    ''' </summary>
    Private adjBtnList As List(Of Control)
    Public random As Random

    Private WithEvents btn_appRMinDec As New Button
    Private WithEvents btn_appRMinInc As New Button
    Private WithEvents btn_appRMaxDec As New Button
    Private WithEvents btn_appRMaxInc As New Button
    Private WithEvents btn_linlogAppR As New Button
    Private WithEvents btn_linlogModel As New Button
    Private WithEvents btn_modMinDec As New Button
    Private WithEvents btn_modMinInc As New Button
    Private WithEvents btn_modMaxDec As New Button
    Private WithEvents btn_modMaxInc As New Button
    Public WithEvents fileListBox As ListBox
    Public WithEvents pictureBox As PictureBox
    Public WithEvents rb_viewDC As New System.Windows.Forms.RadioButton
    Public WithEvents rb_viewDCIP As New System.Windows.Forms.RadioButton
    Private WithEvents ReCalApp As New Button
    Private WithEvents Inversion As New Button
    Private WithEvents RegenButton As New Button
    Private WithEvents pP As New Button
    Private WithEvents mM As New Button
    Private WithEvents scrollPanel As Panel
    Private WithEvents adjustPanel As Panel
    Public WithEvents sysListBox As ComboBox
    Public selectedAprjFile As String
    Public selectedAprjFileFull As String
    Public selectedInvjFile As String
    Public selectedInvjFileFull As String
    Public selectedJSONFile As String = ""
    Public selectedJSONFileFull As String = ""
    Public syslistLabel As Label

    Public tabPage As TabPage
    ''' <summary>
    ''' Apparent-resistivity data of the selected file, replaced by each readAprj. Its head03_1 and
    ''' head03_2 set maxN and nEl, Rhoamin and Rhoamax pick the colour range, and Ra01 feeds gridRa.
    ''' </summary>
    Private Aprj As New Mainform.dcData
    Private colorAdj As New colorAdjust
    Private dataDir As String
    ''' <summary>
    ''' Bound when the object is built; CalAppRho calls it with the selected JSON name.
    ''' </summary>
    Private DCraw2apr As delegateDCraw2apr = AddressOf Mainform.DCraw2apr
    ''' <summary>
    ''' Cached grids for the two sections. Item1 holds grid points in electrode-spacing units, and
    ''' Item2 holds the value for the point at the same index.
    ''' </summary>
    Private gRa As Tuple(Of List(Of PointF), List(Of Single))
    Private gMod As Tuple(Of List(Of PointF), List(Of Single))
    ''' <summary>
    ''' readAprj sets both flags to True when new data arrive. Zooming, scrolling and RegenButton
    ''' set gridAgain to False, so their repaints reuse gRa. gridAgainM is only ever set to True, so
    ''' gMod is rebuilt on each paint while an invj file exists.
    ''' </summary>
    Private gridAgain As Boolean = True
    Private gridAgainM As Boolean = True

    Private gridHeight As Integer
    Private gridWidth As Integer
    Private gridWidthBase As Integer
    Private gridHeightBase As Integer
    Private icmd As Integer
    Private baseUnit As Integer
    Private Invj As New Mainform.invData
    Private lab_appR As New Label
    Private lab_Model As New Label
    Private lab_scale As New Label
    Private lab_min As New Label
    Private lab_max As New Label

    ''' <summary>
    ''' maxN is the depth-level count (head03_1) and nEl the drawn electrode count (head03_2 + 3);
    ''' both bound the outlines in checkInsideP and checkInsideM. nEl0 is the smallest count the box
    ''' width is laid out for.
    ''' </summary>
    Private maxN As Integer
    Private nEl As Integer
    Private nEl0 As Integer
    ''' <summary>
    ''' Parameters read from the selected JSON. FileNameBase names the aprj and invj files,
    ''' Arraytype picks the dot pattern in drawAxis, and the rest fills the info box.
    ''' </summary>
    Private P As New measureTask.ControlParameter
    Private prevJson As String = ""
    Private rtbox_fileinfo As RichTextBox
    Private Serializer As New JsonSerializer
    Private SR As IO.StreamReader
    Private tickLen As Integer
    Private elLen As Integer
    ''' <summary>
    ''' Plot anchors in pixels, set at the start of each drawDCData and then read by drawAxis and
    ''' drawcbar. x0 and x1 bound the electrode columns, y00 is the top of the apparent section and
    ''' y01 the top of the model section.
    ''' </summary>
    Private x0 As Integer
    Private x1 As Integer
    Private y00 As Integer
    Private y01 As Integer
    Private y02 As Integer
    ''' <summary>
    ''' zoomLevel runs from 0 to 10 in steps of 2, and zoomV = 1 + zoomLevel / 10, so the scale runs
    ''' from 1.0 to 2.0.
    ''' </summary>
    Private zoomLevel As Integer
    Private pictureBoxWidth As Integer
    Private pictureBoxHeight As Integer
    Private zoomV As Single
    ''' <summary>
    ''' Builds the page and lays it out. setDrawParam must run before setDrawArea, which sizes the
    ''' panel from pictureBoxHeight. setButtons must run after it, because the buttons sit at
    ''' scrollPanel.Width plus a margin.
    ''' </summary>
    Sub New()
        Me.tabPage = New TabPage("DataView")
        Me.fileListBox = New ListBox
        AddHandler Me.fileListBox.MouseEnter, AddressOf filelistbox_MouseEnter
        Me.sysListBox = New ComboBox()
        Me.syslistLabel = New Label
        Me.pictureBox = New PictureBox
        Me.scrollPanel = New Panel
        AddHandler Me.scrollPanel.MouseEnter, AddressOf scrollablePanel_MouseEnter
        Me.adjustPanel = New Panel
        Me.rtbox_fileinfo = New RichTextBox
        Me.scrollPanel.Controls.Add(pictureBox)
        Me.tabPage.Controls.Add(scrollPanel)
        Me.tabPage.Controls.Add(adjustPanel)
        Me.tabPage.Controls.Add(Me.mM)
        Me.tabPage.Controls.Add(Me.pP)
        Me.tabPage.Controls.Add(Me.ReCalApp)
        Me.tabPage.Controls.Add(Me.Inversion)
        Me.tabPage.Controls.Add(fileListBox)
        Me.tabPage.Controls.Add(rtbox_fileinfo)
        Me.tabPage.Controls.Add(sysListBox)
        Me.tabPage.Controls.Add(Me.syslistLabel)
        Me.tabPage.Controls.Add(rb_viewDC)
        Me.tabPage.Controls.Add(rb_viewDCIP)

        ' Order matters: setadjButtons assigns names by position here, and adjustPanelHandler
        ' dispatches on that Name.
        Me.adjBtnList = New List(Of Control) From {
            Me.btn_linlogAppR, Me.btn_linlogModel, Me.btn_appRMinDec, Me.btn_appRMinInc,
            Me.btn_appRMaxDec, Me.btn_appRMaxInc, Me.btn_modMinDec, Me.btn_modMinInc,
            Me.btn_modMaxDec, Me.btn_modMaxInc}
        For Each bt As Control In adjBtnList
            adjustPanel.Controls.Add(bt)
            AddHandler bt.Click, AddressOf adjustPanelHandler
        Next
        adjustPanel.Controls.Add(lab_appR)
        adjustPanel.Controls.Add(lab_Model)
        adjustPanel.Controls.Add(lab_scale)
        adjustPanel.Controls.Add(lab_min)
        adjustPanel.Controls.Add(lab_max)

        ' baseUnit is the pixel length of one electrode spacing at zoom 1. No file is loaded yet,
        ' so nEl is 0 and setDrawParam lays out for nEl0 electrodes.
        maxN = 10
        nEl0 = 24
        zoomLevel = 0
        zoomV = 1
        tickLen = 5
        baseUnit = 20
        gridWidthBase = 5
        gridHeightBase = 5

        Me.setadjButtons()
        Me.setDrawParam()
        Me.setDrawArea()
        Me.setButtons()

        ' At least one system name is needed, or the SelectedIndex assignment throws. Setting the
        ' index raises SelectedValueChanged, so _SelectedSysChanded fills the file list for the
        ' first system.
        For Each sys As String In Mainform._basicsetting.SystemList
            Me.sysListBox.Items.Add(sys)

        Next
        Me.sysListBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Giving the panel focus on mouse entry sends wheel input to it without a click first.
    ''' </summary>
    Private Sub scrollablePanel_MouseEnter(sender As Object, e As EventArgs)
        ' Set focus to the panel when the mouse enters
        scrollPanel.Focus()
    End Sub

    ''' <summary>
    ''' The same focus rule, for the file list.
    ''' </summary>
    Private Sub filelistbox_MouseEnter(sender As Object, e As EventArgs)
        fileListBox.Focus()
    End Sub

    ''' <summary>
    ''' Calls the delegate before readJson and readAprj, so they read whatever it leaves on disk.
    ''' resetDrawArea follows because the electrode count may have changed.
    ''' </summary>
    Sub CalAppRho()
        If String.IsNullOrEmpty(selectedJSONFile) Then Exit Sub
        DCraw2apr.Invoke(selectedJSONFile)
        readJson()
        readAprj()
        resetDrawArea()
        prevJson = selectedJSONFile
        icmd = Aprj.head03_2
        pictureBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Picks the rhoRange entries nearest to the file's Rhoamin and Rhoamax. Both the apparent and
    ''' the model scales start from these entries. Rhoamin and Rhoamax are rounded with CInt first.
    ''' On a tie, the strict &lt; keeps the lower index. For example, with neighbouring entries 30
    ''' and 50 and Rhoamin 37, the distances are 7 and 13, so 30 is chosen. When both pick the same
    ''' entry, the maximum takes the next one up (at the top of rhoRange, the minimum the one
    ''' below), so the scales keep a range.
    ''' </summary>
    Sub findnearestindex()
        PredefinedValues.iaprmin = -1
        PredefinedValues.iaprmax = -1
        Dim mindrmin As Integer = 100000000
        Dim mindrmax As Integer = 100000000
        Try
            For i As Integer = 0 To PredefinedValues.rhoRange.Length - 1
                Dim drmin As Integer = Math.Abs(PredefinedValues.rhoRange(i) - CInt(Aprj.Rhoamin))
                Dim drmax As Integer = Math.Abs(PredefinedValues.rhoRange(i) - CInt(Aprj.Rhoamax))
                If drmin < mindrmin Then
                    mindrmin = drmin
                    PredefinedValues.iaprmin = i
                    PredefinedValues.imodmin = i
                End If
                If drmax < mindrmax Then
                    mindrmax = drmax
                    PredefinedValues.iaprmax = i
                    PredefinedValues.imodmax = i
                End If
            Next
        Catch ex As Exception
            ' Any failure in the loop, such as CInt overflowing on a Rhoamin or Rhoamax beyond the
            ' Integer range, falls back to indices 0 and 10 for all four limits. The exception
            ' text is then shown in the info box.
            PredefinedValues.iaprmax = 10
            PredefinedValues.iaprmin = 0
            PredefinedValues.imodmax = 10
            PredefinedValues.imodmin = 0
            rtbox_fileinfo.Clear()
            rtbox_fileinfo.AppendText(ex.ToString)
        End Try
        If PredefinedValues.iaprmin = PredefinedValues.iaprmax Then
            If PredefinedValues.iaprmax < PredefinedValues.rhoRange.GetUpperBound(0) Then PredefinedValues.iaprmax += 1 Else PredefinedValues.iaprmin -= 1
            PredefinedValues.imodmin = PredefinedValues.iaprmin
            PredefinedValues.imodmax = PredefinedValues.iaprmax
        End If
        ' The indices stay in PredefinedValues, shared with adjustPanelHandler. colorAdj holds the
        ' resistivity values the drawing code reads.
        colorAdj.apprMin = PredefinedValues.rhoRange(PredefinedValues.iaprmin)
        colorAdj.apprMax = PredefinedValues.rhoRange(PredefinedValues.iaprmax)
        colorAdj.modrMin = PredefinedValues.rhoRange(PredefinedValues.imodmin)
        colorAdj.modrMax = PredefinedValues.rhoRange(PredefinedValues.imodmax)


    End Sub

    ''' <summary>
    ''' Grids the inversion model for the lower section. It returns the grid points and one value
    ''' per point, both ordered by position.
    ''' </summary>
    Function gridMod(ByVal _gp As GridParam) As Tuple(Of List(Of PointF), List(Of Single))
        Dim mdata As New List(Of Pointvalue)
        ' Each InvModel row gives the along-line position in column 0, the depth in column 2 and
        ' the value in column 4. Dividing by elspacing puts them in the grid's electrode-spacing
        ' units.
        For iv As Integer = 0 To Invj.InvModel.GetUpperBound(0)
            mdata.Add(New Pointvalue With {
                      .X = Invj.InvModel(iv, 0) / Aprj.elspacing,
                      .Y = Invj.InvModel(iv, 2) / Aprj.elspacing,
                      .Value = Invj.InvModel(iv, 4)})
        Next
        Dim stepV As Single = _gp.stepV
        Dim radius As Single = _gp.radius
        Dim noNeighbors As Integer = _gp.noNeighbors
        Dim power As Single = _gp.power
        Dim gridVector As New List(Of PointF)
        Dim listvalues As List(Of Single)
        ' The outer loop walks along the line and stores it in X, and the inner loop walks down in
        ' depth and stores it in Y. With head03_2 = 24, head03_1 = 10 and step 0.25, X runs 1 to
        ' 26 (101 values) and Y runs 0 to 5 (21 values), giving 2121 points.
        For iy As Single = 1 To Aprj.head03_2 + 2 Step stepV
            For ix As Single = 0 To Aprj.head03_1 / 2 Step stepV
                gridVector.Add(New PointF With {.X = iy, .Y = ix})
            Next
        Next
        ' IDG.IDW gets the power, neighbour count and radius from the GridParam. drawDCData pairs
        ' its results with gridVector by index.
        listvalues = IDG.IDW(mdata, gridVector, power, noNeighbors, radius)
        Dim gM As New Tuple(Of List(Of PointF), List(Of Single))(gridVector, listvalues)


        Return gM
    End Function

    ''' <summary>
    ''' Grids the apparent-resistivity samples in Ra01 the same way for the upper section.
    ''' </summary>
    Function gridRa(ByVal _gp As GridParam) As Tuple(Of List(Of PointF), List(Of Single))

        Dim stepV As Single = _gp.stepV
        Dim radius As Single = _gp.radius
        Dim noNeighbors As Integer = _gp.noNeighbors
        Dim power As Single = _gp.power
        Dim radata As New List(Of Pointvalue)(Aprj.Ra01)
        Dim gridVector As New List(Of PointF)
        Dim listvalues As List(Of Single)
        ' With head03_2 = 24, head03_1 = 10 and step 0.25, X runs 1 to 27 (105 values) and Y runs
        ' 0.5 to 5.75 (22 values), giving 2310 points.
        For iy As Single = 1 To Aprj.head03_2 + 3 Step stepV
            For ix As Single = 0.5 To (Aprj.head03_1 + 1.5) / 2 Step stepV
                gridVector.Add(New PointF With {.X = iy, .Y = ix})
            Next
        Next
        listvalues = IDG.IDW(radata, gridVector, power, noNeighbors, radius)

        Dim gR As New Tuple(Of List(Of PointF), List(Of Single))(gridVector, listvalues)


        Return gR
    End Function

    ''' <summary>
    ''' Needs readJson first, since it reads the two paths readJson builds. Loading an aprj file
    ''' resets nEl, maxN and the colour range; the invj file only replaces Invj.
    ''' </summary>
    Sub readAprj()

        If IO.File.Exists(Me.selectedAprjFileFull) Then
            SR = New IO.StreamReader(Me.selectedAprjFileFull)
            Try
                ' Finally closes the reader even when deserialising throws; the exception still
                ' propagates to the caller.
                Me.Aprj = Serializer.Deserialize(SR, Aprj.GetType)
            Finally
                SR.Close()
                SR.Dispose()
            End Try
            ' For example, head03_2 = 24 gives 27 electrode columns.
            nEl = Me.Aprj.head03_2 + 3
            maxN = Me.Aprj.head03_1
            gridAgain = True
            ' A Rhoamin of 0 is taken as not stored. Mainform.findMinMax gets Rhoa01 and both
            ' bounds before findnearestindex reads them.
            If Me.Aprj.Rhoamin = 0 Then
                Mainform.findMinMax(Me.Aprj.Rhoa01, Me.Aprj.Rhoamin, Me.Aprj.Rhoamax)
            End If
            findnearestindex()
        Else
            rtbox_fileinfo.Clear()
            rtbox_fileinfo.AppendText("No corresponding aprj file. Select Other json")
        End If
        ' Without an invj file the previous Invj stays in memory. drawDCData still skips the model
        ' section, because it checks that the file exists.
        If IO.File.Exists(Me.selectedInvjFileFull) Then
            SR = New IO.StreamReader(selectedInvjFileFull)
            Invj = Serializer.Deserialize(SR, Invj.GetType)
            gridAgainM = True
            SR.Close()
            SR.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Reads the control parameters of the selected JSON, derives the aprj and invj names from
    ''' FileNameBase, and writes a two-line summary to the info box.
    ''' </summary>
    Sub readJson()
        Try
            ' Cleared first, so a file that can't be read leaves no other file's data selected.
            Me.selectedAprjFile = ""
            Me.selectedAprjFileFull = ""
            Me.selectedInvjFile = ""
            Me.selectedInvjFileFull = ""
            ' A name containing a separator is used as given, and a bare name is resolved against
            ' dataDir. The aprj and invj paths are always built under dataDir\Processed.
            If Me.selectedJSONFile.Contains(IO.Path.DirectorySeparatorChar) Or selectedJSONFile.Contains(IO.Path.AltDirectorySeparatorChar) Then
                Me.selectedJSONFileFull = Me.selectedJSONFile
            Else
                Me.selectedJSONFileFull = IO.Path.Combine(Me.dataDir, Me.selectedJSONFile)
            End If
            SR = New IO.StreamReader(Me.selectedJSONFileFull)
            Serializer = New JsonSerializer()
            P = Serializer.Deserialize(SR, P.GetType)
            Me.selectedAprjFile = Me.P.FileNameBase & ".aprj"
            Me.selectedAprjFileFull = IO.Path.Combine(Me.dataDir, "Processed", Me.P.FileNameBase & ".aprj")
            Me.selectedInvjFile = Me.P.FileNameBase & ".invj"
            Me.selectedInvjFileFull = IO.Path.Combine(Me.dataDir, "Processed", Me.P.FileNameBase & ".invj")
            Debug.WriteLine("readJson(): selected Aprj file : " & Me.selectedAprjFileFull)
            Debug.WriteLine("readJson(): selected invj file : " & Me.selectedInvjFileFull)
            Me.SR.Close()
            Me.SR.Dispose()
            Me.rtbox_fileinfo.Clear()

            ' If dataDir does not contain "cRho", IndexOf returns -1 and Substring throws. The
            ' Catch then leaves the info box cleared.
            Dim ifind As Integer = Me.dataDir.IndexOf("cRho", StringComparison.OrdinalIgnoreCase)
            Dim st1 As String = " Time : " & P.FileNameBase & "  Data Dir : " & Me.dataDir.Substring(ifind)
            Me.rtbox_fileinfo.AppendText(st1 & vbCrLf)
            st1 = " " & PredefinedValues.arraytypename(P.Arraytype) & "  EL # : " & CStr(P.ElStart) & " ~ " & CStr(P.ElEnd) & " Spacing=" & CStr(P.Elspacing) &
                " N=" & CStr(P.MaxN) & " cycleLen=" & CStr(P.CycleLenval) & " Stack=" & CStr(P.NoStack)
            Me.rtbox_fileinfo.AppendText(st1)
        Catch ex As Exception
            ' If the failure comes before the paths are set, they stay empty, so readAprj finds no
            ' aprj file and shows its message.
            SR?.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the given JSON without resetDrawArea, so the picture box keeps its size.
    ''' </summary>
    Sub redrawData(ByVal jsonfile As String, ByVal _icmd As Integer)
        selectedJSONFile = jsonfile
        readJson()
        readAprj()
        icmd = _icmd
        pictureBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Reloads the current selection, as runInversion does after Octave ends.
    ''' </summary>
    Sub redrawData()
        readJson()
        readAprj()
        pictureBox.Invalidate()

    End Sub

    ''' <summary>
    ''' Runs Octave on the selected aprj file and reloads the result. It does nothing until both a
    ''' file and dataDir are set.
    ''' </summary>
    Sub runInversion()
        Dim outp As New Process
        Dim osverdata As OperatingSystem = Environment.OSVersion
        ' The script folder is two levels above dataDir. Output goes to dataDir\Processed, where
        ' readAprj looks for the invj file.
        Dim elrisdir = IO.Path.Combine(Me.dataDir, "..", "..", "elris")
        Dim invfn = IO.Path.Combine(elrisdir, "invert.m")
        Dim odir As String = IO.Path.Combine(Me.dataDir, "Processed")
        If String.IsNullOrEmpty(Me.selectedAprjFile) Or String.IsNullOrEmpty(dataDir) Then
            Exit Sub
        End If
        Me.Inversion.Text = "Inv ..."
        Me.Inversion.Enabled = False
        If osverdata.Platform = PlatformID.Win32NT Then
            outp.StartInfo.FileName = "octave-cli"
        Else
            outp.StartInfo.FileName = "/usr/bin/octave-cli"
        End If
        ' Each path is wrapped in double quotes so a folder with spaces stays one argument. The
        ' aprj file is passed by name only.
        outp.StartInfo.Arguments = "-V -p """ & elrisdir & """ """ & invfn & """ """ & elrisdir & """ """ & odir & """ """ & selectedAprjFile & """"
        outp.Start()
        ' WaitForExit blocks the calling thread (the UI thread, when the button is clicked) until
        ' Octave ends. Only then is the button restored and the data reloaded.
        outp.WaitForExit()
        Me.Inversion.Text = "Inversion"
        Me.Inversion.Enabled = True
        Me.redrawData()
        outp.Close()
        outp.Dispose()

    End Sub

    ''' <summary>
    ''' Lists the *.json names of a folder, sorted, in the file list, and makes that folder the
    ''' dataDir used by every later path.
    ''' </summary>
    Sub setFileListBox(ByVal _datadir As String)
        Me.dataDir = _datadir
        Dim fileArray As String() = System.IO.Directory.
            GetFiles(Me.dataDir, "*.json")
        Array.Sort(fileArray)
        ' From another thread, the method calls itself again on the list's thread, and that call
        ' lists the folder a second time before filling the box.
        If Me.fileListBox.InvokeRequired Then
            Me.fileListBox.Invoke(New delegate_filelist(AddressOf setFileListBox), New Object() {Me.dataDir})
        Else
            Me.fileListBox.Items.Clear()
            For Each fn As String In fileArray
                Me.fileListBox.Items.Add(IO.Path.GetFileName(fn))
            Next
        End If
    End Sub
    ''' <summary>
    ''' An empty name, which is what CStr gives when nothing is selected, changes nothing. Otherwise
    ''' it runs the full reload: parameters, data, a layout for the new electrode count, then a
    ''' repaint.
    ''' </summary>
    Sub SetSelectedJsonFile(ByVal _fnjson As String)
        If String.IsNullOrEmpty(_fnjson) Then Exit Sub
        selectedJSONFile = _fnjson
        readJson()
        readAprj()
        resetDrawArea()
        pictureBox.Invalidate()
        Debug.WriteLine("SetSelectedJsonFile : Class_CM.vb : L 1019")
        Debug.WriteLine("SetSelectedJsonFile : " & Me.selectedJSONFile)

    End Sub
    Private Sub _CalAppRho(sender As Object, e As EventArgs) Handles ReCalApp.Click
        Me.CalAppRho()
    End Sub

    Private Sub _runInversion(sender As Object, e As EventArgs) Handles Inversion.Click
        Dim bt As Button = sender
        If bt.Enabled Then
            Me.runInversion()
        End If
    End Sub


    ''' <summary>
    ''' Clearing the list leaves SelectedItem as Nothing; CStr turns that into an empty string,
    ''' which SetSelectedJsonFile ignores.
    ''' </summary>
    Private Sub _SelectedDataFile(sender As Object, e As EventArgs) Handles fileListBox.SelectedValueChanged

        SetSelectedJsonFile(CStr(Me.fileListBox.SelectedItem))
    End Sub

    ''' <summary>
    ''' Any change of system or of data type rebuilds the file list from
    ''' HomeDir\&lt;system&gt;\DataDC or DataIP.
    ''' </summary>
    Private Sub _SelectedSysChanded(sender As Object, e As EventArgs) Handles rb_viewDC.CheckedChanged, rb_viewDCIP.CheckedChanged, sysListBox.SelectedValueChanged
        Try
            Me.rtbox_fileinfo.Clear()
            If Me.rb_viewDC.Checked Then
                setFileListBox(IO.Path.Combine(Mainform.dirstruct.HomeDir, CStr(sysListBox.SelectedItem), "DataDC"))
            ElseIf Me.rb_viewDCIP.Checked Then
                setFileListBox(IO.Path.Combine(Mainform.dirstruct.HomeDir, CStr(sysListBox.SelectedItem), "DataIP"))
            Else
                ' When neither radio button is checked, DC is checked here. That raises
                ' CheckedChanged and runs this handler again before the DC folder is listed.
                Me.rb_viewDC.Checked = True
                setFileListBox(IO.Path.Combine(Mainform.dirstruct.HomeDir, CStr(sysListBox.SelectedItem), "DataDC"))
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Select Case follows Option Compare Text here, so the Name match ignores case. The two scale
    ''' buttons toggle between Lin and Log, and the others step an index into rhoRange and copy its
    ''' value into colorAdj.
    ''' </summary>
    Private Sub adjustPanelHandler(sender As Object, e As EventArgs)
        Dim bt As Button = CType(sender, Button)
        Dim bname As String = bt.Name
        Select Case bname
            Case "btn_linlogAppR"
                If bt.Text.Equals("Log") Then
                    bt.Text = "Lin"
                    colorAdj.apprScale = "Lin"
                Else
                    bt.Text = "Log"
                    colorAdj.apprScale = "Log"
                End If
            Case "btn_linlogModel"
                If bt.Text.Equals("Log") Then
                    bt.Text = "Lin"
                    colorAdj.modrScale = "Lin"
                Else
                    bt.Text = "Log"
                    colorAdj.modrScale = "Log"
                End If
            ' Minimums stop at index 0 and maximums at the top of rhoRange.
            Case "btn_appRMinDec"
                PredefinedValues.iaprmin -= 1
                If PredefinedValues.iaprmin <= 0 Then PredefinedValues.iaprmin = 0
                colorAdj.apprMin = PredefinedValues.rhoRange(PredefinedValues.iaprmin)
            Case "btn_appRMinInc"
                PredefinedValues.iaprmin += 1
                ' A minimum never reaches its maximum: stepping onto it steps back. For example,
                ' iaprmin 3 and iaprmax 4: ">>" gives 4, which equals the maximum, so it returns
                ' to 3 and nothing changes.
                If PredefinedValues.iaprmin = PredefinedValues.iaprmax Then PredefinedValues.iaprmin -= 1
                colorAdj.apprMin = PredefinedValues.rhoRange(PredefinedValues.iaprmin)
            Case "btn_modMinDec"
                PredefinedValues.imodmin -= 1
                If PredefinedValues.imodmin <= 0 Then PredefinedValues.imodmin = 0
                colorAdj.modrMin = PredefinedValues.rhoRange(PredefinedValues.imodmin)
            Case "btn_modMinInc"
                PredefinedValues.imodmin += 1
                If PredefinedValues.imodmin = PredefinedValues.imodmax Then PredefinedValues.imodmin -= 1
                colorAdj.modrMin = PredefinedValues.rhoRange(PredefinedValues.imodmin)
            Case "btn_appRMaxDec"
                PredefinedValues.iaprmax -= 1
                ' Likewise, a maximum that steps down onto its minimum steps back up.
                If PredefinedValues.iaprmax = PredefinedValues.iaprmin Then PredefinedValues.iaprmax += 1
                colorAdj.apprMax = PredefinedValues.rhoRange(PredefinedValues.iaprmax)
            Case "btn_appRMaxInc"
                PredefinedValues.iaprmax += 1
                If PredefinedValues.iaprmax > PredefinedValues.rhoRange.GetUpperBound(0) Then PredefinedValues.iaprmax = PredefinedValues.rhoRange.GetUpperBound(0)
                colorAdj.apprMax = PredefinedValues.rhoRange(PredefinedValues.iaprmax)
            Case "btn_modMaxDec"
                PredefinedValues.imodmax -= 1
                If PredefinedValues.imodmax = PredefinedValues.imodmin Then PredefinedValues.imodmax += 1
                colorAdj.modrMax = PredefinedValues.rhoRange(PredefinedValues.imodmax)
            Case "btn_modMaxInc"
                PredefinedValues.imodmax += 1
                If PredefinedValues.imodmax > PredefinedValues.rhoRange.GetUpperBound(0) Then PredefinedValues.imodmax = PredefinedValues.rhoRange.GetUpperBound(0)
                colorAdj.modrMax = PredefinedValues.rhoRange(PredefinedValues.imodmax)
        End Select
        pictureBox.Invalidate()
    End Sub

#Region "Draw"
    ''' <summary>
    ''' Tests whether a point in electrode-spacing units lies inside the model outline: sides of
    ''' slope 2.5 from x = 1 and x = nEl - 2, a top at 0 and a bottom at maxN * 0.5 - 0.25. With nEl
    ''' 27 and maxN 10, at x = 1.375 the left side allows y up to 0.9375.
    ''' </summary>
    Private Function checkInsideM(ByVal _x As Single, ByVal _y As Single) As Boolean
        Dim chA As Double = _y - 2.5 * (_x - 1)
        Dim chB As Double = _y + 2.5 * (_x - nEl + 2)
        Dim chC As Double = _y - 0
        Dim chD As Double = _y - maxN * 0.5 + 0.25
        Dim ch As Boolean = True
        ch = ch And chA <= 0
        ch = ch And chB <= 0
        ch = ch And chC >= 0
        ch = ch And chD <= 0
        Return ch
    End Function
    ''' <summary>
    ''' Tests whether a point lies inside the apparent section's outline: y &lt;= x, y &lt;= nEl -
    ''' 1.25 - x, and 0.75 &lt;= y &lt;= (maxN + 1) / 2. With nEl 27 and maxN 10, (4.875, 0.875) is
    ''' inside, while (1.875, 2.375) fails y &lt;= x.
    ''' </summary>
    Private Function checkInsideP(ByVal _x As Single, ByVal _y As Single) As Boolean
        Dim chA As Single = _y - _x
        Dim ChB As Double = _y + _x - (nEl - 1.25)
        Dim ChC As Double = _y - 0.75
        Dim ChD As Double = _y - (maxN + 1) * 0.5
        Dim ch As Boolean = True
        ch = ch And chA <= 0
        ch = ch And ChB <= 0
        ch = ch And ChC >= 0
        ch = ch And ChD <= 0
        Return ch
    End Function

    ''' <summary>
    ''' Draws both electrode axes with numbered ticks, the model grid, both colour bars and, for
    ''' some array types, a dot per measurement position. It uses the anchors drawDCData sets.
    ''' </summary>
    Private Sub drawAxis(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim gr As Graphics = e.Graphics
        Dim dashPen As New Pen(Color.Black, 1)
        Dim gridPen As New Pen(Color.Gray, 0.75)
        Dim dfont As New Font("Arialnarrow", 7)
        Dim dBrush As New SolidBrush(Color.Black)
        gr.DrawLine(dashPen, x0, y00, x1, y00)
        gr.DrawLine(dashPen, x0, y01, x1, y01)
        ' Half of tickLen is 2.5, and assigning to Integer rounds half to even. At y00 = 20 the
        ' tick runs from 18 (17.5 rounded) to 22 (22.5 rounded).
        Dim ytick0 As Integer = y00 - tickLen / 2
        Dim ytick1 As Integer = y00 + tickLen / 2
        Dim ytick0M As Integer = y01 - tickLen / 2
        Dim ytick1M As Integer = y01 + tickLen / 2

        ' Electrode ix sits at x0 + (ix - 1) * elLen. The grid loops below are inside this loop,
        ' so their lines are drawn once per electrode.
        For ix As Integer = 1 To nEl
            Dim xp As Integer = baseUnit + (ix - 1) * elLen
            gr.DrawLine(dashPen, xp, ytick0, xp, ytick1)
            gr.DrawString(ix.ToString, dfont, dBrush, xp - 5, ytick0 - 15)
            gr.DrawLine(dashPen, xp, ytick0M, xp, ytick1M)
            gr.DrawString(ix.ToString, dfont, dBrush, xp - 5, ytick0M - 15)
            For i As Integer = 1 To 5
                Dim yp As Integer = y01 + elLen * i
                gr.DrawLine(gridPen, x0, yp, x1, yp)
            Next
            For i As Integer = 1 To nEl
                Dim xp1 As Integer = x0 + (i - 1) * elLen
                gr.DrawLine(gridPen, xp1, y01, xp1, y01 + elLen * 5)
            Next
        Next
        drawcbar(gr, dfont, dBrush, 0)
        drawcbar(gr, dfont, dBrush, 1)

        ' Array types 0 and 2 get a dot at km = j + 1 + i / 2 and kn = 1 + (i - 1) / 2. For
        ' example, i = 1 and j = 1 give km 2.5 and kn 1, which places the dot at (50, 40) at zoom
        ' 1. The other types draw none.
        Select Case P.Arraytype
            Case 0, 2
                For i As Integer = 1 To 10
                    For j As Integer = 1 To nEl - 2 - i
                        Dim km As Single = (j + 1 + j + 1 + i) / 2
                        Dim kn As Single = 1 + (i - 1) * 0.5
                        Dim xp As Integer = baseUnit + CInt((km - 1) * elLen)
                        Dim yp As Integer = baseUnit + CInt(kn * elLen)
                        gr.DrawEllipse(dashPen, xp, yp, 2, 2)
                    Next
                Next
            Case 1
            Case 3
            Case 4
        End Select
    End Sub

    ''' <summary>
    ''' Draws a vertical colour bar right of x1, for the apparent section when iloc is 0 and for the
    ''' model otherwise. The bar has one coloured line per pixel and five value labels.
    ''' </summary>
    Private Sub drawcbar(ByRef gr As Graphics, ByVal dFont As Font, ByVal dBrush As Brush, ByVal iloc As Integer)

        Dim xl, xpb, lenCbar, xspace, ypbase As Integer
        Dim gridPen As New Pen(Color.Gray, 0.75)
        xspace = 20
        xpb = Me.x1 + xspace
        lenCbar = 15
        Dim crange As Single
        Dim deltaC As Single
        Dim cmax, cmin As Single
        Dim scale As String
        If iloc = 0 Then
            ypbase = y00
            cmin = colorAdj.apprMin
            cmax = colorAdj.apprMax
            scale = colorAdj.apprScale

        Else
            ypbase = y01
            cmin = colorAdj.modrMin
            cmax = colorAdj.modrMax
            scale = colorAdj.modrScale
        End If
        ' The bar is five spacings tall: 100 px at zoom 1.
        xl = elLen * 5
        Dim nn = 5
        crange = (cmax - cmin) / xl
        deltaC = (cmax - cmin) / (nn - 1)
        Dim lst_value As New List(Of Integer)

        Dim te As Single

        ' Linear labels are evenly spaced and rounded. From 10 to 1000, deltaC is 247.5, giving
        ' 10, 258, 505, 752 and 1000, because CInt rounds half to even.
        If scale.Equals("Lin") Then
            lst_value.Add(CInt(cmin))
            For im As Integer = 1 To nn - 2
                lst_value.Add(CInt(cmin + im * deltaC))
            Next
            lst_value.Add(CInt(cmax))
        Else
            ' Log labels are evenly spaced in log10 and stored as Integer. From 10 to 1000, deltaC
            ' is 0.5, giving 10, 32, 100, 316 and 1000.
            crange = (Math.Log10(cmax) - Math.Log10(cmin)) / xl
            deltaC = (Math.Log10(cmax) - Math.Log10(cmin)) / (nn - 1)

            lst_value.Add(cmin)
            For im As Integer = 1 To nn - 2
                lst_value.Add(10 ^ (Math.Log10(cmin) + im * deltaC))
            Next
            lst_value.Add(cmax)

        End If
        gr.DrawRectangle(gridPen, xpb, ypbase, lenCbar, xl)
        Dim x0 As Integer = xpb
        Dim y0 As Integer = ypbase + xl
        Dim x1 As Integer = xpb + lenCbar
        Dim y1 As Integer = ypbase + xl
        ' Row i counts up from the bottom edge, starting at cmin. MapRainbowColor gets cmax as its
        ' red end, so the bottom is blue and the top is near red.
        For i As Integer = 1 To xl

            If scale.Equals("Lin") Then
                te = cmin + (i - 1) * crange
            Else
                te = 10 ^ (Math.Log10(cmin) + (i - 1) * crange)
            End If

            Dim colc As Color = MapRainbowColor(te, cmax, cmin, scale)
            Using penTmp As New Pen(colc, 1)
                gr.DrawLine(penTmp, x0, y0 - i, x1, y1 - i)
            End Using
        Next
        ' Each label is raised by its offset from cmin over crange. Linear from 10 to 1000 at zoom
        ' 1 gives crange 9.9, so 505 sits 50 px above strPY = ypbase + 95.
        Dim strPX As Integer = xpb + lenCbar + 5
        Dim strPY As Integer = y1 - 5
        For Each valuetmp As Integer In lst_value
            Dim ystr As Integer
            If scale.Equals("Lin") Then
                ystr = Int(strPY - (valuetmp - cmin) / crange)
            Else
                ystr = Int(strPY - (Math.Log10(valuetmp) - Math.Log10(cmin)) / crange)
            End If

            gr.DrawString(valuetmp.ToString, dFont, dBrush, strPX, ystr)
        Next


    End Sub

    ''' <summary>
    ''' Same bar, with labels stepped linearly from cmin. The step is the integer range over 4,
    ''' raised by one when it is not a multiple of 5.
    ''' </summary>
    Private Sub drawcbar_old(ByRef gr As Graphics, ByVal dFont As Font, ByVal dBrush As Brush, ByVal iloc As Integer)
        Dim xl, xpb, lenCbar, xspace, ypbase As Integer
        Dim dashPen As New Pen(Color.Black, 1)
        Dim gridPen As New Pen(Color.Gray, 0.75)
        xspace = 20
        xpb = Me.x1 + xspace
        lenCbar = 15
        Dim crange As Single
        Dim deltaC As Single
        Dim cmax, cmin As Single
        Dim scale As String
        If iloc = 0 Then
            ypbase = y00
            cmin = colorAdj.apprMin
            cmax = colorAdj.apprMax
            scale = colorAdj.apprScale

        Else
            ypbase = y01
            cmin = colorAdj.modrMin
            cmax = colorAdj.modrMax
            scale = colorAdj.modrScale
        End If
        xl = elLen * 5
        crange = (cmax - cmin) / xl
        Dim xc As Single = cmin
        ' For example, from 10 to 110, Int(25) gives 25, a multiple of 5, so the labels are 10,
        ' 35, 60, 85 and 110. From 1 to 1000, Int(249.75) gives 249, which becomes 250.
        deltaC = Convert.ToSingle(Int((cmax - cmin) / 4))
        If deltaC Mod 5 <> 0 Then
            deltaC += 1
        End If
        gr.DrawRectangle(gridPen, xpb, ypbase, lenCbar, xl)
        Dim x0 As Integer = xpb
        Dim y0 As Integer = ypbase + xl
        Dim x1 As Integer = xpb + lenCbar
        Dim y1 As Integer = ypbase + xl
        For i As Integer = 1 To xl
            Dim colc As Color = MapRainbowColor(xc, cmax, cmin, scale)
            Dim penTmp As New Pen(colc, 1)
            gr.DrawLine(penTmp, x0, y0 - i, x1, y1 - i)
            xc += crange
        Next
        Dim y0str As Integer = xpb + lenCbar + 5
        Dim y1str As Integer = y0 - 5
        For valuetmp As Integer = CInt(cmin) To CInt(cmax) Step deltaC
            Dim ystr As Integer = Int(y1str - (valuetmp - cmin) / crange)
            gr.DrawString(valuetmp.ToString, dFont, dBrush, y0str, ystr)
        Next
        ' With cmin 1 and cmax 1000 the stepped labels are 1, 251, 501 and 751, so cmax is added
        ' at the top.
        If cmin = 1 Then
            Dim ystr As Integer = Int(y1str - (cmax - cmin) / crange)
            gr.DrawString(cmax.ToString, dFont, dBrush, y0str, ystr)
        End If
    End Sub


    ''' <summary>
    ''' Paints the file's sections. Every grid point inside its outline and above zero becomes a
    ''' filled cell coloured from the current limits, and the axes are drawn over the cells. Any
    ''' exception ends the paint with a debug line, leaving whatever was drawn so far.
    ''' </summary>
    Private Sub drawDCData(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pictureBox.Paint
        Try
            If String.IsNullOrEmpty(Me.selectedJSONFile) Then Exit Sub
            Dim gr As Graphics = e.Graphics
            ' The apparent grid uses radius 1.5 with 3 neighbours, and the model grid uses radius
            ' 3 with 4. Both use step 0.25 and power 2.
            Dim paramP As New GridParam With {.stepV = 0.25, .radius = 1.5, .noNeighbors = 3, .power = 2}
            Dim paramM As New GridParam With {.stepV = 0.25, .radius = 3, .noNeighbors = 4, .power = 2}

            x0 = baseUnit
            x1 = x0 + (nEl - 1) * elLen
            y00 = baseUnit
            ' At zoom 1, y00 is 20 and y01 is 160.
            y01 = CInt(baseUnit * 8 * zoomV)
            y02 = y01 + baseUnit * zoomV * 5.5
            ' A cell is one grid step wide: 20 * 0.25 = 5 px at zoom 1, and 7 px at zoom 1.4,
            ' matching 0.25 * elLen.
            gridWidthBase = baseUnit * paramP.stepV
            gridHeightBase = baseUnit * paramP.stepV
            ' Shifting by half a step centres each cell on its grid point; the outline test uses
            ' the shifted corner.
            Dim dgrid As Single = paramP.stepV / 2
            gridWidth = Convert.ToInt32(gridWidthBase * zoomV)
            gridHeight = Convert.ToInt32(gridHeightBase * zoomV)
            If IO.File.Exists(selectedAprjFileFull) Then

                If gridAgain Then gRa = gridRa(paramP)
                Dim ival As Integer = 0
                For Each pt As PointF In gRa.Item1
                    Dim px As Single = pt.X - dgrid
                    Dim py As Single = pt.Y - dgrid
                    Dim pv As Single = gRa.Item2(ival)
                    If checkInsideP(px, py) And pv > 0 Then
                        ' Point (5, 1) at zoom 1 shifts to (4.875, 0.875), giving the cell corner
                        ' 20 + 98 and 20 + 18. Convert.ToInt32 rounds 97.5 and 17.5 to even.
                        Dim gx As Integer = x0 + Convert.ToInt32(px * elLen)
                        Dim gy As Integer = y00 + Convert.ToInt32(py * elLen)
                        Dim colc As Color = MapRainbowColor(pv, colorAdj.apprMax, colorAdj.apprMin, colorAdj.apprScale)

                        Using pn As New Pen(colc, 1), brush As New SolidBrush(colc)
                            gr.DrawRectangle(pn, gx, gy, gridWidth, gridHeight)
                            Dim rect As New Rectangle(gx, gy, gridWidth, gridHeight)
                            gr.FillRectangle(brush, rect)
                        End Using

                    End If
                    ival += 1
                Next
            End If
            If IO.File.Exists(Me.selectedInvjFileFull) Then

                If gridAgainM Then gMod = gridMod(paramM)
                Dim ival As Integer = 0
                For Each pt As PointF In gMod.Item1
                    Dim px As Single = pt.X - dgrid
                    Dim py As Single = pt.Y - dgrid
                    Dim pv As Single = gMod.Item2(ival)

                    If checkInsideM(px, py) And pv > 0 Then
                        Dim gx As Integer = x0 + Convert.ToInt32(px * elLen)
                        Dim gy As Integer = y01 + Convert.ToInt32(py * elLen)
                        Dim colc As Color = MapRainbowColor(pv, colorAdj.modrMax, colorAdj.modrMin, colorAdj.modrScale)

                        Using pn As New Pen(colc, 1), brush As New SolidBrush(colc)
                            gr.DrawRectangle(pn, gx, gy, gridWidth, gridHeight)
                            Dim rect As New Rectangle(gx, gy, gridWidth, gridHeight)
                            gr.FillRectangle(brush, rect)
                        End Using


                    End If
                    ival += 1
                Next
            End If
            drawAxis(sender, e)
        Catch ex As Exception
            Debug.WriteLine("Exception : DrawDCData : Class_CM.vb : L857")
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Each channel is 0 to 255 from the shared random field, which must be assigned first.
    ''' </summary>
    Private Function GenerateRandomColor() As Color
        Dim red As Integer = random.Next(256)
        Dim green As Integer = random.Next(256)
        Dim blue As Integer = random.Next(256)

        Return Color.FromArgb(red, green, blue)
    End Function

    ''' <summary>
    ''' Red is fixed at 255, while green and blue are x and y modulo 256. A negative input gives a
    ''' negative remainder, which FromArgb rejects.
    ''' </summary>
    Private Function getColor(x As Integer, y As Integer) As Color
        Return Color.FromArgb(255, x Mod 256, y Mod 256)
    End Function
    ''' <summary>
    ''' Clamps value to [blue_value, red_value] and maps it to 0 to 1023, where red_value gives 0
    ''' and blue_value gives 1023. The Log branch needs both bounds above zero.
    ''' </summary>
    Private Function MapRainbowColor(value As Single, red_value As Single, blue_value As Single, linlog As String) As Color
        If value > red_value Then value = red_value
        If value < blue_value Then value = blue_value
        Dim Value10 As Integer
        If linlog.Equals("Lin") Then
            ' Linear example: bounds 110 and 10, value 60, gives 1023 * 0.5 = 511.5, floored to
            ' 511. Log with bounds 1000 and 10 and value 100 gives the same.
            Value10 = Int(1023 * (value - red_value) / (blue_value - red_value))
        Else
            Value10 = Int(1023 * (Math.Log10(value) - Math.Log10(red_value)) / (Math.Log10(blue_value) - Math.Log10(red_value)))

        End If
        ' Values below 512 run from red to yellow (green = half the value, so 511 gives 255). From
        ' 512 to 767 red falls to give green, and from 768 up green falls as blue rises, reaching
        ' pure blue at 1023.
        If Value10 < 204 Then
            Return Color.FromArgb(255, Int(0.5 * Value10), 0)

        ElseIf Value10 < 512 Then

            Return Color.FromArgb(255, Int(0.5 * Value10), 0)

        ElseIf Value10 < 768 Then

            Value10 -= 512

            Return Color.FromArgb(255 - Value10, 255, 0)
        Else

            Value10 -= 768


            Return Color.FromArgb(0, 255 - Value10, Value10)
        End If
    End Function


    ''' <summary>
    ''' Zooming out stops at level 0. The cached apparent grid is kept, because only the pixel scale
    ''' changes.
    ''' </summary>
    Private Sub mM_Click(sender As Object, e As EventArgs) Handles mM.Click
        zoomLevel -= 2
        If zoomLevel < 0 Then zoomLevel = 0
        zoomV = 1 + zoomLevel / 10
        gridAgain = False
        Me.resizePictureBox()
    End Sub

    ''' <summary>
    ''' Two clicks give level 4 and zoomV 1.4. elLen becomes 28 and a 580 px wide box becomes 812
    ''' px.
    ''' </summary>
    Private Sub pP_Click(sender As Object, e As EventArgs) Handles pP.Click
        zoomLevel += 2
        If zoomLevel > 10 Then zoomLevel = 10
        zoomV = 1 + zoomLevel / 10
        gridAgain = False
        Me.resizePictureBox()
    End Sub

    ''' <summary>
    ''' Repaints without rebuilding the apparent grid.
    ''' </summary>
    Private Sub RegenButton_Click(sender As Object, e As EventArgs) Handles RegenButton.Click
        gridAgain = False
        pictureBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Recomputes elLen and the zoom-1 box size for the current nEl, re-lays the controls, then
    ''' applies the zoom.
    ''' </summary>
    Private Sub resetDrawArea()
        setDrawParam()
        setDrawArea()
        resizePictureBox()
    End Sub

    ''' <summary>
    ''' elLen and the box size both follow zoomV, so the cells, axes and bars scale together.
    ''' </summary>
    Private Sub resizePictureBox()
        elLen = CInt(baseUnit * zoomV)
        With pictureBox
            .Width = Convert.ToInt32(pictureBoxWidth * zoomV)
            .Height = Convert.ToInt32(pictureBoxHeight * zoomV)
        End With
        pictureBox.Invalidate()
    End Sub

    Private Sub scrollPanel_Scroll(sender As Object, e As ScrollEventArgs) Handles scrollPanel.Scroll
        gridAgain = False
        pictureBox.Invalidate()
    End Sub
    ''' <summary>
    ''' Gives the ten scale buttons and five labels their text and a three-row layout: Scale, Min R
    ''' and Max R, each row with apparent then model controls.
    ''' </summary>
    Private Sub setadjButtons()
        ' Names follow position. Entries 5 to 8 here differ from the field order in adjBtnList,
        ' so, for example, the field btn_appRMaxDec is named btn_modMinDec, sits in the Min R row
        ' and steps the model minimum.
        Dim iname() As String = {"btn_linlogAppR", "btn_linlogModel", "btn_appRMinDec", "btn_appRMinInc",
                                             "btn_modMinDec", "btn_modMinInc",
                                             "btn_appRMaxDec", "btn_appRMaxInc",
                                             "btn_modMaxDec", "btn_modMaxInc"}
        Dim btext() As String = {"Log", "Log", "<<", ">>", "<<", ">>", "<<", ">>", "<<", ">>"}

        lab_appR.Text = "App Rho"
        lab_Model.Text = "Model"
        lab_scale.Text = "Scale"
        lab_min.Text = "Min R"
        lab_max.Text = "Max R"

        Dim wb1 As Integer = 75
        Dim wb2 As Integer = 35
        Dim hb As Integer = 30
        Dim dw As Integer = 5

        Dim bsize() As Size = {New Size(wb1, hb), New Size(wb1, hb), New Size(wb2, hb), New Size(wb2, hb),
            New Size(wb2, hb), New Size(wb2, hb),
             New Size(wb2, hb), New Size(wb2, hb),
             New Size(wb2, hb), New Size(wb2, hb)}

        Dim by1 As Integer = 30
        Dim bx1 As Integer = 70

        ' Rows are at y 30, 65 and 100. Scale buttons are 80 px apart, and step buttons 40 px
        ' apart starting at x 70.
        Dim bloc() As Point = {New Point(bx1, by1), New Point(bx1 + wb1 + dw, by1),
                      New Point(bx1, by1 + hb + dw), New Point(bx1 + wb2 + dw, by1 + hb + dw),
                      New Point(bx1 + 2 * (wb2 + dw), by1 + hb + dw), New Point(bx1 + 3 * (wb2 + dw), by1 + hb + dw),
                      New Point(bx1, by1 + 2 * (hb + dw)), New Point(bx1 + (wb2 + dw), by1 + 2 * (hb + dw)),
                      New Point(bx1 + 2 * (wb2 + dw), by1 + 2 * (hb + dw)), New Point(bx1 + 3 * (wb2 + dw), by1 + 2 * (hb + dw))}
        Me.lab_appR.Location = New Point(bx1, 5)
        lab_Model.Location = New Point(bx1 + wb1 + dw, 5)
        ' The row labels sit at x 0, left of the buttons.
        lab_scale.Location = New Point(2 * dw * 0, by1 + dw)
        lab_min.Location = New Point(2 * dw * 0, by1 + hb + dw + dw)
        lab_max.Location = New Point(2 * dw * 0, by1 + 2 * (hb + dw) + dw)
        lab_appR.Size = New Size(wb1, 20)
        lab_Model.Size = New Size(wb1, 20)
        lab_scale.Size = New Size(wb1, 20)
        lab_min.Size = New Size(wb1, 20)
        lab_max.Size = New Size(wb1, 20)

        lab_appR.TextAlign = ContentAlignment.MiddleCenter
        lab_Model.TextAlign = ContentAlignment.MiddleCenter
        lab_scale.TextAlign = ContentAlignment.MiddleCenter

        lab_min.TextAlign = ContentAlignment.MiddleCenter
        lab_max.TextAlign = ContentAlignment.MiddleCenter
        For i As Integer = 0 To adjBtnList.Count - 1
            adjBtnList(i).Name = iname(i)
            adjBtnList(i).Text = btext(i)
            adjBtnList(i).Location = bloc(i)
            adjBtnList(i).Size = bsize(i)
        Next

    End Sub
    ''' <summary>
    ''' Places the zoom, recalculation and inversion buttons in one row at y 64, starting 20 px
    ''' right of scrollPanel, which setDrawArea sizes first.
    ''' </summary>
    Private Sub setButtons()

        Dim btnHeight As Integer = 30
        Dim btnTop As Integer = 64
        Dim bx As Integer = scrollPanel.Width + 20
        Dim wc = 40
        Dim wd = 90
        With mM
            .Text = "-"
            .Width = wc
            .Left = bx
            .Top = btnTop
            .Height = btnHeight
        End With

        With pP
            .Text = "+"
            .Width = wc
            .Left = bx + wc
            .Top = btnTop
            .Height = btnHeight
        End With
        With Me.ReCalApp
            .Text = "ReCal App Rho"
            .Left = bx + wc * 2
            .Top = btnTop
            .Width = wd
            .Height = btnHeight
        End With
        With Me.Inversion
            .Text = "Inversion"
            .Left = bx + wc * 2 + wd
            .Top = btnTop
            .Width = wd - 10
            .Height = btnHeight
        End With

    End Sub

    ''' <summary>
    ''' Places the scrolling panel at (10, 10), with the info box under it and the system selector,
    ''' radio buttons, file list and scale panel in a column to its right. The panel is 25 base
    ''' units wide and one unit taller than the zoom-1 box.
    ''' </summary>
    Private Sub setDrawArea()
        Const chk As Integer = 0
        Dim cdy As Integer
        With Me.scrollPanel
            .AutoScroll = True
            .Width = baseUnit * 25
            .Height = pictureBoxHeight + baseUnit + chk
            .Left = 10
            .Top = 10
        End With

        With Me.rtbox_fileinfo
            .Width = scrollPanel.Width
            .Left = scrollPanel.Left
            .Top = scrollPanel.Top + scrollPanel.Height + 5
            .Height = 40
        End With

        With Me.pictureBox
            .Width = pictureBoxWidth
            .Height = pictureBoxHeight
            .BackColor = Color.White
            .BorderStyle = BorderStyle.Fixed3D
            .SizeMode = PictureBoxSizeMode.AutoSize

        End With
        cdy = 5
        With Me.syslistLabel
            .Left = 20 + Me.scrollPanel.Width
            .Top = 15 - cdy
            .Height = 20
            .Width = 150
            .Text = "Select System"

        End With
        With Me.sysListBox
            .Left = 20 + Me.scrollPanel.Width + 130
            .Top = 10 - cdy
            .Height = 20
            .Width = 120
        End With
        Dim rbOffset As Integer = 30
        With Me.rb_viewDC
            .Left = syslistLabel.Left
            .Top = sysListBox.Top + rbOffset
            .Text = "DC"
        End With
        With Me.rb_viewDCIP
            .Left = Me.sysListBox.Left
            .Top = sysListBox.Top + rbOffset
            .Text = "DCIP"
        End With
        ' Checking DC here raises CheckedChanged, so _SelectedSysChanded runs from within the
        ' constructor.
        If rb_viewDC.Checked = False And rb_viewDCIP.Checked = False Then Me.rb_viewDC.Checked = True


        With Me.fileListBox

            .Left = 20 + Me.scrollPanel.Width
            .Top = 99
            ' For a 300 px panel, the file list is 130 px tall and the scale panel 135 px,
            ' overlapping the list's bottom by 2 px.
            .Height = scrollPanel.Height / 2 - 20
            .Width = 250
        End With
        With Me.adjustPanel
            .Width = 250
            .Left = 20 + Me.scrollPanel.Width
            .Height = scrollPanel.Height / 3 + 35
            .Top = fileListBox.Top + fileListBox.Height - 2
            .BackColor = Color.White

        End With


    End Sub

    ''' <summary>
    ''' The box size at zoom 1, which resizePictureBox scales. Width is 2 base units of margin, plus
    ''' the electrode span, plus 4 base units for the colour bars. Below 24 electrodes, 24 is used,
    ''' so the box never gets narrower. For example, 24 electrodes gives 40 + 460 + 80 = 580 px, and
    ''' the height is 280 px.
    ''' </summary>
    Private Sub setDrawParam()
        elLen = CInt(baseUnit * zoomV)
        pictureBoxWidth = (baseUnit * 2) + Convert.ToInt32(baseUnit * (nEl - 1)) + (baseUnit * 4)
        If nEl < nEl0 Then pictureBoxWidth = (baseUnit * 2) + Convert.ToInt32(baseUnit * (nEl0 - 1)) + (baseUnit * 4)
        pictureBoxHeight = (baseUnit * 14) + 0
    End Sub

End Class
