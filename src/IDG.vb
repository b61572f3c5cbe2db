''' <summary>
''' A value at a point, in electrode units along the line (X) and down (Y).
''' </summary>
Public Class Pointvalue
    Public X As Single
    Public Y As Single
    Public Value As Single
End Class

''' <summary>
''' Grid step and inverse-distance weighting settings of a section.
''' </summary>
Public Class GridParam
    Public stepV As Single
    Public radius As Single
    Public noNeighbors As Integer
    Public power As Single
End Class

Public Module IDG
    ''' <summary>
    ''' Inverse-distance weighting: one value per grid point, in grid order, from the noNeighbors
    ''' nearest points within radius, weighted by 1/d^power. A point at distance 0 gives its own
    ''' value; no point within radius gives 0.
    ''' </summary>
    Public Function IDW(points As List(Of Pointvalue), grid As List(Of PointF), power As Single, noNeighbors As Integer, radius As Single) As List(Of Single)
        Dim values As New List(Of Single)(grid.Count)
        For Each g As PointF In grid
            Dim near = points.Select(Function(p) Tuple.Create(Math.Sqrt((p.X - g.X) ^ 2 + (p.Y - g.Y) ^ 2), p.Value)).
                Where(Function(t) t.Item1 <= radius).OrderBy(Function(t) t.Item1).Take(noNeighbors).ToList()
            If near.Count = 0 Then
                values.Add(0)
            ElseIf near(0).Item1 = 0 Then
                values.Add(near(0).Item2)
            Else
                Dim wsum As Double = 0
                Dim vsum As Double = 0
                For Each t In near
                    Dim w As Double = 1 / t.Item1 ^ power
                    wsum += w
                    vsum += w * t.Item2
                Next
                values.Add(CSng(vsum / wsum))
            End If
        Next
        Return values
    End Function
End Module
