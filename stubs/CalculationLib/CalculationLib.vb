' Stand-in for the host program's contract library CalculationLib, which is not in this
' repository: only the types and members that the Calculator plug-in uses, as plain data. The
' host program that loads the plug-in is not rebuilt; example/ does its part.

Public Interface ICalculator
    ''' <summary>
    ''' The calculator contract and the data it passes, as public fields: a CalculationContext
    ''' brings settings, channel info per mix and three views of the measured values, and Calculate
    ''' answers with a ResultContext of per-measure EndResults and graphs. Every dictionary and list
    ''' field is created with its object.
    ''' </summary>
    Function Calculate(context As CalculationContext) As ResultContext
End Interface

Public Enum E_Sex
    Male
    Female
End Enum

Public Enum E_RunStatus
    Success
    Failure
End Enum

Public Class ChannelInfo
    Public Name As String
    Public IsVko As Boolean
    Public ChannelBinding1 As String
    Public ChannelBinding2 As String
End Class

Public Class MeasureChannel
    ''' <summary>
    ''' "Ct" holds a Double, "FluorescenceValues" a Double().
    ''' </summary>
    Public Values As New Dictionary(Of String, Object)
End Class

Public Class MeasurePoint
    Public Channels As New Dictionary(Of String, MeasureChannel)
End Class

Public Class Measure
    Public Points As New Dictionary(Of String, MeasurePoint)
End Class

Public Class SampleMeasure
    Inherits Measure
    Public Age As Double
    Public Sex As E_Sex
    Public Biomaterial As String
End Class

Public Class MeasuredValues
    Public RunValues As New Dictionary(Of String, Object)
    Public ReagentValues As New Dictionary(Of String, List(Of Measure))
    Public Samples As New List(Of SampleMeasure)
End Class

Public Class CalculationContext
    Public SerieValues As New Dictionary(Of String, Object)
    Public ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
    Public SourceMeasuredValues As New MeasuredValues
    Public ProcessedMeasuredValues As New MeasuredValues
    Public FilteredMeasuredValues As New MeasuredValues
End Class

Public Class TestResult
    Public IsError As Boolean
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
End Class

Public Class DigitalTestResult
    Inherits TestResult
    Public Result As Double
End Class

Public Class EnumTestResult
    Inherits TestResult
    Public Result As String
End Class

Public Class AdditionalResultForChannel
    Public Results As New Dictionary(Of String, Object)
End Class

Public Class AdditionalResultForMix
    Public ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
End Class

Public Class EndResult
    Public TestResults As New Dictionary(Of String, Object)
    Public AdditionalResults As New Dictionary(Of String, Object)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
End Class

Public Class GraphContext
    Public Components As New Dictionary(Of String, Object)
End Class

Public Class ResultContext
    Public RunStatus As E_RunStatus
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
    Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
    Public SamplesResults As New List(Of EndResult)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
    Public Graphs As New Dictionary(Of String, GraphContext)
End Class

Namespace GraphComponents

    Public Class GraphPoint
        Public X As Double
        Public Y As Double
    End Class

    Public Class GraphPoints
        Public Points As New List(Of GraphPoint)
    End Class

    Public Class GraphLine
        Public K As Double
        Public B As Double
    End Class

End Namespace
