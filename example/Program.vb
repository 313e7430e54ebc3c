''' <summary>
''' Adds one osoba row per command-line argument, then writes the whole set as XML to the console.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim ds As New test.dbDataSet()
        For Each name In args
            ds.osoba.AddosobaRow(name)
        Next
        ds.WriteXml(Console.Out)
    End Sub
End Module
