' Declares the nested data types that the Calculator uses for its input measurements, its settings
' and its calculated results. Input runs from RunResultsData to MeasureData arrays; each
' MeasureData maps mix names to PointData, and each PointData maps channel names to ChannelData
' holding Ct and fluorescence. Output is EndResultsData, which holds one EndResultData per sample
' and per reagent, plus graph data and per-mix fit values. Each wrapper exposes both named fields
' and a dictionary through All. Input wrappers fill their fields from a dictionary they are given;
' result wrappers put their own field objects into the dictionary, so both views share the same
' instances.
Imports CalculationLib
Partial Public Class Calculator
    Implements ICalculator
    ''' <summary>
    ''' Groups numeric limits and coefficients with paired Russian and English message strings;
    ''' nothing here sets or checks them, so each field stays 0 or Nothing until a caller assigns
    ''' it.
    ''' </summary>
    Public Class SerieData
        Public CtVKO As Double
        Public SampleReorderCommentEng As String
        Public NoDataErrorMessageRus As String
        Public NoDataErrorMessageEng As String
        Public VkoNameRus As String
        Public VkoNameEng As String
        Public SampleReorderCommentRus As String
        Public SampleVKOCommentRus As String
        Public SampleVKOCommentEng As String
        Public UseControlBplus As Double
        Public FailureNeg As String
        Public FailurePos As String
        Public ContaminationMessageEng As String
        Public ContaminationMessageRus As String
        Public BminusVKOCommentRus As String
        Public BminusVKOCommentEng As String

        Public CoeffA_0_1 As Double
        Public CoeffA_1 As Double
        Public CoeffA_0_2 As Double

        Public CGlobMin As Double
        Public R2FailureMessageEng As String
        Public EfLowFailureMessageRus As String

        Public EfHighFailureMessageRus As String
        Public R2FailureMessageRus As String
        Public EfHighFailureMessageEng As String
        Public CalibratorsFailureMessageEng As String
        Public CalibratorsFailureMessageRus As String
        Public EfLowFailureMessageEng As String
        Public CalibratorOKMessageRus As String
        Public CalibratorOKMessageEng As String
        Public ControlOKMessageEng As String
        Public ControlOKMessageRus As String
        Public CalibratorFailureMessageEng As String
        Public CalibratorFailureMessageRus As String

        Public CorrCoefMin As Double
        Public VKOReorderCommentRus As String
        Public VKOReorderCommentEng As String
        Public K3Glob51 As Double
        Public K1Glob18 As Double
        Public K1Glob As Double
        Public K3Glob As Double
        Public K3Glob18 As Double
        Public K2Glob18 As Double
        Public K2Glob16 As Double
        Public K3Glob16 As Double
        Public K1Glob16 As Double
        Public K2Glob51 As Double
        Public K2Glob As Double
        Public K1Glob51 As Double


        Public CtRes7 As Double
        Public CtRes56 As Double
        Public CtRes9 As Double
        Public MinCellsCountM As Double

        Public A56Eng As String
        Public A7Rus As String
        Public A7Eng As String
        Public A9Eng As String


        Public MinCellsCountF As Double


        Public A9Rus As String
        Public A56Rus As String


        Public LittleSignificanceThreashold As Double
        Public SignificanceThreashold As Double
        Public InvalidSampleResulEng As String

        Public NegativeSampleResultRus As String
        Public PositiveSampleResultRus As String

        Public PositiveSampleResultEng As String
        Public NegativeSampleResultEng As String
        Public InvalidSampleResulRus As String

        Public ControversialSampleResultEng As String
        Public ControversialSampleResultRus As String
        ''' <summary>
        ''' Unlike the other limits, MinCtParam is a String, so any numeric comparison with it needs
        ''' a conversion first.
        ''' </summary>
        Public MinCtParam As String

    End Class

    ''' <summary>
    ''' Holds one channel's reading: its Ct and its fluorescence curve, with channel details from
    ''' CalculationLib.
    ''' </summary>
    Public Class ChannelData
        Public Info As CalculationLib.ChannelInfo
        Public Ct As Double
        Public FluorescenceValues As Double()
    End Class
    Public Class PointData

        Public MixName As String
        Public Green As ChannelData
        Public Yellow As ChannelData
        Public Orange As ChannelData
        Public Red As ChannelData


        Private _channels As Dictionary(Of String, ChannelData)

        ''' <summary>
        ''' Keeps the caller's dictionary itself, so lookups use that dictionary's comparer, and a
        ''' Nothing argument fails at the first ContainsKey. Named fields are filled once, only for
        ''' keys present. For example, a dictionary with "Green" and "Red" sets Green and Red,
        ''' leaves Yellow and Orange Nothing, and All still shows both entries. Later changes to the
        ''' dictionary do not update the fields.
        ''' </summary>
        Public Sub New(ByVal channels As Dictionary(Of String, ChannelData))
            _channels = channels
            If _channels.ContainsKey("Green") Then Green = _channels("Green")
            If _channels.ContainsKey("Yellow") Then Yellow = _channels("Yellow")
            If _channels.ContainsKey("Orange") Then Orange = _channels("Orange")
            If _channels.ContainsKey("Red") Then Red = _channels("Red")
        End Sub



        ''' <summary>
        ''' Returns the same dictionary given to the constructor, so adding or removing entries
        ''' through it changes the caller's dictionary too.
        ''' </summary>
        Public ReadOnly Property All() As Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Follows the same pattern as PointData, one level up: only the "Mix1" key gets a named field,
    ''' and other mixes are reachable through All alone.
    ''' </summary>
    Public Class MeasureData
        Public Mix1 As PointData

        Private _mixes As Dictionary(Of String, PointData)

        Public Sub New(ByVal mixes As Dictionary(Of String, PointData))
            _mixes = mixes

            If _mixes.ContainsKey("Mix1") Then Mix1 = _mixes("Mix1")

        End Sub


        Public ReadOnly Property All() As Dictionary(Of String, PointData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Enum CalibratorResultStatus
        Ok
        EffHigh
        EffLow
        BadCorrelation
        BadSlope
    End Enum

    ''' <summary>
    ''' Adds patient attributes to a measurement; the constructor only forwards the mix dictionary,
    ''' so Biomaterial, Age and Sex keep their defaults until assigned.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As E_Sex

        Public Sub New(ByVal mixesDict As Dictionary(Of String, PointData))
            MyBase.New(mixesDict)
        End Sub

    End Class
    ''' <summary>
    ''' Each array stays Nothing until a caller assigns it, so code reading a reagent group must
    ''' allow for a missing array.
    ''' </summary>
    Public Class ReagentsData
        Public K1() As MeasureData
        Public K2() As MeasureData
        Public Kminus() As MeasureData
        Public Bminus() As MeasureData
        Public K3() As MeasureData
    End Class

    Public Class RunDataForChannel
        Public Threashold As Double
    End Class

    Public Class RunData

        ''' <summary>
        ''' With As New in a multi-variable declaration, each of the four names gets its own
        ''' RunDataForChannel, so a threshold set on one channel does not leak into the others.
        ''' </summary>
        Public Green, Yellow, Orange, Red As New RunDataForChannel

    End Class

    ''' <summary>
    ''' Samples starts as Nothing, while Reagents and RunValues are created up front, so their
    ''' members can be set without a null check.
    ''' </summary>
    Public Class RunResultsData
        Public Samples() As SampleMeasureData
        Public Reagents As New ReagentsData
        Public RunValues As New RunData
    End Class

    ''' <summary>
    ''' Mirrors ReagentsData one-for-one but holds calculated EndResultData instead of measurements;
    ''' the arrays again start as Nothing.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public K1() As EndResultData
        Public K2() As EndResultData
        Public Kminus() As EndResultData
        Public Bminus() As EndResultData
        Public K3() As EndResultData
    End Class

    Public Class ResClinicalSignificanceTestResult
        Inherits TestResult
        Public Result As ResClinicalSignificanceAvailableValues

    End Class
    Public Class SampleChannelForMixAdditionalResultData
        Public Ct As Double
    End Class

    Public Class SampleChannelsForMixAdditionalResultData
        Public Green As New SampleChannelForMixAdditionalResultData
        Public Yellow As New SampleChannelForMixAdditionalResultData
        Public Orange As New SampleChannelForMixAdditionalResultData
        Public Red As New SampleChannelForMixAdditionalResultData

        Private _channels As Dictionary(Of String, SampleChannelForMixAdditionalResultData)

        Public Sub New()

            ' Field initializers run before this constructor body, so Green to Red already exist
            ' when they are added. Writing through All("Green").Ct then updates Green.Ct, but only
            ' while the public field is not replaced with another object.
            _channels = New Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
            _channels.Add("Orange", Orange)
            _channels.Add("Red", Red)

        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData
    End Class

    Public Class SampleMixesAdditionalResultData
        Public Mix1 As New SampleMixAdditionalResultData

        Private _mixes As Dictionary(Of String, SampleMixAdditionalResultData)

        ''' <summary>
        ''' Registers the already-created Mix1 object under "Mix1", so the named field and
        ''' All("Mix1") refer to one instance; this holds only until Mix1 is reassigned.
        ''' </summary>
        Public Sub New()

            _mixes = New Dictionary(Of String, SampleMixAdditionalResultData)
            _mixes.Add("Mix1", Mix1)

        End Sub


        Public ReadOnly Property All() As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Class SampleAdditionalResultData
        Public PhilogeneticGroup As String

        Public CellsCount As Double

        Public Quality_HPV_HR As String

        ''' <summary>
        ''' Each sample result gets its own mix and channel tree at construction, so per-channel Ct
        ''' values can be written straight away.
        ''' </summary>
        Public Mixes As New SampleMixesAdditionalResultData
    End Class

    Public Class ChannelForMixAdditionalResultData
        Public B As Double
        Public K As Double
        Public Corrcoef As Double
    End Class

    Public Class ChannelsForMixAdditionalResultData
        Public Green As New ChannelForMixAdditionalResultData
        Public Yellow As New ChannelForMixAdditionalResultData
        Public Orange As New ChannelForMixAdditionalResultData
        Public Red As New ChannelForMixAdditionalResultData

        Private _channels As Dictionary(Of String, ChannelForMixAdditionalResultData)

        Public Sub New()

            ' Uses the same linking scheme as the sample-side channel class, but each entry
            ' carries B, K and Corrcoef instead of Ct.
            _channels = New Dictionary(Of String, ChannelForMixAdditionalResultData)
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
            _channels.Add("Orange", Orange)
            _channels.Add("Red", Red)

        End Sub


        Public ReadOnly Property All() As Dictionary(Of String, ChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    Public Class MixAdditionalResultData
        Public Channels As New ChannelsForMixAdditionalResultData
    End Class

    Public Class MixesAdditionalResultData
        Public Mix1 As New MixAdditionalResultData

        Private _mixes As Dictionary(Of String, MixAdditionalResultData)

        Public Sub New()

            ' Links the per-mix fit data to the "Mix1" key; the dictionary holds no other mixes
            ' unless a caller adds them.
            _mixes = New Dictionary(Of String, MixAdditionalResultData)
            _mixes.Add("Mix1", Mix1)

        End Sub
        

        Public ReadOnly Property All() As Dictionary(Of String, MixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    ''' <summary>
    ''' AdditionalResultData and RunAdditionalResultData have the same shape, but each instance
    ''' builds its own independent mix tree.
    ''' </summary>
    Public Class AdditionalResultData
        Public Mixes As New MixesAdditionalResultData
    End Class

    Public Class RunAdditionalResultData
        Public Mixes As New MixesAdditionalResultData
    End Class
    ''' <summary>
    ''' Every result object is created eagerly, so a fresh EndResultData can be filled in by
    ''' property without null checks.
    ''' </summary>
    Public Class EndResultData
        Public Res9 As New CalculationLib.DigitalTestResult
        Public Res7 As New CalculationLib.DigitalTestResult
        Public Res56 As New CalculationLib.DigitalTestResult
        Public ResSum As New CalculationLib.DigitalTestResult

        Public ResClinicalSignificance As New ResClinicalSignificanceTestResult

        Public AdditionalResults As New SampleAdditionalResultData

    End Class

    ''' <summary>
    ''' The four chart classes share the same members, one class per channel colour; the declaration
    ''' order of the members differs but has no effect.
    ''' </summary>
    Public Class ChartGreenData

    

        Public CalibrationLine As New GraphComponents.GraphLine
  

        Public CalibrationPoints As New GraphComponents.GraphPoints
    End Class

    Public Class ChartYellowData
        Public CalibrationPoints As New GraphComponents.GraphPoints
        Public CalibrationLine As New GraphComponents.GraphLine
    End Class

    Public Class ChartOrangeData
        Public CalibrationLine As New GraphComponents.GraphLine
        Public CalibrationPoints As New GraphComponents.GraphPoints
    End Class

    Public Class ChartRedData
        Public CalibrationLine As New GraphComponents.GraphLine
        Public CalibrationPoints As New GraphComponents.GraphPoints
    End Class

    Public Class GraphsData
        Public ChartGreen As New ChartGreenData
        Public ChartYellow As New ChartYellowData
        Public ChartOrange As New ChartOrangeData
        Public ChartRed As New ChartRedData
    End Class

    Public Class EndResultsData
        Public Samples() As EndResultData
        Public Reagents As New ReagentsEndResultsData
        ''' <summary>
        ''' Assigning Nothing gives E_RunStatus its default value, the same as leaving out the
        ''' initializer.
        ''' </summary>
        Public RunStatus As CalculationLib.E_RunStatus = Nothing
        Public RunComment1 As String
        Public RunComment2 As String
        Public Graphs As New GraphsData

        Public AdditionalResults As New RunAdditionalResultData
    End Class

    ''' <summary>
    ''' The values form a bit set: NotDetermined=1, High=2, Mid=4, Low=8. The combined values are
    ''' sums of these: Determined=14 (2+4+8), BelowMax=12 (4+8), HighOrMid=6, AboveMin=7 (1+2+4),
    ''' AboveMax=3 and Any=15. So a state can be tested against a group with And; for example, Mid
    ''' And Determined gives 4, which is nonzero.
    ''' </summary>
    Public Enum CtState
        Undefined = 0
        NotDetermined = 1
        High = 2
        Mid = 4
        Low = 8
        Determined = 14
        BelowMax = 12
        HighOrMid = 6
        AboveMin = 7
        AboveMax = 3
        Any = 15
    End Enum

    ''' <summary>
    ''' With no explicit values, Swab is 0, so an unassigned Biomaterial field reads as Swab, not
    ''' NotDetermined.
    ''' </summary>
    Public Enum E_Biomaterials
        Swab
        Smear
        NotDetermined
    End Enum

    ''' <summary>
    ''' Negative is 0, so a new ResClinicalSignificanceTestResult reports Negative rather than None
    ''' until Result is set.
    ''' </summary>
    Public Enum ResClinicalSignificanceAvailableValues
        Negative
        LittleSignificant
        Significant
        Hightened
        Invalid
        None
    End Enum
End Class
