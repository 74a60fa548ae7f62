' Writes each MESSAGE as an entry of today's Example log in FOLDER and prints the file's path.
Module Program
    Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: dotnet run --project example -- FOLDER MESSAGE...")
            Return
        End If
        Using log As New clsDayLog()
            log.FilePath = args(0)
            log.NameBody = "Example"
            For Each message As String In args.Skip(1)
                log.WriteLine(message)
            Next
            Console.WriteLine(log.FileName)
        End Using
    End Sub
End Module
