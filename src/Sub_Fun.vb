Imports System.Text.RegularExpressions

Module Sub_Fun

    ''' <summary>
    ''' True for any run of three digits anywhere in the input, for example "Arr-7-8642".
    ''' </summary>
    Public Function ContainsThreeConsecutiveNumbers(input As String) As Boolean
        Dim pattern As String = "\d{3}"
        Dim regex As Regex = New Regex(pattern)
        Dim match As Match = regex.Match(input)
        Return match.Success
    End Function

    ''' <summary>
    ''' Expects three digits just before the last dot; for example "Arr-009.d60" gives 9. A name
    ''' without a dot gives 0, a number the files, counted from 1, don't use.
    ''' </summary>
    Public Function GetNumberBeforeExtension(fileName As String) As Integer
        Dim lastDotIndex As Integer = fileName.LastIndexOf(".")
        If lastDotIndex = -1 Then
            Return 0
        End If
        Dim numberString As String = fileName.Substring(lastDotIndex - 3, 3)
        Return Integer.Parse(numberString)
    End Function

    ''' <summary>
    ''' Inserts the text before the last dot: "a.d60" with "009" gives "a009.d60". A name without a
    ''' dot is returned unchanged.
    ''' </summary>
    Public Function InsertNumberBeforeExtension(fileName As String, number As String) As String
        Dim lastDotIndex As Integer = fileName.LastIndexOf(".")
        If lastDotIndex = -1 Then
            Return fileName
        End If
        Dim newFileName As String = fileName.Substring(0, lastDotIndex) & number & fileName.Substring(lastDotIndex)
        Return newFileName
    End Function
End Module
