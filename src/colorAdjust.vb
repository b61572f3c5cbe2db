''' <summary>
''' Colour-scale limits and Lin/Log mode of the apparent-resistivity and model sections.
''' </summary>
Public Class colorAdjust
    Public apprMin As Single = rhoRange(iaprmin)
    Public apprMax As Single = rhoRange(iaprmax)
    Public modrMin As Single = rhoRange(imodmin)
    Public modrMax As Single = rhoRange(imodmax)
    ' Both start as "Log", as the Lin/Log buttons do.
    Public apprScale As String = "Log"
    Public modrScale As String = "Log"
End Class
