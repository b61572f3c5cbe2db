' Keeps the queue of DC and IP measurement tasks, each saved as a numbered JSON file of its
' mParam, with a running total of their estimated run time. Add numbers, saves and lists a new
' task; AddFromFile lists a task whose file already exists; Remove deletes both file and entry.
' Work is re-sorted by file name after every insertion, so the index passed to Remove refers to
' that sorted order.
Option Compare Text
Imports Newtonsoft.Json

Public Class SubJobList
    Public Work As New List(Of Tuple(Of Integer, String, measureTask))
    'Item1 : index, Item2 : Work fle name, item3: data class
    Public NoDCWork As Integer = 0
    Public NoIPWork As Integer = 0
    ''' <summary>
    ''' Only ever incremented, so file numbers are not reused after Remove.
    ''' </summary>
    Public lastIndexDC As Integer = 0
    Public lastIndexIP As Integer = 0
    ''' <summary>
    ''' Starts at minus one gap so the total counts gaps only between tasks. E.g. tasks of 100 and
    ''' 200 s with gap g give -g + (100+g) + (200+g) = 300+g.
    ''' </summary>
    Public EstTime As Integer = -intervalBetweenSubJobs

    Public Sub New()

    End Sub
    Public Sub Add(J As measureTask)
        Dim jsonstr As String
        Dim filename As String
        Dim fstr As String = ""
        Dim fname As String = ""
        Dim index As Integer = 0
        If J.mParam.TaskType = "DC" Then
            J.CopyDirStructure(Mainform.dirstruct.JSONDir, Mainform.dirstruct.DCDataDir)
            NoDCWork += 1
            lastIndexDC += 1
            index = lastIndexDC
            fstr = lastIndexDC.ToString("000")
            fname = DCJson
            ' Reads J.mParam.EstTime as it stands, so EstimateTime has to run before Add for this
            ' task to count in the total.
            EstTime += (J.mParam.EstTime + intervalBetweenSubJobs)
        ElseIf J.mParam.TaskType = "IP" Then
            J.CopyDirStructure(Mainform.dirstruct.JSONDir, Mainform.dirstruct.IPDataDir)
            NoIPWork += 1
            lastIndexIP += 1
            index = lastIndexIP
            fstr = lastIndexIP.ToString("000")
            fname = IPJson
            EstTime += (J.mParam.EstTime + intervalBetweenSubJobs)
        End If
        ' For a task type other than DC or IP, no counter and no EstTime changes, yet the JSON is
        ' still written.
        jsonstr = JsonConvert.SerializeObject(J.mParam, Formatting.Indented)
        filename = InsertNumberBeforeExtension(fname, fstr)
        IO.File.WriteAllText(Mainform.dirstruct.JSONDir & filename, jsonstr)
        Work.Add(Tuple.Create(index, filename, J))
        Debug.WriteLine($" subjob:Add: Est time {EstTime}")
        'sort
        Work.Sort(Function(t1, t2) t1.Item2.CompareTo(t2.Item2))
    End Sub
    ''' <summary>
    ''' Writes no file and changes no counter; the caller supplies the index and the file name.
    ''' </summary>
    Public Sub AddFromFile(index As Integer, fn As String, J As measureTask)

        EstTime += (J.mParam.EstTime + intervalBetweenSubJobs)
        Debug.WriteLine($" subjob:Add: Est time {EstTime}")
        'sort
        Work.Add(Tuple.Create(index, fn, J))
        ' String.CompareTo is culture-sensitive; the zero-padded numbers keep files of one type in
        ' numeric order.
        Work.Sort(Function(t1, t2) t1.Item2.CompareTo(t2.Item2))
    End Sub

    Public Sub Remove(str As String, index As Integer)
        Debug.WriteLine($"nDC works {NoDCWork}  nIP works {NoIPWork}")

        Debug.WriteLine($" selected index = {index}")
        ' The file is deleted before the entry is read; EstTime drops only for DC and IP tasks,
        ' matching what Add added.
        IO.File.Delete(str)
        If Work(index).Item3.mParam.TaskType = "DC" Then
            EstTime -= (Work(index).Item3.mParam.EstTime + intervalBetweenSubJobs)

        ElseIf Work(index).Item3.mParam.TaskType = "IP" Then
            EstTime -= (Work(index).Item3.mParam.EstTime + intervalBetweenSubJobs)

        End If

        Work.RemoveAt(index)
        Debug.WriteLine($" subjob:Add: Est time {EstTime}")
    End Sub
End Class
