Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The main window and the program's start: a tab control holding the DataView and View T.S. tabs.
''' Its shared members hold the settings, the folders of the current system and the processing of
''' raw measurements, which the tabs and the measurement jobs reach through the name Mainform.
''' </summary>
Public Class Mainform
    Inherits Form

    ''' <summary>Settings shipped beside the program in basicsetting.json.</summary>
    Public Class basicSetting
        Public SystemList As List(Of String)
        Public SampleRate As Integer 'Hz
        Public nCols As Integer 'raw columns: time, receiver channels, Tx V, Tx I
    End Class

    ''' <summary>
    ''' Folders of one system under (documents)/cRho; they are created when the structure is made.
    ''' JSONDir ends with a separator, as SubJobList concatenates file names to it.
    ''' </summary>
    Public Class dirStructure
        Public HomeDir As String
        Public JSONDir As String
        Public DCDataDir As String
        Public IPDataDir As String
        Public DCProcessedDir As String
        Public IPProcessedDir As String

        Public Sub New(systemName As String)
            HomeDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "cRho")
            JSONDir = Path.Combine(HomeDir, systemName, "JSON") & Path.DirectorySeparatorChar
            DCDataDir = Path.Combine(HomeDir, systemName, "DataDC")
            IPDataDir = Path.Combine(HomeDir, systemName, "DataIP")
            DCProcessedDir = Path.Combine(DCDataDir, "Processed")
            IPProcessedDir = Path.Combine(IPDataDir, "Processed")
            For Each d As String In {JSONDir, DCProcessedDir, IPProcessedDir}
                Directory.CreateDirectory(d)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Apparent resistivities of one measurement (.aprj): head03_1 is MaxN, head03_2 the number of
    ''' electrodes less 3; Ra01 holds one pseudo-section point per value of Rhoa01.
    ''' </summary>
    Public Class dcData
        Public head03_1 As Integer
        Public head03_2 As Integer
        Public elspacing As Single
        Public Rhoa01 As New List(Of Single)
        Public Ra01 As New List(Of Pointvalue)
        Public Rhoamin As Single
        Public Rhoamax As Single
    End Class

    ''' <summary>Inversion model (.invj): rows of x, dx, z, dz, rho in metres and ohm m.</summary>
    Public Class invData
        Public InvModel As Single(,)
    End Class

    ''' <summary>
    ''' Switch boxes: row i of relayNo holds up to two relay ranges of box i, in columns 0-1 and 2-3.
    ''' </summary>
    Public Class switchBox
        Public noSB As Integer
        Public relayNo As Integer(,)
    End Class

    Public Shared _basicsetting As basicSetting = JsonConvert.DeserializeObject(Of basicSetting)(
        File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "basicsetting.json")))
    ' The current system is the first of SystemList.
    Public Shared dirstruct As New dirStructure(_basicsetting.SystemList(0))

    Public dataView As colorMap
    Public viewTS As TimeSeriesView

    Public Sub New()
        Text = "cRho"
        ClientSize = New Size(840, 430)
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        dataView = New colorMap()
        viewTS = New TimeSeriesView()
        tabs.TabPages.Add(dataView.tabPage)
        tabs.TabPages.Add(viewTS.tabPage)
        Controls.Add(tabs)
    End Sub

    Public Shared Sub findMinMax(values As List(Of Single), ByRef vmin As Single, ByRef vmax As Single)
        vmin = Single.MaxValue
        vmax = Single.MinValue
        For Each v As Single In values
            If v < vmin Then vmin = v
            If v > vmax Then vmax = v
        Next
    End Sub

    ''' <summary>
    ''' Pseudo-section point and geometric factor K of receiver channel c (0-based) in command row k,
    ''' or Nothing for a channel not in use. A, B (current) and M, N (potential) are the columns
    ''' measureTask fills for the array type. Positions are in electrode units with the first
    ''' measured electrode at 0: X is the mean of the four, Y half the distance between the centres
    ''' of the two pairs; K takes them in metres.
    ''' </summary>
    Public Shared Function channelPoint(P As measureTask.ControlParameter, k As Integer, c As Integer) As Tuple(Of Pointvalue, Double)
        Dim colM As Integer = 2 + c
        Dim colN As Integer = 3 + c
        If P.Arraytype <> 0 Then
            If P.relay2023 Then
                colM = 2 + 2 * c
                colN = 3 + 2 * c
            Else
                colN = P.NoAdChUse + 2
            End If
        End If
        Dim relays As Integer() = {P.Cmds(k, 0), P.Cmds(k, 1), P.Cmds(k, colM), P.Cmds(k, colN)}
        If relays.Contains(0) Then Return Nothing
        Dim pos As Single() = relays.Select(Function(r) CSng((P.electrodes(r) - P.ElStart) / P.ElInc)).ToArray()
        Dim m As Single() = pos.Select(Function(x) x * P.Elspacing).ToArray()
        Dim factor As Double = 2 * Math.PI / (1 / Math.Abs(m(0) - m(2)) - 1 / Math.Abs(m(0) - m(3)) - 1 / Math.Abs(m(1) - m(2)) + 1 / Math.Abs(m(1) - m(3)))
        Return Tuple.Create(New Pointvalue With {.X = pos.Average(), .Y = Math.Abs(pos(0) + pos(1) - pos(2) - pos(3)) / 4}, factor)
    End Function

    ''' <summary>
    ''' Processes a measurement: reads its .json and .raw and writes Processed/FileNameBase.d60 (per
    ''' power-line cycle the mean of raw columns 1..nCols-1) and .aprj (apparent resistivity of
    ''' each channel in use, rho = K dV / dI from the +on and -on means). A bare json name is looked
    ''' up in DCDataDir, then IPDataDir.
    ''' </summary>
    Public Shared Sub DCraw2apr(json As String)
        Dim fn As String = json
        If Not (json.Contains(Path.DirectorySeparatorChar) Or json.Contains(Path.AltDirectorySeparatorChar)) Then
            fn = Path.Combine(dirstruct.DCDataDir, json)
            If Not File.Exists(fn) Then fn = Path.Combine(dirstruct.IPDataDir, json)
        End If
        Dim P As measureTask.ControlParameter = JsonConvert.DeserializeObject(Of measureTask.ControlParameter)(File.ReadAllText(fn))
        Dim outDir As String = Path.Combine(Path.GetDirectoryName(fn), "Processed")
        Directory.CreateDirectory(outDir)
        Dim sampleRate As Integer = _basicsetting.SampleRate
        Dim nCols As Integer = _basicsetting.nCols
        ' nr and nr60 as TimeSeriesView computes them.
        Dim nr As Integer = ((P.OnTime + P.OffTime) * 4 * P.NoStack * sampleRate / 1000)
        Dim nr60 As Integer = nr / (sampleRate / powerLineFreq)
        Dim nOn As Integer = P.OnTime * sampleRate \ 1000
        Dim nOff As Integer = P.OffTime * sampleRate \ 1000

        Dim rawFile As String = Path.Combine(Path.GetDirectoryName(fn), P.FileNameBase & ".raw")
        Dim nSamples As Integer = New FileInfo(rawFile).Length \ (4 * nCols)
        Dim D(nSamples - 1, nCols - 1) As Single
        Using br As New BinaryReader(File.OpenRead(rawFile))
            For i As Integer = 0 To nSamples - 1
                For c As Integer = 0 To nCols - 1
                    D(i, c) = br.ReadSingle()
                Next
            Next
        End Using
        Dim mean = Function(col As Integer, i0 As Integer, i1 As Integer) As Double
                       Dim s As Double = 0
                       For i As Integer = i0 To i1 - 1
                           s += D(i, col)
                       Next
                       Return s / (i1 - i0)
                   End Function
        ' Half the difference of the means over the +on and the -on samples of all stacks.
        Dim halfSwing = Function(col As Integer, first As Integer) As Double
                            Dim s As Double = 0
                            For cycle As Integer = 0 To 2 * P.NoStack - 1
                                Dim t0 As Integer = first + cycle * 2 * (nOn + nOff)
                                s += mean(col, t0, t0 + nOn) - mean(col, t0 + nOn + nOff, t0 + 2 * nOn + nOff)
                            Next
                            Return s / (2 * P.NoStack) / 2
                        End Function

        Dim apr As New dcData With {.head03_1 = P.MaxN, .head03_2 = (P.ElEnd - P.ElStart) \ P.ElInc + 1 - 3, .elspacing = P.Elspacing}
        Using bw As New BinaryWriter(File.Create(Path.Combine(outDir, P.FileNameBase & ".d60")))
            For k As Integer = 0 To P.NoCmd - 1
                Dim first As Integer = k * nr
                For r As Integer = 0 To nr60 - 1
                    For c As Integer = 1 To nCols - 1
                        bw.Write(CSng(mean(c, first + r * nr \ nr60, first + (r + 1) * nr \ nr60)))
                    Next
                Next
                ' Tx I is recorded with inverted sign.
                Dim dI As Double = -halfSwing(nCols - 1, first)
                For c As Integer = 0 To Math.Min(nCols - 3, P.NoAdChUse) - 1
                    Dim channel As Tuple(Of Pointvalue, Double) = channelPoint(P, k, c)
                    If channel Is Nothing Then Continue For
                    channel.Item1.Value = channel.Item2 * halfSwing(1 + c, first) / dI
                    apr.Rhoa01.Add(channel.Item1.Value)
                    apr.Ra01.Add(channel.Item1)
                Next
            Next
        End Using
        findMinMax(apr.Rhoa01, apr.Rhoamin, apr.Rhoamax)
        File.WriteAllText(Path.Combine(outDir, P.FileNameBase & ".aprj"), JsonConvert.SerializeObject(apr))
    End Sub
End Class
