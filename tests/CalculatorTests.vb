''' <summary>
''' What a caller of ICalculator.Calculate gets from each kind of run, then the rules behind it.
''' </summary>
Public Class CalculatorTests

    ''' <summary>
    ''' Returns the EndResult of the first sample; when there are no sample results, the index
    ''' throws.
    ''' </summary>
    Private Shared Function Sample(result As ResultContext) As EndResult
        Return result.SamplesResults(0)
    End Function

    <Fact>
    Public Sub Calibration_FitsOneLinePerChannelAndPassesEveryCalibrator()
        ' Three calibrators of two repeats each give six points per channel chart, with x being
        ' log10 of the calibrator's concentration and y its Ct.
        Dim context = MakeContext()
        ' Green's second K1 repeat off the line: K -3.875, B 39.5833, r -0.99879.
        context.FilteredMeasuredValues.ReagentValues("K1")(1) = MakeMeasure(20.5, 22, 23, 21)
        ' A group that the host hands in as Nothing is skipped in every view.
        For Each view In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            ' The key stays in each view with a Nothing value, and the last assertion expects no
            ' ReagentResults entry for it.
            view.ReagentValues("Kminus") = Nothing
        Next
        Dim result = Calculate(context)

        ' The run succeeds because Green's |r| of 0.99879 is above CorrCoefMin 0.98.
        Assert.Equal(E_RunStatus.Success, result.RunStatus)
        ' Values are in the order of Channels. Green's intercept comes from its shifted fit, and
        ' the others are the base lines' B values. The first x is log10 of K1's concentration:
        ' 100000 under Green's Glob setting and 10000 under the other channels' settings.
        Dim slopes = {-3.875, -4.0, -4.0, -4.0}
        Dim intercepts = {39.583333333, 38.0, 39.0, 37.0}
        Dim firstX = {5.0, 4.0, 4.0, 4.0}
        Dim firstY = {20.0, 22.0, 23.0, 21.0}
        ' Green's points are (5, 20), (5, 20.5), (4, 24) twice and (3, 28) twice. That gives mean
        ' x 4, mean y 24.0833, Sxx 4 and Sxy -15.5, so K = -3.875 and B = 24.0833 + 3.875 * 4 =
        ' 39.5833.
        For i = 0 To 3
            Dim chart = result.Graphs("Chart" & Channels(i)).Components
            Dim line = CType(chart("CalibrationLine"), GraphComponents.GraphLine)
            Assert.Equal(slopes(i), line.K, 9)
            Assert.Equal(intercepts(i), line.B, 8)
            Dim points = CType(chart("CalibrationPoints"), GraphComponents.GraphPoints).Points
            Assert.Equal(6, points.Count)
            Assert.Equal(firstX(i), points(0).X, 12)
            Assert.Equal(firstY(i), points(0).Y)
        Next
        ' B is stored to three places and Corrcoef to four, as a positive 0.9988 even though r is
        ' -0.99879; Red lies exactly on its line and gets 1.
        Dim green = result.AdditionalMixResults("Mix1").ChannelResults("Green").Results
        Assert.Equal(-3.875, CDbl(green("K")))
        Assert.Equal(39.583, CDbl(green("B")))
        Assert.Equal(0.9988, CDbl(green("Corrcoef")))
        Assert.Equal(1.0, CDbl(result.AdditionalMixResults("Mix1").ChannelResults("Red").Results("Corrcoef")))
        For Each name In {"K1", "K2", "K3"}
            Assert.Equal(2, result.ReagentResults(name).Count)
            For Each repeat In result.ReagentResults(name)
                AssertMessage(repeat, False, "ControlOKMessage")
            Next
        Next
        Assert.False(result.ReagentResults.ContainsKey("Kminus"))
    End Sub

    <Fact>
    Public Sub CalibratorFailure_FailsTheRunAndLeavesSamplesWithoutConcentrations()
        Dim context = MakeContext()
        ' Only this repeat loses its Yellow Ct, and only it is marked with
        ' CalibratorFailureMessage; its twin and the other calibrators keep ControlOKMessage.
        context.FilteredMeasuredValues.ReagentValues("K2")(0) = MakeMeasure(24, NaN, 27, 25)
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(24, 26, NaN, NaN))
        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        Assert.Equal("CalibratorsFailureMessageRus", result.ErrorMessage2)
        AssertMessage(result.ReagentResults("K2")(0), True, "CalibratorFailureMessage")
        AssertMessage(result.ReagentResults("K2")(1), False, "ControlOKMessage")
        AssertMessage(result.ReagentResults("K1")(0), False, "ControlOKMessage")
        ' The qualitative result still follows from Green 24 and Yellow 26 against their bounds,
        ' but with calibration failed both concentrations are NaN and clinical significance is
        ' None.
        Assert.Equal("PositiveSampleResultEng", CStr(Sample(result).AdditionalResults("Quality_HPV_HR")))
        Assert.True(Double.IsNaN(CType(Outcome(Sample(result), "Res9"), DigitalTestResult).Result))
        Assert.True(Double.IsNaN(CType(Outcome(Sample(result), "ResSum"), DigitalTestResult).Result))
        Assert.Equal("None", CType(Outcome(Sample(result), "ResClinicalSignificance"), EnumTestResult).Result)
    End Sub

    <Theory>
    <InlineData(24.0, 24.0, "CalibratorFailureMessage")>
    <InlineData(25.0, 20.0, "R2FailureMessage")>
    Public Sub RejectedLine_MarksEveryCalibratorRepeat(greenK1 As Double, greenK3 As Double, message As String)
        ' The first pair gives Green a slope of 0, the second |r| 0.945, below CorrCoefMin.
        Dim context = MakeContext()
        ' Both repeats are replaced, so Green's points are (5, g1) twice, (4, 24) twice and (3,
        ' g3) twice. For 25 and 20, the mean y is 23, Sxx 4, Sxy 10 and Syy 28, so r = 10 /
        ' sqrt(112), about 0.945.
        context.FilteredMeasuredValues.ReagentValues("K1") = Repeats(MakeMeasure(greenK1, 22, 23, 21), MakeMeasure(greenK1, 22, 23, 21))
        context.FilteredMeasuredValues.ReagentValues("K3") = Repeats(MakeMeasure(greenK3, 30, 31, 29), MakeMeasure(greenK3, 30, 31, 29))
        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        ' A line rejected in Green alone marks every repeat of all three calibrators, in all five
        ' results. When every y is 24, r has no defined value either, yet the expected message is
        ' CalibratorFailureMessage, not R2FailureMessage.
        For Each name In {"K1", "K2", "K3"}
            For Each repeat In result.ReagentResults(name)
                AssertMessage(repeat, True, message)
            Next
        Next
    End Sub

    <Fact>
    Public Sub NegativeControls_ReportContaminationWithTheChannelBindings()
        Dim context = MakeContext()
        ' Kminus has a Ct only in Green, the channel with IsVko set; Bminus's first repeat has no
        ' Ct and its second has Yellow 30 and Red 31.
        context.FilteredMeasuredValues.ReagentValues("Kminus") = Repeats(MakeMeasure(24, NaN, NaN, NaN))
        context.FilteredMeasuredValues.ReagentValues("Bminus") = Repeats(MakeMeasure(NaN, NaN, NaN, NaN), MakeMeasure(NaN, 30, NaN, 31))
        Dim result = Calculate(context)

        Dim kminus = result.ReagentResults("Kminus")(0)
        ' A Green-only Kminus gets a contamination message without the error flag, and its cell
        ' count follows from Green 24: 10^4 copies, 5000 cells.
        Assert.False(Outcome(kminus, "ResSum").IsError)
        ' The message is the Contamination text followed, in parentheses, by each signalling
        ' channel's binding with FailurePos appended, joined by a comma and a space.
        Assert.Equal("ContaminationMessageEng (Green-eng+)", Outcome(kminus, "ResSum").ErrorMessage1)
        Assert.Equal("ContaminationMessageRus (Green-rus+)", Outcome(kminus, "ResSum").ErrorMessage2)
        Assert.Equal(5000.0, CDbl(kminus.AdditionalResults("CellsCount")))
        AssertMessage(result.ReagentResults("Bminus")(0), False, "ControlOKMessage")
        Dim bminus = result.ReagentResults("Bminus")(1)
        Assert.True(Outcome(bminus, "Res9").IsError)
        Assert.Equal("ContaminationMessageEng (Yellow-eng+, Red-eng+)", Outcome(bminus, "Res9").ErrorMessage1)
        Assert.Equal("ContaminationMessageRus (Yellow-rus+, Red-rus+)", Outcome(bminus, "Res9").ErrorMessage2)
    End Sub

    <Fact>
    Public Sub Sample_GetsCellsConcentrationsGroupAndResults()
        Dim context = MakeContext()
        ' Green 24 is 10^4 copies, so 5000 cells; Yellow 26 is 10^3 and Red 29 is 10^2 copies,
        ' so 20000 and 2000 copies per 100000 cells.
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(24, 26, NaN, 29))
        Dim result = Sample(Calculate(context))

        Assert.Equal(5000.0, CDbl(result.AdditionalResults("CellsCount")))
        ' Per 100000 cells, Yellow's 20000 copies give log10 4.301 and Red's 2000 give 3.301, both
        ' shown to one place; Orange has no Ct, so Res7 is NaN.
        Assert.Equal(4.3, CType(Outcome(result, "Res9"), DigitalTestResult).Result)
        Assert.True(Double.IsNaN(CType(Outcome(result, "Res7"), DigitalTestResult).Result))
        Assert.Equal(3.3, CType(Outcome(result, "Res56"), DigitalTestResult).Result)
        ' ResSum is log10 of 22000, which is 4.342, shown to two places.
        Assert.Equal(4.34, CType(Outcome(result, "ResSum"), DigitalTestResult).Result)
        ' The group joins the A9Eng and A56Eng settings of the channels that have a Ct.
        Assert.Equal("A9, A56", CStr(result.AdditionalResults("PhilogeneticGroup")))
        Assert.Equal("PositiveSampleResultEng", CStr(result.AdditionalResults("Quality_HPV_HR")))
        Assert.Equal("Significant", CType(Outcome(result, "ResClinicalSignificance"), EnumTestResult).Result)
        Assert.False(Outcome(result, "ResClinicalSignificance").IsError)
        Assert.Equal(24.0, Ct(result, "Green"))
    End Sub

    <Theory>
    <InlineData(Double.NaN, E_Sex.Male, True)>
    <InlineData(26.09, E_Sex.Female, True)>
    <InlineData(26.09, E_Sex.Male, False)>
    Public Sub InvalidSample_NoGreenCtOrTooFewCells(green As Double, sex As E_Sex, invalid As Boolean)
        ' Green 26.09 gives 1501 cells: enough against MinCellsCountM, too few against MinCellsCountF.
        Dim context = MakeContext()
        ' Green 26.09 is (40 - 26.09) / 4 = 3.4775 decades, about 3003 copies, and cells are half
        ' the copies, as with Green 24.
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(green, NaN, NaN, NaN, sex))
        Dim significance = CType(Outcome(Sample(Calculate(context)), "ResClinicalSignificance"), EnumTestResult)

        ' A valid sample with no HPV Ct is Negative with an empty message; an invalid one is
        ' flagged and carries SampleVKOComment.
        Assert.Equal(invalid, significance.IsError)
        Assert.Equal(If(invalid, "SampleVKOCommentEng", ""), significance.ErrorMessage1)
        Assert.Equal(If(invalid, "Invalid", "Negative"), significance.Result)
    End Sub

    <Fact>
    Public Sub NoData_FailsTheRunAndEvaluatesNothing()
        Dim context = MakeContext()
        For Each name In {"K1", "K2", "K3"}
            context.FilteredMeasuredValues.ReagentValues(name) = Repeats(MakeMeasure(NaN, NaN, NaN, NaN))
        Next
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(NaN, NaN, NaN, NaN))
        Dim result = Calculate(context)

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessageRus", result.ErrorMessage2)
        ' Not even the clean Bminus from MakeContext gets a result.
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Fact>
    Public Sub MinCtParam_MakesACtAtOrBelowItsChannelsMinimumUndetermined()
        Dim context = MakeContext()
        ' Entries are name=value pairs split at semicolons, and spaces around the parts are
        ' tolerated; Orange and Red have no entry.
        context.SerieValues("MinCtParam") = "Green=10; Yellow = 12"
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(24, 11.5, 12.5, NaN))
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(10, 12, NaN, NaN))
        Dim result = Calculate(context)

        Dim first = result.SamplesResults(0)
        ' Green 24 is above its minimum and Orange has no entry, so both keep their Ct. Yellow
        ' 11.5 is at or below 12 and reads +Infinity, which leaves Orange alone for the group.
        Assert.Equal(24.0, Ct(first, "Green"))
        Assert.Equal(Double.PositiveInfinity, Ct(first, "Yellow"))
        Assert.Equal(12.5, Ct(first, "Orange"))
        Assert.Equal("A7", CStr(first.AdditionalResults("PhilogeneticGroup")))
        Dim second = result.SamplesResults(1)
        ' A Ct equal to its minimum is undetermined too, and without a Green Ct the sample is
        ' Invalid.
        Assert.Equal(Double.PositiveInfinity, Ct(second, "Green"))
        Assert.Equal(Double.PositiveInfinity, Ct(second, "Yellow"))
        Assert.Equal("InvalidSampleResulEng", CStr(second.AdditionalResults("Quality_HPV_HR")))
    End Sub

    <Theory>
    <InlineData(0.0, 1.0, "Significant")>
    <InlineData(0.001, 1.0, "LittleSignificant")>
    <InlineData(-1.0, 0.0, "Hightened")>
    <InlineData(-1.0, 0.001, "Significant")>
    Public Sub Significance_EachThresholdIsTheLowerBoundOfTheBandAbove(littleOffset As Double, significanceOffset As Double, expected As String)
        ' Green 24 and Yellow 26 give log10 copies per 100000 cells 3 + log10(2) + 5 - 4, computed
        ' as the calculator does, so that an offset of 0 puts a threshold on the value itself.
        Dim sum = Math.Log10(Math.Pow(10, 3.0 + (Math.Log10(2) + 5 - 4.0)))
        Dim context = MakeContext()
        context.SerieValues("LittleSignificanceThreashold") = sum + littleOffset
        context.SerieValues("SignificanceThreashold") = sum + significanceOffset
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(24, 26, NaN, NaN))

        ' A value equal to LittleSignificanceThreashold is Significant, and one just below it is
        ' LittleSignificant. A value equal to SignificanceThreashold is Hightened, and one just
        ' below it is Significant.
        Assert.Equal(expected, CType(Outcome(Sample(Calculate(context)), "ResClinicalSignificance"), EnumTestResult).Result)
    End Sub

    <Theory>
    <InlineData(33.0, 35.0, "PositiveSampleResultEng", "A9")>
    <InlineData(24.0, 35.01, "ControversialSampleResultEng", "")>
    <InlineData(24.0, Double.NaN, "NegativeSampleResultEng", "")>
    <InlineData(33.01, 30.0, "InvalidSampleResulEng", "A9")>
    Public Sub CtStates_DecideTheQualitativeResult(green As Double, yellow As Double, quality As String, group As String)
        ' CtVKO is 33 and CtRes9 35: a Ct equal to its bound counts as Low.
        Dim context = MakeContext()
        context.FilteredMeasuredValues.Samples.Add(MakeMeasure(green, yellow, NaN, NaN))
        Dim result = Sample(Calculate(context))

        ' Green and Yellow at their bounds give Positive and A9, and Yellow 0.01 above CtRes9 is
        ' Controversial with no group. No Yellow Ct gives Negative. Green above CtVKO is Invalid,
        ' yet Yellow 30 still puts A9 in the group.
        Assert.Equal(quality, CStr(result.AdditionalResults("Quality_HPV_HR")))
        Assert.Equal(group, CStr(result.AdditionalResults("PhilogeneticGroup")))
    End Sub

End Class
