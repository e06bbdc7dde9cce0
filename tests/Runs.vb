''' <summary>
''' The run that the tests start from: calibrators on the lines Ct = B - 4 * log10(C), B being
''' 40, 38, 39 and 37 for Green, Yellow, Orange and Red, two repeats each, one clean Bminus and
''' no sample. Every message setting holds its own key.
''' </summary>
Public Module Runs
    ''' <summary>
    ''' MakeMeasure's arguments and the ChannelInfo entries share this channel order; Green is the
    ''' one channel with IsVko set.
    ''' </summary>
    Public ReadOnly Channels As String() = {"Green", "Yellow", "Orange", "Red"}
    ''' <summary>
    ''' Tests pass NaN where a channel has no Ct.
    ''' </summary>
    Public ReadOnly NaN As Double = Double.NaN

    ''' <summary>
    ''' Builds one measure with a single point, Mix1, holding each channel's Ct under the Ct key;
    ''' sex defaults to Female, so MinCellsCountF applies unless a test passes Male.
    ''' </summary>
    Public Function MakeMeasure(green As Double, yellow As Double, orange As Double, red As Double, Optional sex As E_Sex = E_Sex.Female) As SampleMeasure
        Dim measure As New SampleMeasure With {.Sex = sex}
        Dim point As New MeasurePoint
        Dim cts = {green, yellow, orange, red}
        For i = 0 To 3
            Dim channel As New MeasureChannel
            channel.Values("Ct") = cts(i)
            point.Channels(Channels(i)) = channel
        Next
        measure.Points("Mix1") = point
        Return measure
    End Function

    ''' <summary>
    ''' Copies the arguments into a new list, one entry per repeat.
    ''' </summary>
    Public Function Repeats(ParamArray measures As Measure()) As List(Of Measure)
        Return New List(Of Measure)(measures)
    End Function

    ''' <summary>
    ''' Only FilteredMeasuredValues gets reagent data; the Source and Processed views keep their
    ''' empty collections.
    ''' </summary>
    Public Function MakeContext() As CalculationContext
        Dim context As New CalculationContext
        Dim settings = context.SerieValues
        ' For n from 1 to 3, Glob takes 100000, 10000 and 1000, and Glob16, Glob18 and Glob51 one
        ' decade less. So K1's Green Ct 20 is 40 - 4 * 5, and its Yellow Ct 22 is 38 - 4 * 4.
        Dim concentrations = {100000.0, 10000.0, 1000.0, 100.0}
        For n = 1 To 3
            settings("K" & n & "Glob") = concentrations(n - 1)
            settings("K" & n & "Glob16") = concentrations(n)
            settings("K" & n & "Glob18") = concentrations(n)
            settings("K" & n & "Glob51") = concentrations(n)
        Next
        settings("CtVKO") = 33.0
        settings("CtRes9") = 35.0
        settings("CtRes7") = 35.0
        settings("CtRes56") = 35.0
        settings("CorrCoefMin") = 0.98
        settings("MinCellsCountM") = 1000.0
        settings("MinCellsCountF") = 2000.0
        settings("LittleSignificanceThreashold") = 3.0
        settings("SignificanceThreashold") = 5.0
        settings("FailurePos") = "+"
        settings("A9Eng") = "A9"
        settings("A7Eng") = "A7"
        settings("A56Eng") = "A56"
        ' Each message setting's text is its own key, so a result's message names the setting it
        ' came from.
        For Each key In {"NoDataErrorMessage", "CalibratorsFailureMessage", "CalibratorFailureMessage", "R2FailureMessage", "ControlOKMessage", "ContaminationMessage", "SampleVKOComment"}
            settings(key & "Eng") = key & "Eng"
            settings(key & "Rus") = key & "Rus"
        Next
        ' These four keys are set once, under the names they already have, with no Rus pair.
        For Each key In {"PositiveSampleResultEng", "NegativeSampleResultEng", "ControversialSampleResultEng", "InvalidSampleResulEng"}
            settings(key) = key
        Next

        Dim infos As New Dictionary(Of String, ChannelInfo)
        For Each name In Channels
            ' The bindings are what contamination messages list for the signalling channels.
            infos(name) = New ChannelInfo With {.Name = name, .IsVko = (name = "Green"), .ChannelBinding1 = name & "-eng", .ChannelBinding2 = name & "-rus"}
        Next
        context.ChannelsInfo("Mix1") = infos

        Dim reagents = context.FilteredMeasuredValues.ReagentValues
        ' Every calibrator Ct lies exactly on its base line, so an unchanged run gives slopes of
        ' -4 and |r| of 1.
        reagents("K1") = Repeats(MakeMeasure(20, 22, 23, 21), MakeMeasure(20, 22, 23, 21))
        reagents("K2") = Repeats(MakeMeasure(24, 26, 27, 25), MakeMeasure(24, 26, 27, 25))
        reagents("K3") = Repeats(MakeMeasure(28, 30, 31, 29), MakeMeasure(28, 30, 31, 29))
        reagents("Bminus") = Repeats(MakeMeasure(NaN, NaN, NaN, NaN))
        Return context
    End Function

    Public Function Calculate(context As CalculationContext) As ResultContext
        ' A new Calculator is made for every call and used through ICalculator.
        Dim calculator As ICalculator = New Calculator.Calculator
        Return calculator.Calculate(context)
    End Function

    Public Function Outcome(result As EndResult, name As String) As TestResult
        ' A name missing from TestResults throws KeyNotFoundException.
        Return CType(result.TestResults(name), TestResult)
    End Function

    Public Function Ct(result As EndResult, channel As String) As Double
        ' Reads the Ct that the result reports for one channel of Mix1.
        Return CDbl(result.AdditionalMixResults("Mix1").ChannelResults(channel).Results("Ct"))
    End Function

    ''' <summary>
    ''' The flag and messages that all five test results of one measure carry.
    ''' </summary>
    Public Sub AssertMessage(result As EndResult, isError As Boolean, message As String)
        For Each name In {"Res9", "Res7", "Res56", "ResSum", "ResClinicalSignificance"}
            Assert.Equal(isError, Outcome(result, name).IsError)
            Assert.Equal(message & "Eng", Outcome(result, name).ErrorMessage1)
            Assert.Equal(message & "Rus", Outcome(result, name).ErrorMessage2)
        Next
    End Sub
End Module
