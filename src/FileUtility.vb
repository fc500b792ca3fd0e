Module FileUtility

    ''' <summary>
    ''' Returns the lines of a text file.
    ''' </summary>
    Public Function Read(ByVal cale As String) As ArrayList
        Return New ArrayList(IO.File.ReadAllLines(cale))
    End Function

End Module
