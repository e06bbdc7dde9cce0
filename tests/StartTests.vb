''' <summary>
''' The start: the example does the host's part on example/run.json.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Example_WritesTheResultContextComputedFromTheRunFile()
        ' Console output is captured because the example writes the ResultContext there as JSON;
        ' Finally restores the old writer even if the entry point throws.
        Dim output As New IO.StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            ' Loads the Example assembly and invokes its entry point with one argument, the path
            ' of run.json in the output folder.
            Reflection.Assembly.Load("Example").EntryPoint.Invoke(Nothing, {New String() {IO.Path.Combine(AppContext.BaseDirectory, "run.json")}})
        Finally
            System.Console.SetOut(console)
        End Try
        Dim result = JObject.Parse(output.ToString())

        Assert.Equal("Success", result("RunStatus").ToString())
        Assert.Equal(4, result("Graphs").Count())
        Dim first = result("SamplesResults")(0)
        Assert.Equal(13752.0, CDbl(first("AdditionalResults")("CellsCount")))
        Assert.Equal(4.48, CDbl(first("TestResults")("Res9")("Result")))
        Assert.Equal("A9", first("AdditionalResults")("PhilogeneticGroup").ToString())
        Assert.Equal("Invalid", result("SamplesResults")(3)("AdditionalResults")("Quality_HPV_HR").ToString())
    End Sub

End Class
