''' <summary>Mainform.DCraw2apr on the device stand-in's raw data, IDW and findMinMax.</summary>
Public Class ProcessingTests
    Public Sub New()
        TestHome.Fresh()
    End Sub

    Private Function Aprj(dir As String, name As String) As Mainform.dcData
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Mainform.dcData)(File.ReadAllText(Path.Combine(dir, name & ".aprj")))
    End Function

    ''' <summary>Rewrites every value of a DC measurement's raw file from its sample and column.</summary>
    Private Sub RewriteRaw(name As String, value As Func(Of Integer, Integer, Single, Single))
        Dim raw As String = Path.Combine(Mainform.dirstruct.DCDataDir, name & ".raw")
        Dim bytes As Byte() = File.ReadAllBytes(raw)
        For i As Integer = 0 To bytes.Length \ 4 - 1
            Dim v As Single = value(i \ 13, i Mod 13, BitConverter.ToSingle(bytes, i * 4))
            BitConverter.GetBytes(v).CopyTo(bytes, i * 4)
        Next
        File.WriteAllBytes(raw, bytes)
    End Sub

    <Theory>
    <InlineData(DCDipole)>
    <InlineData(DCWenner)>
    Public Sub ApparentResistivitiesEqualTheDeviceModel(name As String)
        Mainform.DCraw2apr(name & ".json")
        Dim apr As Mainform.dcData = Aprj(Mainform.dirstruct.DCProcessedDir, name)
        Assert.NotEmpty(apr.Ra01)
        Assert.Equal(apr.Rhoa01, apr.Ra01.Select(Function(p) p.Value))
        For Each p As Pointvalue In apr.Ra01
            Assert.Equal(Device.ModelRho(p.X, p.Y, 24), p.Value, 2)
        Next
        Assert.Equal({10, 21, 5.0F}, {apr.head03_1, apr.head03_2, apr.elspacing})
        Assert.Equal({100.0F, 400.0F}, {Math.Round(apr.Rhoamin, 2), Math.Round(apr.Rhoamax, 2)})
    End Sub

    <Fact>
    Public Sub D60RowsAreMeansOverEachPowerLineCycle()
        RewriteRaw(DCDipole, Function(i, c, v) i)
        Mainform.DCraw2apr(DCDipole & ".json")
        Dim d60 As Byte() = File.ReadAllBytes(Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".d60"))
        ' 2000 samples a command at 1000 Hz, 120 cycles of 60 Hz, 12 columns, 21 commands.
        Assert.Equal(21 * 120 * 12 * 4, d60.Length)
        Dim value = Function(row As Integer, col As Integer) BitConverter.ToSingle(d60, (row * 12 + col) * 4)
        Assert.Equal(7.5, value(0, 0)) 'samples 0..15
        Assert.Equal(24, value(1, 11)) 'samples 16..32
        Assert.Equal(2007.5, value(120, 5)) 'command 2 starts at sample 2000
    End Sub

    <Fact>
    Public Sub GeometricFactorOfDipoleDipoleAndWennerChannels()
        ' Every channel carries Tx I's swing, so rho_a is the channel's K.
        RewriteRaw(DCDipole, AddressOf CurrentOnChannels)
        RewriteRaw(DCWenner, AddressOf CurrentOnChannels)
        Mainform.DCraw2apr(DCDipole & ".json")
        Mainform.DCraw2apr(DCWenner & ".json")
        ' Dipole-dipole, command 1, channel 1: A 0, B 5, M 10, N 15 m.
        Assert.Equal(2 * Math.PI / (1 / 10 - 1 / 15 - 1 / 5 + 1 / 10), Aprj(Mainform.dirstruct.DCProcessedDir, DCDipole).Rhoa01(0), 2)
        ' Wenner, command 1, channel 1: A 0, B 5, M 10 m and the final electrode, N 115 m.
        Assert.Equal(2 * Math.PI / (1 / 10 - 1 / 115 - 1 / 5 + 1 / 110), Aprj(Mainform.dirstruct.DCProcessedDir, DCWenner).Rhoa01(0), 2)
    End Sub

    ''' <summary>The current's swing: +on, off, -on, off of 250 samples each, 2000 a command.</summary>
    Private Function CurrentOnChannels(i As Integer, c As Integer, v As Single) As Single
        Return If(c >= 1 AndAlso c <= 10, {0.2F, 0, -0.2F, 0}((i Mod 2000) \ 250 Mod 4), v)
    End Function

    <Fact>
    Public Sub ChannelsWithoutElectrodesAreSkipped()
        ' Wenner in the 2023 relay layout and dipole-dipole both use 10 channels a command, fewer
        ' toward the line's end.
        Mainform.DCraw2apr(DCWenner & ".json")
        Mainform.DCraw2apr(DCDipole & ".json")
        Assert.Equal(12 * 10 + 9 * 10 / 2, Aprj(Mainform.dirstruct.DCProcessedDir, DCWenner).Rhoa01.Count)
        Assert.Equal(12 * 10 + 9 * 10 / 2, Aprj(Mainform.dirstruct.DCProcessedDir, DCDipole).Rhoa01.Count)
    End Sub

    <Fact>
    Public Sub BareNameIsFoundInDataDCThenDataIP()
        Mainform.DCraw2apr(IPDipole & ".json")
        Assert.True(File.Exists(Path.Combine(Mainform.dirstruct.IPProcessedDir, IPDipole & ".aprj")))
        Assert.True(File.Exists(Path.Combine(Mainform.dirstruct.IPProcessedDir, IPDipole & ".d60")))
        Assert.Empty(Directory.GetFiles(Mainform.dirstruct.DCProcessedDir))
        Mainform.DCraw2apr(DCDipole & ".json")
        Assert.True(File.Exists(Path.Combine(Mainform.dirstruct.DCProcessedDir, DCDipole & ".aprj")))
    End Sub

    <Fact>
    Public Sub FindMinMaxScansAllValues()
        Dim vmin, vmax As Single
        Mainform.findMinMax(New List(Of Single) From {3, -2, 7, 0.5}, vmin, vmax)
        Assert.Equal({-2.0F, 7.0F}, {vmin, vmax})
    End Sub

    Private Shared ReadOnly points As New List(Of Pointvalue) From {
        New Pointvalue With {.X = 0, .Y = 0, .Value = 10},
        New Pointvalue With {.X = 2, .Y = 0, .Value = 50},
        New Pointvalue With {.X = 1, .Y = 3, .Value = 1000}}

    <Fact>
    Public Sub IdwGivesAPointsOwnValueAtItsPlace()
        Assert.Equal({10.0F, 50.0F}, IDG.IDW(points, New List(Of PointF) From {New PointF(0, 0), New PointF(2, 0)}, 2, 3, 5))
    End Sub

    <Fact>
    Public Sub IdwWeighsTheNearestNeighboursByInverseDistance()
        ' At (0.5, 0): distances 0.5 and 1.5, weights 4 and 4/9; the third point is not among the 2.
        Dim v As Single = IDG.IDW(points, New List(Of PointF) From {New PointF(0.5, 0)}, 2, 2, 5)(0)
        Assert.Equal((10 * 4 + 50 * 4 / 9) / (4 + 4 / 9), v, 3)
    End Sub

    <Fact>
    Public Sub IdwGivesZeroWithNoPointInRadius()
        ' Radius 1.2 at (1, 0) keeps the two points at distance 1 and leaves out the one at 3.
        Assert.Equal({30.0F, 0.0F}, IDG.IDW(points, New List(Of PointF) From {New PointF(1, 0), New PointF(10, 10)}, 2, 3, 1.2))
    End Sub
End Class
