' The start: runs one task. Arguments: the root folder and the task file's name.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim exporter As New miveVel.JflToOleExporter
        AddHandler exporter.eProgress, Sub(sMsg) Console.WriteLine(sMsg)
        Dim bResult As Boolean = exporter.GenerateBatchJFLS(args(0), args(1))
        Console.WriteLine("GenerateBatchJFLS: " & bResult)
        Return If(bResult, 0, 1)
    End Function

End Module
