' Stand-in for the survey instrument (switch boxes, transmitter and ADC), which is a device and is
' not rebuilt here. It writes measurements as the measurement run would: each a measureTask built by
' cRho's own code, saved as <FileNameBase>.json (cParam) and <FileNameBase>.raw in the current
' system's DataDC or DataIP. The ground is a model: 100 ohm m with a 400 ohm m body under the middle
' of the line, from 1.5 electrode spacings down.
Imports System.IO
Imports cRho
Imports Newtonsoft.Json

Public Module Device
    Const TxCurrent As Single = 0.2 'A
    Const TxVoltage As Single = 48 'V

    Sub Main()
        Console.WriteLine(Measure("DC", 0, "20261216-093000"))
        Console.WriteLine(Measure("DC", 2, "20261216-094000"))
        Console.WriteLine(Measure("IP", 0, "20261216-095000"))
    End Sub

    ''' <summary>Model apparent resistivity at a pseudo-section point, in electrode units.</summary>
    Public Function ModelRho(x As Single, y As Single, nEl As Integer) As Single
        If Math.Abs(x - (nEl - 1) / 2) <= 2.5 AndAlso y >= 1.5 Then Return 400
        Return 100
    End Function

    ''' <summary>
    ''' Measures electrodes 1-24 of two switch boxes (relays 1-12, and 13-24 laid downward) with the
    ''' array type given, and returns the json written.
    ''' </summary>
    Public Function Measure(taskType As String, arraytype As Integer, fileNameBase As String) As String
        Dim task As New measureTask(taskType)
        task.mParam.Arraytype = arraytype
        task.mParam.MUX = mux(arraytype)
        task.mParam.ElStart = 1
        task.mParam.ElEnd = 24
        Dim sb As New Mainform.switchBox With {.noSB = 2, .relayNo = {{1, 12, 0, 0}, {24, 13, 0, 0}}}
        task.MakeCmd(sb, 24)
        task.EstimateTime()
        Dim dataDir As String = If(taskType = "IP", Mainform.dirstruct.IPDataDir, Mainform.dirstruct.DCDataDir)
        task.CopyDirStructure(Mainform.dirstruct.JSONDir, dataDir)
        task.SetFileNameBase(fileNameBase)
        task.ResetControlParameter()
        Dim json As String = Path.Combine(dataDir, fileNameBase & ".json")
        File.WriteAllText(json, JsonConvert.SerializeObject(task.cParam, Formatting.Indented))
        WriteRaw(task.cParam, Path.Combine(dataDir, fileNameBase & ".raw"))
        Return json
    End Function

    ''' <summary>
    ''' Square waves of the raw layout: per stack two cycles of +on, off, -on, off; the channels
    ''' carry the model's potential, Tx V and Tx I are recorded with inverted sign.
    ''' </summary>
    Private Sub WriteRaw(P As measureTask.ControlParameter, rawFile As String)
        Dim sampleRate As Integer = Mainform._basicsetting.SampleRate
        Dim nCols As Integer = Mainform._basicsetting.nCols
        Dim nOn As Integer = P.OnTime * sampleRate \ 1000
        Dim nOff As Integer = P.OffTime * sampleRate \ 1000
        Dim nEl As Integer = (P.ElEnd - P.ElStart) \ P.ElInc + 1
        Using bw As New BinaryWriter(File.Create(rawFile))
            For k As Integer = 0 To P.NoCmd - 1
                Dim dV(nCols - 4) As Double
                For c As Integer = 0 To Math.Min(nCols - 3, P.NoAdChUse) - 1
                    Dim channel As Tuple(Of Pointvalue, Double) = Mainform.channelPoint(P, k, c)
                    If channel Is Nothing Then Continue For
                    dV(c) = ModelRho(channel.Item1.X, channel.Item1.Y, nEl) * TxCurrent / channel.Item2
                Next
                Dim i As Integer = 0
                For cycle As Integer = 0 To 2 * P.NoStack - 1
                    For Each part As Tuple(Of Integer, Integer) In {Tuple.Create(1, nOn), Tuple.Create(0, nOff), Tuple.Create(-1, nOn), Tuple.Create(0, nOff)}
                        For s As Integer = 1 To part.Item2
                            bw.Write(CSng(i * 1000 / sampleRate))
                            For c As Integer = 0 To nCols - 4
                                bw.Write(CSng(part.Item1 * dV(c)))
                            Next
                            bw.Write(-part.Item1 * TxVoltage)
                            bw.Write(-part.Item1 * TxCurrent)
                            i += 1
                        Next
                    Next
                Next
            Next
        End Using
    End Sub
End Module
