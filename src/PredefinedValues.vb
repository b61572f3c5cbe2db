''' <summary>
''' Tables and constants shared by the measurement jobs and the views. Times: OnTime and OffTime in
''' ms; CycleLenVal in s, the length of one command per stack (two transmitter cycles of +on, off,
''' -on, off), so EstimateTime gives seconds.
''' </summary>
Public Module PredefinedValues
    Public intervalBetweenSubJobs As Integer = 10 'sec between two jobs of a list
    Public DCJson As String = "DC.json"
    Public IPJson As String = "IP.json"
    'by Arraytype: 0 dipole-dipole, 1 Schlumberger, 2 Wenner, 3 pole-dipole, 4 pole-pole
    Public arraytypename As String() = {"Dipole-Dipole", "Schlumberger", "Wenner", "Pole-Dipole", "Pole-Pole"}
    Public mux As Integer() = {0, 1, 1, 0, 0} '1: final electrode in parallel
    Public maxVvals As Integer() = {4, 8, 16, 32} 'V, MaxV 2 is 16 V
    Public maxIvals As Integer() = {250, 500, 1000, 2000} 'mA
    'by CycleLen
    Public cyclelenvalsDC As Single() = {0.125, 0.25, 0.5, 1, 2}
    Public dcOntime As Integer() = {16, 31, 63, 125, 250}
    Public dcOfftime As Integer() = {16, 31, 63, 125, 250}
    Public cyclelenvalsIP As Single() = {4, 8, 16}
    Public ipOntime As Integer() = {500, 1000, 2000}
    Public ipOfftime As Integer() = {500, 1000, 2000}
    Public cyclelenvalsSP As Single() = {1, 2, 4}
    Public esttimeMult As Single = 1
    Public interval As Integer = 60 'min between repeats of a task
    Public timeSpan As Integer = 60 'min, ResetStartDate's step
    Public relay2023 As Boolean = True '2023 relay boards
    Public powerLineFreq As Integer = 60 'Hz, one d60 row a cycle
    'colour scale steps (ohm m); the min/max buttons move along it
    Public rhoRange As Single() = {1, 3, 5, 10, 30, 50, 100, 300, 500, 1000, 3000, 5000, 10000}
    Public iaprmin As Integer = 0
    Public iaprmax As Integer = 10
    Public imodmin As Integer = 0
    Public imodmax As Integer = 10
End Module
