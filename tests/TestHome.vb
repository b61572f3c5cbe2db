<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' HOME is set by test.runsettings; the program makes its folders there. Fresh clears
''' the system's data and writes the device stand-in's three measurements anew.
''' </summary>
Public Module TestHome
    Public Const DCDipole As String = "20261216-093000"
    Public Const DCWenner As String = "20261216-094000"
    Public Const IPDipole As String = "20261216-095000"

    Public Sub Fresh()
        For Each d As String In {Mainform.dirstruct.DCDataDir, Mainform.dirstruct.IPDataDir}
            If Directory.Exists(d) Then Directory.Delete(d, True)
            Directory.CreateDirectory(Path.Combine(d, "Processed"))
        Next
        Device.Measure("DC", 0, DCDipole)
        Device.Measure("DC", 2, DCWenner)
        Device.Measure("IP", 0, IPDipole)
    End Sub

    Public Function FindButton(parent As Control, text As String) As Button
        Return parent.Controls.OfType(Of Button)().First(Function(b) b.Text = text)
    End Function

    Public Function Snapshot(c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        c.DrawToBitmap(bmp, New Rectangle(0, 0, c.Width, c.Height))
        Return bmp
    End Function

    ''' <summary>The section colour at a point in electrode units below the line drawn at y0.</summary>
    Public Function ColourAt(bmp As Bitmap, x As Single, depth As Single, y0 As Integer) As Color
        Return bmp.GetPixel(20 + CInt(x * 20), y0 + CInt(depth * 20))
    End Function

    Public Function IsRed(c As Color) As Boolean
        Return c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60
    End Function

    Public Function IsBlue(c As Color) As Boolean
        Return c.B > 200 AndAlso c.R < 50
    End Function
End Module
