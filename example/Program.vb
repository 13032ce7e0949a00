''' <summary>
''' The calling program's part: sends the JSON request given on the command line to ExtractData and
''' prints the answer.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim extractor As New UDataExtractor
        Console.WriteLine(extractor.ExtractData(If(args.Length > 0, args(0), String.Empty)))
    End Sub
End Module
