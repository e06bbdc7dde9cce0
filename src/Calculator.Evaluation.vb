' Evaluates a run's measured Ct values into end results. ExecuteCalculate first applies
' per-channel minimum Ct filtering and checks that some Ct remains. It then feeds every calibrator
' repeat (K1 to K3) into four per-channel linear regressions of Ct against log10 of the known
' concentration, and validates each line's slope and correlation. The shared regressions, plus a
' flag saying whether they passed, then go to CalculateNegativeControl for Kminus and Bminus and
' to CalculateSample for each sample, which invert the lines to get log10 amounts. Every end
' result starts in CreateEndResult, which resets values to NaN or "-" placeholders before copying
' Cts and messages, so later steps only overwrite what they compute.
Imports CalculationLib
Imports NumericalMethods

Partial Public Class Calculator
    Implements ICalculator


    ''' <summary>
    ''' Failure comes from three places: no determined Ct at all (early return), a calibrator repeat
    ''' with an undetermined Ct, or a line with zero slope or low correlation. In the last two cases
    ''' controls and samples are still evaluated, but with isCalibratorsRight False, so no
    ''' concentrations are derived from the lines.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData
        Dim results As New EndResultsData
        results.RunStatus = E_RunStatus.Success
        ' Filtering changes Cts inside FilteredRunResults in place before CheckCt, so a run whose
        ' only Cts fall at or below their minimums counts as having no data. The returned flag is
        ' not used.
        FilterCt(FilteredRunResults, SerieValues)

        If (Not CheckCt(FilteredRunResults)) Then
            results.RunStatus = E_RunStatus.Failure
            results.RunComment1 = SerieValues.NoDataErrorMessageEng
            results.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return results
        End If

        ' One regression per channel, shared by all three calibrators, so each line is fitted on
        ' every calibrator repeat.
        Dim PosGreenLR = New NumericalMethods.Approximation.LinearRegression
        Dim PosYellowLR = New NumericalMethods.Approximation.LinearRegression
        Dim PosOrangeLR = New NumericalMethods.Approximation.LinearRegression
        Dim PosRedLR = New NumericalMethods.Approximation.LinearRegression

        Dim isCalibratorsRight As Boolean = True
        ' And rather than AndAlso makes all three calibrators run even after one fails, so every
        ' repeat gets a result row and graph points.
        isCalibratorsRight = isCalibratorsRight And AddCalibrator4(FilteredRunResults.Reagents.K1, SerieValues.K1Glob, SerieValues.K1Glob16, SerieValues.K1Glob18, SerieValues.K1Glob51, results.Reagents.K1, PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, results, SerieValues)
        isCalibratorsRight = isCalibratorsRight And AddCalibrator4(FilteredRunResults.Reagents.K2, SerieValues.K2Glob, SerieValues.K2Glob16, SerieValues.K2Glob18, SerieValues.K2Glob51, results.Reagents.K2, PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, results, SerieValues)
        isCalibratorsRight = isCalibratorsRight And AddCalibrator4(FilteredRunResults.Reagents.K3, SerieValues.K3Glob, SerieValues.K3Glob16, SerieValues.K3Glob18, SerieValues.K3Glob51, results.Reagents.K3, PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, results, SerieValues)

        If (isCalibratorsRight) Then
            Dim res As CalibratorResultStatus = CalibratorResultStatus.Ok
            ' Math.Max keeps the status with the largest underlying value across the four
            ' channels, so which failure is reported when channels fail differently follows the
            ' enum's numeric order.
            res = Math.Max(res, GetRegressionParams(PosGreenLR, SerieValues, results.Graphs.ChartGreen.CalibrationLine, results.AdditionalResults.Mixes.Mix1.Channels.Green))
            res = Math.Max(res, GetRegressionParams(PosYellowLR, SerieValues, results.Graphs.ChartYellow.CalibrationLine, results.AdditionalResults.Mixes.Mix1.Channels.Yellow))
            res = Math.Max(res, GetRegressionParams(PosOrangeLR, SerieValues, results.Graphs.ChartOrange.CalibrationLine, results.AdditionalResults.Mixes.Mix1.Channels.Orange))
            res = Math.Max(res, GetRegressionParams(PosRedLR, SerieValues, results.Graphs.ChartRed.CalibrationLine, results.AdditionalResults.Mixes.Mix1.Channels.Red))

            If (res <> CalibratorResultStatus.Ok) Then
                Dim errorMessage1 As String = Nothing
                Dim errorMessage2 As String = Nothing
                ' Any other non-Ok status leaves both messages Nothing while still flagging the
                ' calibrators as errors.
                If (res = CalibratorResultStatus.BadSlope) Then
                    errorMessage1 = SerieValues.CalibratorFailureMessageEng
                    errorMessage2 = SerieValues.CalibratorFailureMessageRus
                ElseIf (res = CalibratorResultStatus.BadCorrelation) Then
                    errorMessage1 = SerieValues.R2FailureMessageEng
                    errorMessage2 = SerieValues.R2FailureMessageRus
                End If
                ' This replaces the OK messages that AddCalibrator4 set on each calibrator row.
                SetAllResults(results.Reagents.K1, True, errorMessage1, errorMessage2)
                SetAllResults(results.Reagents.K2, True, errorMessage1, errorMessage2)
                SetAllResults(results.Reagents.K3, True, errorMessage1, errorMessage2)
                isCalibratorsRight = False
            End If
        End If

        If (Not isCalibratorsRight) Then
            results.RunStatus = E_RunStatus.Failure
            results.RunComment1 = SerieValues.CalibratorsFailureMessageEng
            results.RunComment2 = SerieValues.CalibratorsFailureMessageRus
        End If

        ' Kminus is optional; a null array leaves results.Reagents.Kminus unset.
        If (FilteredRunResults.Reagents.Kminus IsNot Nothing) Then
            results.Reagents.Kminus = New EndResultData(FilteredRunResults.Reagents.Kminus.Length - 1) {}
            For i = 0 To FilteredRunResults.Reagents.Kminus.Length() - 1 Step 1
                results.Reagents.Kminus(i) = CalculateNegativeControl(FilteredRunResults.Reagents.Kminus(i), PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, isCalibratorsRight, SerieValues)
            Next
        End If

        ' Unlike Kminus, Bminus and Samples are read without a null check, so they must be
        ' supplied.
        results.Reagents.Bminus = New EndResultData(FilteredRunResults.Reagents.Bminus.Length - 1) {}
        For i = 0 To FilteredRunResults.Reagents.Bminus.Length() - 1 Step 1
            results.Reagents.Bminus(i) = CalculateNegativeControl(FilteredRunResults.Reagents.Bminus(i), PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, isCalibratorsRight, SerieValues)
        Next

        results.Samples = New EndResultData(FilteredRunResults.Samples.Length - 1) {}
        For i = 0 To FilteredRunResults.Samples.Length() - 1 Step 1
            results.Samples(i) = CalculateSample(FilteredRunResults.Samples(i), PosGreenLR, PosYellowLR, PosOrangeLR, PosRedLR, isCalibratorsRight, SerieValues)
        Next

        Return results

    End Function

#Region "Ct"

    ''' <summary>
    ''' Joins items with ", " and puts no separator before the first: A then B gives "A, B".
    ''' </summary>
    Private Shared Sub AppendListItem(ByVal sb As System.Text.StringBuilder, ByVal str As String)
        If (sb.Length > 0) Then
            sb.Append(", ")
        End If
        sb.Append(str)
    End Sub

    ''' <summary>
    ''' NaN and both infinities count as undetermined, including the +Infinity that filtering
    ''' writes.
    ''' </summary>
    Private Shared Function IsCtDetermined(ByVal ct As Double) As Boolean
        Return Not (Double.IsInfinity(ct) OrElse Double.IsNaN(ct))
    End Function

    ''' <summary>
    ''' Both bounds are inclusive upper limits. Every caller here passes the same threshold twice,
    ''' so Mid never arises: with 33 and 33, Ct 33 is Low and 33.1 is High. Callers combine states
    ''' with Or and test them with And, treating them as flags.
    ''' </summary>
    Private Shared Function GetCtState(ByVal ct As Double, ByVal ctmin As Double, ByVal ctmax As Double) As CtState
        Dim state As CtState = CtState.Undefined
        If Not IsCtDetermined(ct) Then
            state = CtState.NotDetermined
        ElseIf ct <= ctmin Then
            state = CtState.Low
        ElseIf ct <= ctmax Then
            state = CtState.Mid
        Else
            state = CtState.High
        End If
        Return state
    End Function


    ''' <summary>
    ''' A null array counts as having no Ct.
    ''' </summary>
    Private Shared Function HasCt(ByVal repeatsMeasureData() As MeasureData) As Boolean
        If (repeatsMeasureData Is Nothing) Then
            Return False
        End If
        For Each md In repeatsMeasureData
            If (HasCt(md)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function HasCt(ByVal measureData As MeasureData) As Boolean
        For Each point In measureData.All.Values
            If (point IsNot Nothing) Then
                For Each Channel In point.All.Values
                    If Channel IsNot Nothing AndAlso IsCtDetermined(Channel.Ct) Then
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as one sample has a determined Ct; otherwise it falls back to Bminus,
    ''' K1, K2, K3 and Kminus.
    ''' </summary>
    Private Shared Function CheckCt(ByVal FilteredRunResults As RunResultsData) As Boolean
        If FilteredRunResults.Samples IsNot Nothing Then
            For Each Sample In FilteredRunResults.Samples
                If HasCt(Sample) Then
                    Return True
                End If
            Next
        End If

        If Not HasCt(FilteredRunResults.Reagents.Bminus) AndAlso Not HasCt(FilteredRunResults.Reagents.K1) AndAlso Not HasCt(FilteredRunResults.Reagents.K2) AndAlso Not HasCt(FilteredRunResults.Reagents.K3) AndAlso Not HasCt(FilteredRunResults.Reagents.Kminus) Then
            Return False
        End If
        Return True
    End Function

    Private Shared Function FilterCt(ByVal repeatsMeasureData() As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim isFiltered As Boolean = False
        If Not (repeatsMeasureData Is Nothing) Then
            For Each md In repeatsMeasureData
                ' Or rather than OrElse keeps filtering every repeat after the first change.
                isFiltered = isFiltered Or FilterCt(md, minCt)
            Next
        End If
        Return isFiltered
    End Function

    Private Shared Function FilterCt(ByVal measureData As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean
        Dim isFiltered As Boolean = False
        For Each point In measureData.All.Values
            If (point IsNot Nothing) Then
                For Each Channel In point.All.Values
                    ' A channel whose name has no minimum keeps its Ct. A Ct at or below the
                    ' minimum becomes +Infinity, which IsCtDetermined treats as undetermined.
                    If Channel IsNot Nothing AndAlso IsCtDetermined(Channel.Ct) AndAlso minCt.ContainsKey(Channel.Info.Name) AndAlso Channel.Ct <= minCt.Item(Channel.Info.Name) Then
                        Channel.Ct = Double.PositiveInfinity
                        isFiltered = True
                    End If
                Next
            End If
        Next
        Return isFiltered
    End Function

    Private Shared Function FilterCt(ByVal FilteredRunResults As RunResultsData, ByVal SerieValues As SerieData) As Boolean
        If (SerieValues.MinCtParam Is Nothing OrElse 0 = SerieValues.MinCtParam.Length) Then
            Return False
        End If

        ' MinCtParam is a semicolon-separated list of name=value pairs keyed by channel name:
        ' "A=12; B = 15" gives A 12 and B 15. Pieces without exactly one '=' or with an empty side
        ' are skipped, but a value Double.Parse rejects throws, parsing follows the current
        ' culture, and a repeated name makes Dictionary.Add throw.
        Dim vals As String() = SerieValues.MinCtParam.Split(";"c)
        Dim minCts As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
        For Each valStr As String In vals
            Dim val As String() = valStr.Split("="c)
            If (2 = val.Length()) Then
                Dim name As String = val(0).Trim()
                Dim value As String = val(1).Trim()
                If (name.Length > 0 AndAlso value.Length > 0) Then
                    minCts.Add(name, Double.Parse(value))
                End If
            End If
        Next

        If (0 = minCts.Count) Then
            Return False
        End If

        Dim isFiltered As Boolean = False
        ' Reflection reaches every public field of Reagents holding a MeasureData() array, so a
        ' reagent group added as such a field is filtered with no change here; properties and
        ' other field types are not seen.
        Dim type As System.Type = FilteredRunResults.Reagents.GetType()
        Dim fields() As System.Reflection.FieldInfo = type.GetFields()
        For Each fieldInfo In fields
            Dim fieldData As MeasureData() = TryCast(fieldInfo.GetValue(FilteredRunResults.Reagents), MeasureData())
            If (fieldData IsNot Nothing) Then
                isFiltered = isFiltered Or FilterCt(fieldData, minCts)
            End If
        Next
        If (Not (FilteredRunResults.Samples Is Nothing)) Then
            For Each md In FilteredRunResults.Samples
                isFiltered = isFiltered Or FilterCt(md, minCts)
            Next
        End If
        Return isFiltered
    End Function

#End Region

    ''' <summary>
    ''' Any determined Ct in a negative control is reported as contamination, listing each such
    ''' channel's binding text followed by FailurePos in both languages. Only channels that are not
    ''' IsVko set the error flag, so a control with a Ct only on an IsVko channel gets the
    ''' contamination message but IsError False.
    ''' </summary>
    Private Function CalculateNegativeControl(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal orangeLR As NumericalMethods.Approximation.LinearRegression, ByVal redLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData) As EndResultData

        Dim pos As Boolean = False
        Dim vko As Boolean = False
        Dim errComment1 As New System.Text.StringBuilder
        Dim errComment2 As New System.Text.StringBuilder
        For Each point In measureData.All.Values
            If (point IsNot Nothing) Then
                For Each Channel In point.All.Values
                    If Channel IsNot Nothing Then
                        If (IsCtDetermined(Channel.Ct)) Then
                            If (Channel.Info.IsVko) Then
                                vko = True
                            Else
                                pos = True
                            End If

                            AppendChannelBinding(errComment1, Channel.Info.ChannelBinding1, serieValues.FailurePos)
                            AppendChannelBinding(errComment2, Channel.Info.ChannelBinding2, serieValues.FailurePos)
                        End If

                    End If
                Next
            End If
        Next

        Dim message1 As String
        Dim message2 As String
        If (pos Or vko) Then
            message1 = String.Format("{0} ({1})", serieValues.ContaminationMessageEng, errComment1.ToString())
            message2 = String.Format("{0} ({1})", serieValues.ContaminationMessageRus, errComment2.ToString())
        Else
            message1 = serieValues.ControlOKMessageEng
            message2 = serieValues.ControlOKMessageRus
        End If

        Dim endResult As EndResultData = CreateEndResult(measureData, pos, message1, message2)

        ' Cells count comes from Mix1's green Ct only when the lines passed; otherwise it stays
        ' NaN from CreateEndResult.
        If (isRegressionsRight) Then
            endResult.AdditionalResults.CellsCount = CalculateNCells(CalculateC(measureData.Mix1.Green.Ct, greenLR))
        End If
        Return endResult
    End Function

    ''' <summary>
    ''' Inverts the fitted line Ct = Slope * x + Intercept, where x is log10 of concentration. With
    ''' Slope -3.3 and Intercept 40, Ct 23.5 gives (23.5 - 40) / -3.3 = 5. An undetermined Ct or
    ''' zero slope returns -Infinity, which callers treat as nothing found; the assert only acts in
    ''' debug builds.
    ''' </summary>
    Public Function CalculateC(ByVal Ct As Double, ByVal lr As NumericalMethods.Approximation.LinearRegression) As Double
        System.Diagnostics.Debug.Assert(lr.Slope <> 0)
        If ((Not IsCtDetermined(Ct)) OrElse (0 = lr.Slope)) Then
            Return Double.NegativeInfinity
        Else
            Return (Ct - lr.Intercept) / lr.Slope
        End If
    End Function

    ''' <summary>
    ''' Takes a log10 amount, halves the linear value and rounds to even: 5 gives 100000 / 2 =
    ''' 50000. -Infinity gives 0 cells.
    ''' </summary>
    Public Function CalculateNCells(ByVal C_Vko As Double) As Double
        Return Math.Round(((10 ^ C_Vko) / 2))
    End Function

    ''' <summary>
    ''' Concentration-based results need passed lines and a determined green Ct; the group list and
    ''' the qualitative verdict come from Ct thresholds alone and are set either way.
    ''' </summary>
    Public Function CalculateSample(ByVal measureData As SampleMeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal orangeLR As NumericalMethods.Approximation.LinearRegression, ByVal redLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData) As EndResultData

        Dim endResult As EndResultData = CreateEndResult(measureData, False, "", "")
        Dim calculateC_9_O_R As Boolean = True

        ' When the lines failed, no sample error is added here because the run-level failure
        ' covers it; an undetermined green Ct alone marks the sample invalid.
        If ((Not isRegressionsRight) OrElse (Not IsCtDetermined(measureData.Mix1.Green.Ct))) Then
            If (isRegressionsRight) Then
                SetResultErrorAndMessage(endResult, True, serieValues.SampleVKOCommentEng, serieValues.SampleVKOCommentRus)
                endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Invalid
            End If
            calculateC_9_O_R = False
        End If

        ' The threshold given as both bounds splits green into Low (determined and at or below
        ' CtVKO) or High.
        Dim green As CtState = GetCtState(measureData.Mix1.Green.Ct, serieValues.CtVKO, serieValues.CtVKO)


        ' Collects the flags of all three targets so the final verdict can ask whether any was Low
        ' or any was High.
        Dim targetStates As CtState = CtState.Undefined
        Dim channel_state As CtState = CtState.Undefined
        Dim phylo As New System.Text.StringBuilder


        ' Each target at or below its own threshold adds its label: yellow and red Low give A9Eng
        ' and A56Eng joined by a comma.
        channel_state = GetCtState(measureData.Mix1.Yellow.Ct, serieValues.CtRes9, serieValues.CtRes9)
        targetStates = targetStates Or channel_state
        If (channel_state And CtState.Low) Then
            AppendListItem(phylo, serieValues.A9Eng)
        End If

        channel_state = GetCtState(measureData.Mix1.Orange.Ct, serieValues.CtRes7, serieValues.CtRes7)
        targetStates = targetStates Or channel_state
        If (channel_state And CtState.Low) Then
            AppendListItem(phylo, serieValues.A7Eng)
        End If

        channel_state = GetCtState(measureData.Mix1.Red.Ct, serieValues.CtRes56, serieValues.CtRes56)
        targetStates = targetStates Or channel_state
        If (channel_state And CtState.Low) Then
            AppendListItem(phylo, serieValues.A56Eng)
        End If


        ' An empty list replaces the "-" placeholder with an empty string.
        endResult.AdditionalResults.PhilogeneticGroup = phylo.ToString()

        Dim c_green As Double = CalculateC(measureData.Mix1.Green.Ct, greenLR)

        Dim logC_9, logC_O, logC_R, log10Cnumber As Double
        logC_9 = Double.NegativeInfinity
        logC_O = Double.NegativeInfinity
        logC_R = Double.NegativeInfinity
        ' The cells count is stored even when calculateC_9_O_R is False.
        Dim cellsCount As Double = CalculateNCells(c_green)
        endResult.AdditionalResults.CellsCount = cellsCount
        If (calculateC_9_O_R) Then
            ' Cannot be -Infinity here: green Ct is determined, and a zero slope would already
            ' have made isRegressionsRight False.
            System.Diagnostics.Debug.Assert(Not (Double.IsNegativeInfinity(c_green)))
            If (Not (Double.IsNegativeInfinity(c_green))) Then
                ' Rescales each target to amount per 100000 cells: cells are 10^c_green / 2, so
                ' log10(10^C * 100000 / (10^c_green / 2)) = C + log10(2) + 5 - c_green. With
                ' c_green 5 (50000 cells) and yellow C 3 this gives about 3.30, or 2000 per 100000
                ' cells.
                Dim dcm As Double = Math.Log10(2) + 5 - c_green

                ' An undetermined target stays -Infinity after adding the finite dcm.
                logC_9 = CalculateC(measureData.Mix1.Yellow.Ct, yellowLR) + dcm
                logC_O = CalculateC(measureData.Mix1.Orange.Ct, orangeLR) + dcm
                logC_R = CalculateC(measureData.Mix1.Red.Ct, redLR) + dcm
            End If

            ' Adds the three linear amounts and returns to log10; -Infinity terms add 0, so with
            ' all absent the result is -Infinity. Values 3.30 and 3.00 give log10(1995 + 1000),
            ' about 3.48.
            log10Cnumber = Math.Log10(Math.Pow(10, logC_9) + Math.Pow(10, logC_O) + Math.Pow(10, logC_R))

            ' Absent values keep the NaN placeholder; present ones are rounded to two decimals.
            If (Not (Double.IsNegativeInfinity(logC_9))) Then
                endResult.Res9.Result = Math.Round(logC_9, 2)
            End If

            If (Not (Double.IsNegativeInfinity(logC_O))) Then
                endResult.Res7.Result = Math.Round(logC_O, 2)
            End If

            If (Not (Double.IsNegativeInfinity(logC_R))) Then
                endResult.Res56.Result = Math.Round(logC_R, 2)
            End If

            If (Not (Double.IsNegativeInfinity(log10Cnumber))) Then
                endResult.ResSum.Result = Math.Round(log10Cnumber, 2)
            End If

            Dim minCount As Double = 0.0
            ' Any Sex other than Male uses the female minimum.
            If (measureData.Sex = E_Sex.Male) Then
                minCount = serieValues.MinCellsCountM
            Else
                minCount = serieValues.MinCellsCountF
            End If

            ' Too few cells overrides any amount found and marks the sample invalid.
            If (cellsCount < minCount) Then
                SetResultErrorAndMessage(endResult, True, serieValues.SampleVKOCommentEng, serieValues.SampleVKOCommentRus)
                endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Invalid
            Else
                ' No target found is a negative result, not an error.
                If Double.IsNegativeInfinity(log10Cnumber) Then
                    endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Negative
                Else
                    ' The bands are half-open. For ordinary numbers one of the three tests always
                    ' holds, so Invalid is reached only when a comparison involves NaN.
                    If log10Cnumber < serieValues.LittleSignificanceThreashold Then
                        endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.LittleSignificant
                    ElseIf serieValues.LittleSignificanceThreashold <= log10Cnumber AndAlso log10Cnumber < serieValues.SignificanceThreashold Then
                        endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Significant
                    ElseIf serieValues.SignificanceThreashold <= log10Cnumber Then
                        endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Hightened
                    Else
                        endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.Invalid
                    End If
                End If
            End If
        End If

        ' Green must be at or below CtVKO; then any Low target is positive, else any High target
        ' is controversial, else (all targets undetermined) negative. A high or undetermined green
        ' Ct is invalid whatever the targets show.
        If (green And CtState.Low) Then
            If (targetStates And CtState.Low) Then
                endResult.AdditionalResults.Quality_HPV_HR = serieValues.PositiveSampleResultEng
            ElseIf (targetStates And CtState.High) Then
                endResult.AdditionalResults.Quality_HPV_HR = serieValues.ControversialSampleResultEng
            Else
                endResult.AdditionalResults.Quality_HPV_HR = serieValues.NegativeSampleResultEng
            End If
        Else
            endResult.AdditionalResults.Quality_HPV_HR = serieValues.InvalidSampleResulEng
        End If

        Return endResult
    End Function

    ''' <summary>
    ''' Like AppendListItem but adds a suffix after each item: X then Y with "+" give "X+, Y+".
    ''' </summary>
    Private Shared Sub AppendChannelBinding(ByVal errComment As System.Text.StringBuilder, ByVal channelBinding As String, ByVal sign As String)
        If (errComment.Length > 0) Then
            errComment.Append(", ")
        End If
        errComment.Append(channelBinding)
        errComment.Append(sign)
    End Sub

    ''' <summary>
    ''' Copies every channel's Ct, including +Infinity from filtering, into the matching slot;
    ''' AdditionalResults must already hold an entry for each mix name and channel name met here.
    ''' </summary>
    Public Sub FillCt(ByVal measureData As MeasureData, ByRef endResult As EndResultData)
        For Each point In measureData.All.Values
            If (point IsNot Nothing) Then
                For Each Channel In point.All.Values()
                    If (Channel IsNot Nothing) Then
                        endResult.AdditionalResults.Mixes.All(point.MixName).Channels.All(Channel.Info.Name).Ct = Channel.Ct
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Order matters: placeholders first, then Cts, then one error flag and message pair applied to
    ''' all five results.
    ''' </summary>
    Public Function CreateEndResult(ByVal measureData As MeasureData, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String) As EndResultData
        Dim endResult As New EndResultData()
        FillAdditionalResultsWithEmptyValues(endResult)
        FillResultsWithEmptyValues(endResult)
        FillCt(measureData, endResult)
        SetResultErrorAndMessage(endResult, isError, message1, message2)

        Return endResult
    End Function

    ''' <summary>
    ''' NaN marks a value as not computed; CalculateSample replaces it only with finite numbers.
    ''' </summary>
    Public Sub FillResultsWithEmptyValues(ByRef endResult As EndResultData)
        endResult.Res9.Result = Double.NaN
        endResult.Res7.Result = Double.NaN
        endResult.Res56.Result = Double.NaN
        endResult.ResSum.Result = Double.NaN
        endResult.ResClinicalSignificance.Result = ResClinicalSignificanceAvailableValues.None
    End Sub

    Public Sub FillAdditionalResultsWithEmptyValues(ByRef endResult As EndResultData)
        endResult.AdditionalResults.CellsCount = Double.NaN
        endResult.AdditionalResults.PhilogeneticGroup = "-"
        endResult.AdditionalResults.Quality_HPV_HR = "-"
    End Sub

    Public Sub SetAllResults(ByRef repeatsEndResult() As EndResultData, ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String)
        If (repeatsEndResult Is Nothing) Then
            Return
        End If
        For Each er In repeatsEndResult
            If (er IsNot Nothing) Then
                SetResultErrorAndMessage(er, isError, errorMessage1, errorMessage2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every caller here passes the Eng text as message1 and the Rus text as message2.
    ''' </summary>
    Public Sub SetResultErrorAndMessage(ByRef endResult As EndResultData,
        ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String)
        endResult.Res9.IsError = isError
        endResult.Res9.ErrorMessage1 = errorMessage1
        endResult.Res9.ErrorMessage2 = errorMessage2

        endResult.Res7.IsError = isError
        endResult.Res7.ErrorMessage1 = errorMessage1
        endResult.Res7.ErrorMessage2 = errorMessage2

        endResult.Res56.IsError = isError
        endResult.Res56.ErrorMessage1 = errorMessage1
        endResult.Res56.ErrorMessage2 = errorMessage2

        endResult.ResSum.IsError = isError
        endResult.ResSum.ErrorMessage1 = errorMessage1
        endResult.ResSum.ErrorMessage2 = errorMessage2

        endResult.ResClinicalSignificance.IsError = isError
        endResult.ResClinicalSignificance.ErrorMessage1 = errorMessage1
        endResult.ResClinicalSignificance.ErrorMessage2 = errorMessage2
    End Sub

    ''' <summary>
    ''' The graph gets the line at full precision, the channel results rounded copies. Zero slope is
    ''' reported before correlation is checked; the absolute correlation is compared before
    ''' rounding, so 0.99866 against a minimum of 0.9987 fails though it is shown as 0.9987.
    ''' </summary>
    Public Function GetRegressionParams(ByVal lineReg As NumericalMethods.Approximation.LinearRegression, ByVal SerieValues As SerieData, ByRef calibrationLine As CalculationLib.GraphComponents.GraphLine, ByRef channelAddResults As ChannelForMixAdditionalResultData) As CalibratorResultStatus
        Dim res As CalibratorResultStatus = CalibratorResultStatus.Ok

        calibrationLine.K = lineReg.Slope
        calibrationLine.B = lineReg.Intercept
        channelAddResults.Corrcoef = Math.Abs(lineReg.CorrelationCoefficient)
        If (0.0 = calibrationLine.K) Then
            res = CalibratorResultStatus.BadSlope
        ElseIf (channelAddResults.Corrcoef < SerieValues.CorrCoefMin) Then
            res = CalibratorResultStatus.BadCorrelation
        End If
        channelAddResults.K = Math.Round(calibrationLine.K, 3)
        channelAddResults.B = Math.Round(calibrationLine.B, 3)
        channelAddResults.Corrcoef = Math.Round(channelAddResults.Corrcoef, 4)
        Return res
    End Function

    ''' <summary>
    ''' Each repeat adds one point per channel, pairing that channel's known concentration with the
    ''' repeat's Mix1 Ct, to the shared regression and chart. A repeat with any undetermined Ct gets
    ''' the failure message and makes the result False; a null input returns True and leaves the
    ''' result array as it was.
    ''' </summary>
    Public Function AddCalibrator4(ByVal calibratorRepeatsMeasureData() As MeasureData, ByVal C_Green As Double, ByVal C_Yellow As Double, ByVal C_Orange As Double, ByVal C_Red As Double, ByRef calibratorRepeatsResultData() As EndResultData, ByRef greenLR As NumericalMethods.Approximation.LinearRegression, ByRef yellowLR As NumericalMethods.Approximation.LinearRegression, ByRef orangeLR As NumericalMethods.Approximation.LinearRegression, ByRef redLR As NumericalMethods.Approximation.LinearRegression, ByRef resultsData As EndResultsData, ByRef SerieValues As SerieData) As Boolean
        Dim isCalibratorsRight As Boolean = True
        If (Not (calibratorRepeatsMeasureData Is Nothing)) Then
            ' ReDim replaces the caller's array through ByRef, which is how results.Reagents
            ' receives the rows.
            ReDim calibratorRepeatsResultData(calibratorRepeatsMeasureData.Length() - 1)
            For i = 0 To calibratorRepeatsMeasureData.Length() - 1 Step 1
                calibratorRepeatsResultData(i) = CreateEndResult(calibratorRepeatsMeasureData(i), False, "", "")
                Dim isPointAddedOk As Boolean = True
                ' And keeps all four points added even after an earlier channel fails.
                isPointAddedOk = isPointAddedOk And AddCalibrationPoint(C_Green, calibratorRepeatsMeasureData(i).Mix1.Green.Ct, greenLR, resultsData.Graphs.ChartGreen.CalibrationPoints)
                isPointAddedOk = isPointAddedOk And AddCalibrationPoint(C_Yellow, calibratorRepeatsMeasureData(i).Mix1.Yellow.Ct, yellowLR, resultsData.Graphs.ChartYellow.CalibrationPoints)
                isPointAddedOk = isPointAddedOk And AddCalibrationPoint(C_Orange, calibratorRepeatsMeasureData(i).Mix1.Orange.Ct, orangeLR, resultsData.Graphs.ChartOrange.CalibrationPoints)
                isPointAddedOk = isPointAddedOk And AddCalibrationPoint(C_Red, calibratorRepeatsMeasureData(i).Mix1.Red.Ct, redLR, resultsData.Graphs.ChartRed.CalibrationPoints)
                If (isPointAddedOk) Then
                    SetResultErrorAndMessage(calibratorRepeatsResultData(i), False, SerieValues.ControlOKMessageEng, SerieValues.ControlOKMessageRus)
                Else
                    SetResultErrorAndMessage(calibratorRepeatsResultData(i), True, SerieValues.CalibratorFailureMessageEng, SerieValues.CalibratorFailureMessageRus)
                End If
                isCalibratorsRight = isCalibratorsRight And isPointAddedOk
            Next
        End If

        Return isCalibratorsRight
    End Function

    Public Function AddCalibrationPoint(ByVal concentration As Double, ByVal Ct As Double, ByVal lineReg As NumericalMethods.Approximation.LinearRegression, ByVal graphPoints As CalculationLib.GraphComponents.GraphPoints) As Boolean
        Dim point As New CalculationLib.GraphComponents.GraphPoint()
        ' A concentration of 100000 gives x = 5; it must be positive for x to be finite.
        point.X = Math.Log10(concentration)
        point.Y = Ct

        ' The point enters chart and regression before the Ct check, so an undetermined Ct is
        ' still added; the returned flag is what marks the repeat as failed.
        graphPoints.Points.Add(point)
        lineReg.Add(point.X, point.Y)

        Return IsCtDetermined(Ct)
    End Function

End Class
