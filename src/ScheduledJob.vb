''' <summary>
''' Keeps a list of Windows Forms timers: Add starts each one at once with its interval and tag, and
''' wires Tick to the given handler. Remove stops, untags and disposes one timer, drops it from the
''' list and sets the caller's variable to Nothing. Clear does the same for all of them, and
''' getTimers returns the live list itself.
''' </summary>
Public Class ScheduledJob
    Delegate Sub JobHandler(sender As Object, e As EventArgs)
    Delegate Sub ClearDelayedJobItem(obj As Object)

    Private _timers As New List(Of Timer)

    Public Sub Add(interval_ As Long, tag_ As Object, handler_ As JobHandler)
        Dim timer As New Timer
        timer.Interval = interval_
        timer.Tag = tag_
        AddHandler timer.Tick, AddressOf handler_.Invoke

        _timers.Add(timer)
        timer.Start()
    End Sub

    Public Sub Remove(ByRef t_ As Timer)
        t_.Stop()
        t_.Tag = Nothing
        t_.Dispose()
        _timers.Remove(t_)
        t_ = Nothing
    End Sub

    Public Sub Clear()
        For Each t As Timer In _timers
            t.Stop()
            t.Tag = Nothing
            t.Dispose()
            t = Nothing
        Next
        _timers.Clear()
    End Sub

    Public Function timerCount() As Integer
        Return _timers.Count
    End Function

    Public Function tag(ByRef _t As Timer) As Object
        Return _t.Tag
    End Function

    Public Function getTimers() As List(Of Timer)
        Return _timers
    End Function
End Class
