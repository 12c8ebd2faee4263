''' <summary>
''' Runs the example program's Main and its error-reading routine against the simulated driver and
''' checks what they print. Run sends console output to a string and gives standard input one empty
''' line. It does not restore either stream afterward.
''' </summary>
Public Class Module1Tests
    Private Shared Function Run(Job As Action) As String
        Dim Output As New IO.StringWriter
        Console.SetOut(Output)
        Console.SetIn(New IO.StringReader(vbLf))
        Job()
        Return Output.ToString()
    End Function

    <Fact>
    Public Sub MainMeasuresAndClosesTheDriver()
        Dim Output = Run(AddressOf Example1.Module1.Main)
        Assert.Contains("Identifier:  Driver stand-in", Output)
        Assert.Contains("InstrumentModel: N9020A", Output)
        Assert.Contains("ErrorQuery: 0, No error", Output)
        Assert.Contains("Closing initialized driver...", Output)
        Assert.DoesNotContain("Exception Error", Output)
    End Sub

    <Fact>
    Public Sub ReadInstruemtErrorPrintsTheQueueOldestFirst()
        Dim AgSAn As New AgilentSAn
        AgSAn.Initialize("GPIB0::18::INSTR", True, True, "Simulate=true, DriverSetup=Model=N9020A")
        CType(AgSAn.Personality.Select("SA"), AgilentSAnSA).Frequency.Span = -1
        Dim Output = Run(Sub() Example1.Module1.ReadInstruemtError(AgSAn))
        ' IndexOf gives -1 for text that is missing, so this passes only when both entries are
        ' printed and the -222 entry comes first.
        Assert.InRange(Output.IndexOf("ErrorQuery: -222, Data out of range"), 0, Output.IndexOf("ErrorQuery: 0, No error"))
    End Sub
End Class
