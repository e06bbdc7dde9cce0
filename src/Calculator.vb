Imports CalculationLib
Imports NumericalMethods

Partial Public Class Calculator
 Implements CalculationLib.ICalculator

 ''' <summary>
 ''' Converts the context into the calculator's own types, runs ExecuteCalculate on them, then maps
 ''' its answer back into a ResultContext. Nothing in this method catches exceptions. A failed
 ''' cast, or a Nothing where the mapping expects an object, propagates out of Calculate, and no
 ''' partial ResultContext is returned.
 ''' </summary>
 Public Function Calculate(context As CalculationContext) As ResultContext Implements ICalculator.Calculate

  ' Each setting writes its own property, so the order of these lines does not matter.
  Dim serieData As New SerieData
  ' A missing key leaves the SerieData default in place. A key that is present but holds Nothing
  ' is different: CType turns a Nothing Object into 0 for a Double, so the default is overwritten
  ' with 0. The String settings below become Nothing in the same case.
  If context.SerieValues.ContainsKey("CtVKO") Then serieData.CtVKO = CType(context.SerieValues("CtVKO"), Double)
  ' Text settings are copied exactly as stored, with no trimming and no test for an empty string.
  ' An empty string under this key replaces the SerieData default just as a full message would, so
  ' a blank entry in the settings store reaches ExecuteCalculate as blank text. Only a key that is
  ' absent keeps the default. Removing the key, not blanking it, is what makes the property fall
  ' back.
  If context.SerieValues.ContainsKey("SampleReorderCommentEng") Then serieData.SampleReorderCommentEng = CType(context.SerieValues("SampleReorderCommentEng"), String)
  If context.SerieValues.ContainsKey("NoDataErrorMessageRus") Then serieData.NoDataErrorMessageRus = CType(context.SerieValues("NoDataErrorMessageRus"), String)
  ' Each message comes as a Rus key and an Eng key, and the two lines do not depend on each other.
  ' If NoDataErrorMessageRus is stored and NoDataErrorMessageEng is not, the Eng property keeps
  ' whatever SerieData starts with. Nothing here copies one language into the other to fill a gap,
  ' so a store that edits one language of a pair changes only that one property.
  If context.SerieValues.ContainsKey("NoDataErrorMessageEng") Then serieData.NoDataErrorMessageEng = CType(context.SerieValues("NoDataErrorMessageEng"), String)
  If context.SerieValues.ContainsKey("VkoNameRus") Then serieData.VkoNameRus = CType(context.SerieValues("VkoNameRus"), String)
  If context.SerieValues.ContainsKey("VkoNameEng") Then serieData.VkoNameEng = CType(context.SerieValues("VkoNameEng"), String)
  If context.SerieValues.ContainsKey("SampleReorderCommentRus") Then serieData.SampleReorderCommentRus = CType(context.SerieValues("SampleReorderCommentRus"), String)
  ' SampleVKOComment, BminusVKOComment and VKOReorderComment are three separate key families, each
  ' with a Rus and an Eng key. Each property is filled only from its own key, so a store that
  ' holds one family supplies nothing to the other two, even when the texts are meant to read
  ' alike.
  If context.SerieValues.ContainsKey("SampleVKOCommentRus") Then serieData.SampleVKOCommentRus = CType(context.SerieValues("SampleVKOCommentRus"), String)
  If context.SerieValues.ContainsKey("SampleVKOCommentEng") Then serieData.SampleVKOCommentEng = CType(context.SerieValues("SampleVKOCommentEng"), String)
  ' This setting is read as a Double, not a Boolean. If the store holds a Boolean here, CType
  ' gives -1 for True and 0 for False. Code reading this field must not expect 1 for an enabled
  ' setting.
  If context.SerieValues.ContainsKey("UseControlBplus") Then serieData.UseControlBplus = CType(context.SerieValues("UseControlBplus"), Double)
  ' FailureNeg and FailurePos are read as String, although they sit among numeric settings. This
  ' method does not look inside the text or parse it. Whatever format the store uses for these two
  ' values is handed to ExecuteCalculate unchanged, and a malformed value causes no error at this
  ' point.
  If context.SerieValues.ContainsKey("FailureNeg") Then serieData.FailureNeg = CType(context.SerieValues("FailureNeg"), String)
  If context.SerieValues.ContainsKey("FailurePos") Then serieData.FailurePos = CType(context.SerieValues("FailurePos"), String)
  If context.SerieValues.ContainsKey("ContaminationMessageEng") Then serieData.ContaminationMessageEng = CType(context.SerieValues("ContaminationMessageEng"), String)
  If context.SerieValues.ContainsKey("ContaminationMessageRus") Then serieData.ContaminationMessageRus = CType(context.SerieValues("ContaminationMessageRus"), String)
  If context.SerieValues.ContainsKey("BminusVKOCommentRus") Then serieData.BminusVKOCommentRus = CType(context.SerieValues("BminusVKOCommentRus"), String)
  If context.SerieValues.ContainsKey("BminusVKOCommentEng") Then serieData.BminusVKOCommentEng = CType(context.SerieValues("BminusVKOCommentEng"), String)
  ' The three CoeffA settings are separate Double reads. A stored Integer widens exactly, so 2
  ' becomes 2.0, and a stored Decimal converts to the nearest Double. A stored String goes through
  ' Visual Basic's numeric conversion. Text that is not a number makes CType throw
  ' InvalidCastException, which ends Calculate before any reagent or sample data is read.
  If context.SerieValues.ContainsKey("CoeffA_0_1") Then serieData.CoeffA_0_1 = CType(context.SerieValues("CoeffA_0_1"), Double)
  If context.SerieValues.ContainsKey("CoeffA_1") Then serieData.CoeffA_1 = CType(context.SerieValues("CoeffA_1"), Double)
  If context.SerieValues.ContainsKey("CoeffA_0_2") Then serieData.CoeffA_0_2 = CType(context.SerieValues("CoeffA_0_2"), Double)
  ' CGlobMin gets no range check in this method. A negative number or 0 is stored as read and
  ' reaches ExecuteCalculate unchanged, and so does a very large value such as 1E+300. Nothing
  ' here clamps it or compares it with the other numeric settings.
  If context.SerieValues.ContainsKey("CGlobMin") Then serieData.CGlobMin = CType(context.SerieValues("CGlobMin"), Double)
  ' The R2, EfLow, EfHigh, Calibrators and Calibrator failure texts are listed in a mixed Rus and
  ' Eng order. Adding another message needs one line for each language key. A SerieData message
  ' property that has no matching line here keeps its default no matter what the store contains.
  If context.SerieValues.ContainsKey("R2FailureMessageEng") Then serieData.R2FailureMessageEng = CType(context.SerieValues("R2FailureMessageEng"), String)
  If context.SerieValues.ContainsKey("EfLowFailureMessageRus") Then serieData.EfLowFailureMessageRus = CType(context.SerieValues("EfLowFailureMessageRus"), String)
  If context.SerieValues.ContainsKey("EfHighFailureMessageRus") Then serieData.EfHighFailureMessageRus = CType(context.SerieValues("EfHighFailureMessageRus"), String)
  If context.SerieValues.ContainsKey("R2FailureMessageRus") Then serieData.R2FailureMessageRus = CType(context.SerieValues("R2FailureMessageRus"), String)
  If context.SerieValues.ContainsKey("EfHighFailureMessageEng") Then serieData.EfHighFailureMessageEng = CType(context.SerieValues("EfHighFailureMessageEng"), String)
  ' CalibratorsFailureMessage (plural) and CalibratorFailureMessage (singular, read a few lines
  ' below) are distinct keys that fill distinct properties. Storing only the plural form leaves
  ' both singular properties at their defaults. Neither form serves as a fallback for the other,
  ' so a store has to supply each spelling it wants to change.
  If context.SerieValues.ContainsKey("CalibratorsFailureMessageEng") Then serieData.CalibratorsFailureMessageEng = CType(context.SerieValues("CalibratorsFailureMessageEng"), String)
  If context.SerieValues.ContainsKey("CalibratorsFailureMessageRus") Then serieData.CalibratorsFailureMessageRus = CType(context.SerieValues("CalibratorsFailureMessageRus"), String)
  If context.SerieValues.ContainsKey("EfLowFailureMessageEng") Then serieData.EfLowFailureMessageEng = CType(context.SerieValues("EfLowFailureMessageEng"), String)
  If context.SerieValues.ContainsKey("CalibratorOKMessageRus") Then serieData.CalibratorOKMessageRus = CType(context.SerieValues("CalibratorOKMessageRus"), String)
  If context.SerieValues.ContainsKey("CalibratorOKMessageEng") Then serieData.CalibratorOKMessageEng = CType(context.SerieValues("CalibratorOKMessageEng"), String)
  If context.SerieValues.ContainsKey("ControlOKMessageEng") Then serieData.ControlOKMessageEng = CType(context.SerieValues("ControlOKMessageEng"), String)
  If context.SerieValues.ContainsKey("ControlOKMessageRus") Then serieData.ControlOKMessageRus = CType(context.SerieValues("ControlOKMessageRus"), String)
  If context.SerieValues.ContainsKey("CalibratorFailureMessageEng") Then serieData.CalibratorFailureMessageEng = CType(context.SerieValues("CalibratorFailureMessageEng"), String)
  If context.SerieValues.ContainsKey("CalibratorFailureMessageRus") Then serieData.CalibratorFailureMessageRus = CType(context.SerieValues("CalibratorFailureMessageRus"), String)
  ' CorrCoefMin is read as a Double with no bounds applied here, so 0.98 and 1.5 are accepted
  ' alike. A stored Single widens to Double without rounding back to its decimal form. For
  ' example, 0.98 stored as a Single arrives as about 0.9800000190734863, which is not exactly
  ' equal to the Double literal 0.98.
  If context.SerieValues.ContainsKey("CorrCoefMin") Then serieData.CorrCoefMin = CType(context.SerieValues("CorrCoefMin"), Double)
  If context.SerieValues.ContainsKey("VKOReorderCommentRus") Then serieData.VKOReorderCommentRus = CType(context.SerieValues("VKOReorderCommentRus"), String)
  If context.SerieValues.ContainsKey("VKOReorderCommentEng") Then serieData.VKOReorderCommentEng = CType(context.SerieValues("VKOReorderCommentEng"), String)
  ' Each K*Glob value, plain or with a 16, 18 or 51 suffix, is optional and read on its own. A
  ' partial set fills what it has and leaves the rest at their defaults.
  If context.SerieValues.ContainsKey("K3Glob51") Then serieData.K3Glob51 = CType(context.SerieValues("K3Glob51"), Double)
  If context.SerieValues.ContainsKey("K1Glob18") Then serieData.K1Glob18 = CType(context.SerieValues("K1Glob18"), Double)
  If context.SerieValues.ContainsKey("K1Glob") Then serieData.K1Glob = CType(context.SerieValues("K1Glob"), Double)
  If context.SerieValues.ContainsKey("K3Glob") Then serieData.K3Glob = CType(context.SerieValues("K3Glob"), Double)
  If context.SerieValues.ContainsKey("K3Glob18") Then serieData.K3Glob18 = CType(context.SerieValues("K3Glob18"), Double)
  If context.SerieValues.ContainsKey("K2Glob18") Then serieData.K2Glob18 = CType(context.SerieValues("K2Glob18"), Double)
  If context.SerieValues.ContainsKey("K2Glob16") Then serieData.K2Glob16 = CType(context.SerieValues("K2Glob16"), Double)
  If context.SerieValues.ContainsKey("K3Glob16") Then serieData.K3Glob16 = CType(context.SerieValues("K3Glob16"), Double)
  If context.SerieValues.ContainsKey("K1Glob16") Then serieData.K1Glob16 = CType(context.SerieValues("K1Glob16"), Double)
  If context.SerieValues.ContainsKey("K2Glob51") Then serieData.K2Glob51 = CType(context.SerieValues("K2Glob51"), Double)
  If context.SerieValues.ContainsKey("K2Glob") Then serieData.K2Glob = CType(context.SerieValues("K2Glob"), Double)
  If context.SerieValues.ContainsKey("K1Glob51") Then serieData.K1Glob51 = CType(context.SerieValues("K1Glob51"), Double)
  ' CtRes7, CtRes56 and CtRes9 are optional one by one. With only CtRes9 stored, that property
  ' changes and the other two keep their defaults. Each line converts its own value, so one
  ' unconvertible entry, such as the text n/a under CtRes56, throws and stops the whole call even
  ' when the other two are valid.
  If context.SerieValues.ContainsKey("CtRes7") Then serieData.CtRes7 = CType(context.SerieValues("CtRes7"), Double)
  If context.SerieValues.ContainsKey("CtRes56") Then serieData.CtRes56 = CType(context.SerieValues("CtRes56"), Double)
  If context.SerieValues.ContainsKey("CtRes9") Then serieData.CtRes9 = CType(context.SerieValues("CtRes9"), Double)
  ' MinCellsCountM and MinCellsCountF are read as Double. A whole number keeps its value, so
  ' Integer 10000 becomes 10000.0, and a fractional value such as 2500.5 is kept as it is rather
  ' than rounded to a whole count. Each is optional on its own, so one can change while the other
  ' keeps its default.
  If context.SerieValues.ContainsKey("MinCellsCountM") Then serieData.MinCellsCountM = CType(context.SerieValues("MinCellsCountM"), Double)
  If context.SerieValues.ContainsKey("A56Eng") Then serieData.A56Eng = CType(context.SerieValues("A56Eng"), String)
  If context.SerieValues.ContainsKey("A7Rus") Then serieData.A7Rus = CType(context.SerieValues("A7Rus"), String)
  If context.SerieValues.ContainsKey("A7Eng") Then serieData.A7Eng = CType(context.SerieValues("A7Eng"), String)
  If context.SerieValues.ContainsKey("A9Eng") Then serieData.A9Eng = CType(context.SerieValues("A9Eng"), String)
  If context.SerieValues.ContainsKey("MinCellsCountF") Then serieData.MinCellsCountF = CType(context.SerieValues("MinCellsCountF"), Double)
  If context.SerieValues.ContainsKey("A9Rus") Then serieData.A9Rus = CType(context.SerieValues("A9Rus"), String)
  If context.SerieValues.ContainsKey("A56Rus") Then serieData.A56Rus = CType(context.SerieValues("A56Rus"), String)
  ' Keys are matched literally, including the spellings Threashold and Resul used here and below.
  ' Renaming a SerieData property does not change the key. A key that no longer matches the
  ' settings leaves the default without any error.
  If context.SerieValues.ContainsKey("LittleSignificanceThreashold") Then serieData.LittleSignificanceThreashold = CType(context.SerieValues("LittleSignificanceThreashold"), Double)
  ' SignificanceThreashold and LittleSignificanceThreashold are read independently. Neither is
  ' compared here with the other or with any range. If only one is stored, the other keeps its
  ' SerieData default, so the pair handed to ExecuteCalculate can mix a stored value with a
  ' default one. A stored 10 next to an unchanged default is one example.
  If context.SerieValues.ContainsKey("SignificanceThreashold") Then serieData.SignificanceThreashold = CType(context.SerieValues("SignificanceThreashold"), Double)
  ' Only the Invalid pair uses the shorter ending Resul. The Negative, Positive and Controversial
  ' pairs end in Result. A store that writes the Invalid text under InvalidSampleResultEng, with
  ' the full word, fills nothing here: the Invalid properties stay at their defaults while the
  ' other result texts change.
  If context.SerieValues.ContainsKey("InvalidSampleResulEng") Then serieData.InvalidSampleResulEng = CType(context.SerieValues("InvalidSampleResulEng"), String)
  If context.SerieValues.ContainsKey("NegativeSampleResultRus") Then serieData.NegativeSampleResultRus = CType(context.SerieValues("NegativeSampleResultRus"), String)
  If context.SerieValues.ContainsKey("PositiveSampleResultRus") Then serieData.PositiveSampleResultRus = CType(context.SerieValues("PositiveSampleResultRus"), String)
  If context.SerieValues.ContainsKey("PositiveSampleResultEng") Then serieData.PositiveSampleResultEng = CType(context.SerieValues("PositiveSampleResultEng"), String)
  If context.SerieValues.ContainsKey("NegativeSampleResultEng") Then serieData.NegativeSampleResultEng = CType(context.SerieValues("NegativeSampleResultEng"), String)
  If context.SerieValues.ContainsKey("InvalidSampleResulRus") Then serieData.InvalidSampleResulRus = CType(context.SerieValues("InvalidSampleResulRus"), String)
  If context.SerieValues.ContainsKey("ControversialSampleResultEng") Then serieData.ControversialSampleResultEng = CType(context.SerieValues("ControversialSampleResultEng"), String)
  If context.SerieValues.ContainsKey("ControversialSampleResultRus") Then serieData.ControversialSampleResultRus = CType(context.SerieValues("ControversialSampleResultRus"), String)
  ' MinCtParam is read as a String, unlike the numeric settings around it. A number stored under
  ' this key is turned into text by CType rather than rejected.
  If context.SerieValues.ContainsKey("MinCtParam") Then serieData.MinCtParam = CType(context.SerieValues("MinCtParam"), String)

#Region "Source Fill RunResults"
  ' Each of the four channels gets an empty RunDataForChannel. Nothing from the context is copied
  ' into them in this method, so ExecuteCalculate sees only class defaults there.
  Dim sourceRunResults As New RunResultsData
  ' Four separate RunDataForChannel instances are created, one per channel. If a single instance
  ' were assigned to all four, Green, Yellow, Orange and Red would refer to the same object, and a
  ' value set on one channel would appear on the others. RunValues itself is used without New, so
  ' RunResultsData must create it when constructed. Otherwise this line throws
  ' NullReferenceException.
  sourceRunResults.RunValues.Green = New RunDataForChannel
  sourceRunResults.RunValues.Yellow = New RunDataForChannel
  sourceRunResults.RunValues.Orange = New RunDataForChannel
  sourceRunResults.RunValues.Red = New RunDataForChannel

  Dim sourceThresholds As Dictionary(Of String, Object)
  ' The threshold entry is taken only when present and typed as Dictionary(Of String, Object). A
  ' missing key or any other type leaves sourceThresholds as Nothing, and the CType is skipped
  ' rather than throwing.
  If context.SourceMeasuredValues.RunValues.ContainsKey("Threashold") Then
   ' TypeOf tests the runtime object against Dictionary(Of String, Object) or a class derived from
   ' it. Generic dictionaries are not covariant, so a Dictionary(Of String, Double) or a
   ' Dictionary(Of String, String) fails the test even though each of its values would fit in an
   ' Object. sourceThresholds then stays Nothing and no error is raised.
   If TypeOf (context.SourceMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object) Then
    ' Once the TypeOf test has passed, this CType is a plain reference conversion that cannot
    ' fail, so the line does not throw. It only gives the object its static dictionary type, and
    ' the cast itself makes no copy of the dictionary.
    sourceThresholds = CType(context.SourceMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
   End If
  End If

#Region "Reagents"

  ' A reagent group is converted only when its key is present and its list holds at least one
  ' measure. Otherwise Reagents.K1 is left as RunResultsData set it. The same channel-copy code
  ' appears in eighteen blocks (five reagent groups and the samples, for each of the three sets).
  ' A change to one copy has to be repeated in the others.
  If context.SourceMeasuredValues.ReagentValues.ContainsKey("K1") Then
   ' Visual Basic reads this condition as (list Is Nothing) = False, which tests that the list
   ' exists. AndAlso evaluates Count only when that test holds, so a K1 key that maps to Nothing
   ' is skipped instead of throwing. With a plain And both operands would run, and Count on
   ' Nothing would throw NullReferenceException.
   If context.SourceMeasuredValues.ReagentValues("K1") Is Nothing = False AndAlso context.SourceMeasuredValues.ReagentValues("K1").Count > 0 Then
    ' ReDim without Preserve allocates a fresh array of exactly Count slots. The loop below fills
    ' every slot, one per measure, in list order.
    ReDim sourceRunResults.Reagents.K1(context.SourceMeasuredValues.ReagentValues("K1").Count - 1)


    ' Worked trace: a K1 list of three measures gives K1(0 To 2). measureIndex is 0, 1 and 2 as
    ' the measures are stored and ends at 3, which equals Count, so every write lands inside the
    ' array. The counter is declared inside this If block, so each later group starts its own
    ' counter at 0 rather than continuing from where K1 stopped.
    Dim measureIndex = 0
    ' The element type of measure is inferred from the list. Measures are visited in the list's
    ' own enumeration order, and the array slots follow that order. Every measure must have a
    ' Points collection that is not Nothing. ContainsKey on a Nothing Points throws
    ' NullReferenceException and ends Calculate.
    For Each measure In context.SourceMeasuredValues.ReagentValues("K1")
     ' A new dictionary is created for each measure. If it were declared once above the loop, the
     ' same instance would be handed to every MeasureData constructor. The second measure with a
     ' Mix1 point would then fail at points.Add, because Mix1 would already be a key of that
     ' shared dictionary.
     Dim points As New Dictionary(Of String, Calculator.PointData)
     ' Only the Mix1 point is read. Any other mix in measure.Points is dropped without notice.
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      ' A channel is copied only if this measure has it. A missing channel gets no entry in
      ' channelDatas at all, rather than an empty ChannelData, so code reading the point must
      ' check the key. Channels other than these four are ignored.
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       ' channelData is declared inside the If, so each channel block gets its own object and its
       ' own scope. The same name can be reused in the Yellow, Orange and Red blocks, and one
       ' block's assignments never reach another block's ChannelData.
       Dim channelData As New Calculator.ChannelData
       ' Info is attached only when ChannelsInfo describes both Mix1 and this channel. Otherwise
       ' Info keeps its default, while Ct and the fluorescence curve are still copied.
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        ' Info comes from context.ChannelsInfo, not from the measure. Every reagent group, the
        ' samples and all three data sets read the same ChannelsInfo("Mix1") entry for a given
        ' color. Channel info therefore cannot differ between measures, between groups, or between
        ' source, processed and filtered data.
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       ' A missing Ct key leaves ChannelData.Ct at its default. A Ct key holding Nothing becomes
       ' 0 through CType, which reads downstream as a Ct of zero rather than as no Ct. A
       ' non-numeric value makes the cast throw.
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       ' This is a reference cast, so the stored value must already be a Double array. Nothing
       ' passes through as Nothing. A Single array, a list or any other type throws
       ' InvalidCastException, which leaves Calculate with no result.
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       ' channelDatas is created for this point only, and each color is added to it at most once,
       ' so Add never meets a key that is already present. The dictionary ends with between zero
       ' and four entries, depending on which of the four colors the Mix1 point carries.
       channelDatas.Add("Green", channelData)
      End If
      ' Yellow is handled on the same terms as Green but does not depend on it. A Mix1 point with
      ' Yellow and no Green gives a channel dictionary whose only key is Yellow. Each block reads
      ' the channel's Values collection, which must not be Nothing when the channel is present, or
      ' ContainsKey throws.
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      ' Each color string appears three times in its block: in the Channels lookup, in the
      ' ChannelsInfo lookup and as the key passed to channelDatas.Add. All three must match. A
      ' mismatch would either skip the channel or store it under another color's name. In the
      ' second case, the later block for that other color would throw on Add because its key
      ' already exists.
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       ' The Ct conversion follows the CType rules for Object to Double. A boxed Integer 30
       ' becomes 30.0, a Single or Decimal becomes the nearest Double, and a Boolean becomes -1 or
       ' 0 rather than 1 or 0. Only the Double is kept, so ExecuteCalculate cannot see which type
       ' was originally stored.
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      ' The point's MixName and its key in points are both Mix1. Keep the two equal if either
      ' changes.
      pointData.MixName = "Mix1"
      ' points gets its Mix1 entry even when channelDatas is empty. A Mix1 point with none of the
      ' four colors therefore still produces a PointData with no channels, rather than no point.
      ' Code reading the result must tell this case apart from a measure without Mix1, which gives
      ' an empty points dictionary instead.
      points.Add("Mix1", pointData)
     End If
     'measure
     sourceRunResults.Reagents.K1(measureIndex) = New Calculator.MeasureData(points)
     ' measureIndex advances for every measure, including one with no Mix1 point. Such a measure is
     ' still stored, with an empty points dictionary. That keeps K1(i) tied to the i-th measure
     ' of the input list, and no slot of the array stays Nothing.
     measureIndex += 1
    Next
   End If
  End If


  ' K2 is converted like K1, with the same skip rule for an absent or empty list and the same
  ' index alignment.
  If context.SourceMeasuredValues.ReagentValues.ContainsKey("K2") Then
   ' If the K2 key is absent, or maps to Nothing or to an empty list, Reagents.K2 is not touched.
   ' K2 and K1 do not depend on each other. A run with three K1 measures and no K2 list fills K1(0
   ' To 2) and leaves K2 exactly as RunResultsData created it.
   If context.SourceMeasuredValues.ReagentValues("K2") Is Nothing = False AndAlso context.SourceMeasuredValues.ReagentValues("K2").Count > 0 Then
    ReDim sourceRunResults.Reagents.K2(context.SourceMeasuredValues.ReagentValues("K2").Count - 1)


    ' This measureIndex is a new local in the K2 block, separate from the K1 counter. Two K2
    ' measures fill K2(0) and K2(1) however many measures K1 held, so slot numbers in different
    ' groups are unrelated.
    Dim measureIndex = 0
    For Each measure In context.SourceMeasuredValues.ReagentValues("K2")

     Dim points As New Dictionary(Of String, Calculator.PointData)
     ' A K2 measure without a Mix1 key skips the whole channel section, and its MeasureData is
     ' built from the empty points dictionary created just above. A measure whose Points holds
     ' only Mix2, for example, ends up in the array looking the same as a measure with no points
     ' at all.
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       ' An empty Double array under FluorescenceValues passes the cast and is stored as a
       ' zero-length curve. Only a missing key leaves the ChannelData default in place. An empty
       ' curve and an absent curve can therefore reach ExecuteCalculate as two different values.
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      ' MixName is assigned after the constructor rather than passed to it. Between New and this
      ' line the PointData holds whatever MixName it starts with. Nothing reads it in that window,
      ' so only the value set here matters.
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     sourceRunResults.Reagents.K2(measureIndex) = New Calculator.MeasureData(points)
     ' As for K1, a measure without Mix1 still takes its slot, so K2(i) matches the i-th input
     ' measure.
     measureIndex += 1
    Next
   End If
  End If

  ' The = True comparison here gives the same result as the bare ContainsKey used for K1 and K2.
  If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") = True Then
   ' A Kminus key with a list of zero items is treated exactly like a missing key. No ReDim runs,
   ' so Reagents.Kminus keeps the value RunResultsData gave it instead of becoming a zero-length
   ' array. Code reading Kminus must therefore expect that starting value, not an empty array,
   ' when the input list was empty.
   If context.SourceMeasuredValues.ReagentValues("Kminus") Is Nothing = False AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0 Then
    ' With one Kminus measure, ReDim Kminus(0) makes a one-slot array. The bound is Count - 1
    ' because ReDim takes the upper index, not the length. ReDim Kminus(Count) would create one
    ' extra slot that the loop never fills.
    ReDim sourceRunResults.Reagents.Kminus(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.SourceMeasuredValues.ReagentValues("Kminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     sourceRunResults.Reagents.Kminus(measureIndex) = New Calculator.MeasureData(points)
     ' Kminus(i) stays aligned with the i-th input measure, whether or not it had a Mix1 point.
     measureIndex += 1
    Next
   End If
  End If

  ' Bminus follows the same rules: an absent or empty list is skipped, and each measure keeps its
  ' position.
  If context.SourceMeasuredValues.ReagentValues.ContainsKey("Bminus") = True Then
   ' A Bminus key whose value is Nothing passes ContainsKey but fails the second test, so it is
   ' skipped like an absent key. The two tests are nested rather than joined, so the indexer is
   ' read only after ContainsKey has confirmed that the key exists.
   If context.SourceMeasuredValues.ReagentValues("Bminus") Is Nothing = False AndAlso context.SourceMeasuredValues.ReagentValues("Bminus").Count > 0 Then
    ReDim sourceRunResults.Reagents.Bminus(context.SourceMeasuredValues.ReagentValues("Bminus").Count - 1)


    Dim measureIndex = 0
    ' Example: take a Bminus list of four in which only the first and last measures have Mix1.
    ' Bminus(0) and Bminus(3) each get one Mix1 point, and Bminus(1) and Bminus(2) are built from
    ' empty points dictionaries. The array still has four slots, so its length equals the input
    ' list's Count.
    For Each measure In context.SourceMeasuredValues.ReagentValues("Bminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     sourceRunResults.Reagents.Bminus(measureIndex) = New Calculator.MeasureData(points)
     ' Every Bminus slot is filled, an empty MeasureData standing in for a measure without Mix1.
     measureIndex += 1
    Next
   End If
  End If

  ' K3 follows the same rules as the other reagent groups.
  If context.SourceMeasuredValues.ReagentValues.ContainsKey("K3") = True Then
   ' K3 is the last of the five reagent groups, which are filled in the order K1, K2, Kminus,
   ' Bminus, K3. No group reads another group's array, and none of these blocks reads serieData,
   ' so this order has no effect on what any group contains.
   If context.SourceMeasuredValues.ReagentValues("K3") Is Nothing = False AndAlso context.SourceMeasuredValues.ReagentValues("K3").Count > 0 Then
    ReDim sourceRunResults.Reagents.K3(context.SourceMeasuredValues.ReagentValues("K3").Count - 1)


    Dim measureIndex = 0
    ' Example: a K3 list holding one measure that lacks Mix1 still gives K3(0 To 0), with one
    ' MeasureData that has no points, rather than leaving K3 unset. Only an absent key, a Nothing
    ' list or an empty list leaves the K3 array as RunResultsData created it.
    For Each measure In context.SourceMeasuredValues.ReagentValues("K3")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     sourceRunResults.Reagents.K3(measureIndex) = New Calculator.MeasureData(points)
     ' K3(i) matches the i-th input measure, with no Nothing slots.
     measureIndex += 1
    Next
   End If
  End If
#End Region

  ' Samples has no ContainsKey or Nothing guard, so context.SourceMeasuredValues.Samples must be
  ' a collection, not Nothing. With zero samples, ReDim to -1 gives an empty array rather than
  ' Nothing, and the loop below does not run.
  ReDim sourceRunResults.Samples(context.SourceMeasuredValues.Samples.Count - 1)
  ' Worked trace: four samples give Samples(0 To 3). The counter writes slots 0 to 3 in turn and
  ' ends at 4, equal to the count. Each slot is written exactly once, so no sample overwrites
  ' another, and a list of one sample gives a one-slot array.
  Dim sourceSampleIndex = 0
  ' sourceSampleIndex follows the For Each order, so Samples(i) is the i-th input sample. A sample
  ' without a Mix1 point still gets a SampleMeasureData, with no points.
  For Each measure In context.SourceMeasuredValues.Samples
   Dim points As New Dictionary(Of String, Calculator.PointData)
   ' Samples go through the same Mix1 and four-color rules as the reagent groups. A sample channel
   ' therefore carries the same Info entry as a reagent channel of the same color, and its Ct and
   ' curve go through the same conversions.
   If measure.Points.ContainsKey("Mix1") Then
    'mix
    Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
    If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
     End If


     ' The channel copy for samples is the same as the reagent copy. What differs is the wrapper:
     ' SampleMeasureData also receives Age, Sex and Biomaterial once the point dictionary is
     ' built.
     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
     channelDatas.Add("Green", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
     End If

     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
     channelDatas.Add("Yellow", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
     End If
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
     channelDatas.Add("Orange", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
     End If
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
     channelDatas.Add("Red", channelData)
    End If

    'point
    Dim pointData As New Calculator.PointData(channelDatas)
    pointData.MixName = "Mix1"
    points.Add("Mix1", pointData)
   End If
   'measure
   sourceRunResults.Samples(sourceSampleIndex) = New Calculator.SampleMeasureData(points)
   ' Age and Sex are copied for every sample, including one with no Mix1 point, so demographic
   ' data is never lost with the curves.
   sourceRunResults.Samples(sourceSampleIndex).Age = measure.Age
   ' Sex is assigned directly, without the text mapping used for Biomaterial. The type the input
   ' uses for Sex must therefore already be assignable to the SampleMeasureData property. Age is
   ' handled the same way, and neither value gets a range check here.
   sourceRunResults.Samples(sourceSampleIndex).Sex = measure.Sex
   ' The biomaterial text is matched exactly against three names. Any other text matches none of
   ' them and leaves Biomaterial at the value SampleMeasureData starts with. So does Nothing,
   ' which VB compares as an empty string.
   If measure.Biomaterial = "Swab" Then
    ' The If and ElseIf chain stops at the first match, so at most one assignment happens per
    ' sample. Under Option Compare Binary, the Visual Basic default, case and spacing count. Swab
    ' in lower case, in capitals, or with a trailing space matches none of the three names and
    ' keeps the starting value.
    sourceRunResults.Samples(sourceSampleIndex).Biomaterial = E_Biomaterials.Swab
   ElseIf measure.Biomaterial = "Smear" Then
    sourceRunResults.Samples(sourceSampleIndex).Biomaterial = E_Biomaterials.Smear
   ElseIf measure.Biomaterial = "NotDetermined" Then
    sourceRunResults.Samples(sourceSampleIndex).Biomaterial = E_Biomaterials.NotDetermined
   End If
   ' The counter advances only after Age, Sex and Biomaterial are set. If the increment moved
   ' above those lines, they would be applied to the next slot instead of this sample. For the
   ' last sample, that would index past the end of the array and throw IndexOutOfRangeException.
   sourceSampleIndex += 1
  Next
#End Region

#Region "Processed RunResults"
  ' The processed set goes through the same steps into its own RunResultsData. No object is
  ' shared with the source set, so the evaluation can compare the two without either being
  ' changed through the other.
  Dim processedRunResults As New RunResultsData
  processedRunResults.RunValues.Green = New RunDataForChannel
  processedRunResults.RunValues.Yellow = New RunDataForChannel
  processedRunResults.RunValues.Orange = New RunDataForChannel
  processedRunResults.RunValues.Red = New RunDataForChannel

  ' The same rule applies to the processed set: a wrong type or a missing key leaves
  ' processedThresholds as Nothing.
  Dim processedThresholds As Dictionary(Of String, Object)
  ' The processed thresholds come from ProcessedMeasuredValues.RunValues, not from the source set.
  ' A run that stores Threashold only with the source data leaves processedThresholds as Nothing,
  ' even though sourceThresholds was found.
  If context.ProcessedMeasuredValues.RunValues.ContainsKey("Threashold") Then
   If TypeOf (context.ProcessedMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object) Then
    processedThresholds = CType(context.ProcessedMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
   End If
  End If

  ' Processed K1 is skipped when absent or empty, independently of the source set. K1 can
  ' therefore be present in one set and missing in another.
  If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K1") Then
   ' Example: source K1 with three measures and processed K1 with two give
   ' sourceRunResults.Reagents.K1(0 To 2) and processedRunResults.Reagents.K1(0 To 1). Each array
   ' is sized from its own list. Nothing in this method pairs the two arrays measure by measure or
   ' checks that their lengths agree.
   If context.ProcessedMeasuredValues.ReagentValues("K1") Is Nothing = False AndAlso context.ProcessedMeasuredValues.ReagentValues("K1").Count > 0 Then
    ReDim processedRunResults.Reagents.K1(context.ProcessedMeasuredValues.ReagentValues("K1").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.ProcessedMeasuredValues.ReagentValues("K1")

     Dim points As New Dictionary(Of String, Calculator.PointData)
     ' A measure that has Mix1 in the source set but not in the processed set gets a point in the
     ' source array and an empty points dictionary in the processed array. Each set tests only its
     ' own measure.
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       ' The processed curve is taken from the processed measure's own FluorescenceValues. This
       ' method transforms no curve itself, so the source and processed curves differ only when
       ' the context already holds different arrays for them.
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     processedRunResults.Reagents.K1(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If


  If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K2") Then
   ' The processed K2 check is separate from the source one. A K2 list that is present in
   ' SourceMeasuredValues but missing from ProcessedMeasuredValues fills
   ' sourceRunResults.Reagents.K2 and leaves processedRunResults.Reagents.K2 at its starting
   ' value.
   If context.ProcessedMeasuredValues.ReagentValues("K2") Is Nothing = False AndAlso context.ProcessedMeasuredValues.ReagentValues("K2").Count > 0 Then
    ReDim processedRunResults.Reagents.K2(context.ProcessedMeasuredValues.ReagentValues("K2").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.ProcessedMeasuredValues.ReagentValues("K2")

     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     processedRunResults.Reagents.K2(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") = True Then
   If context.ProcessedMeasuredValues.ReagentValues("Kminus") Is Nothing = False AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0 Then
    ' ReDim without Preserve rebuilds the array from scratch. If RunResultsData starts with a
    ' Kminus array of its own, its contents are replaced, not extended. Any starting entries are
    ' lost as soon as a non-empty processed Kminus list is present.
    ReDim processedRunResults.Reagents.Kminus(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.ProcessedMeasuredValues.ReagentValues("Kminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     processedRunResults.Reagents.Kminus(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Bminus") = True Then
   If context.ProcessedMeasuredValues.ReagentValues("Bminus") Is Nothing = False AndAlso context.ProcessedMeasuredValues.ReagentValues("Bminus").Count > 0 Then
    ReDim processedRunResults.Reagents.Bminus(context.ProcessedMeasuredValues.ReagentValues("Bminus").Count - 1)


    Dim measureIndex = 0
    ' Example: a processed Bminus list of one measure whose Mix1 point holds only Orange gives
    ' Bminus(0) with a single point. That point's channel dictionary has the one key Orange, and
    ' Green, Yellow and Red are absent from it.
    For Each measure In context.ProcessedMeasuredValues.ReagentValues("Bminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     processedRunResults.Reagents.Bminus(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K3") = True Then
   If context.ProcessedMeasuredValues.ReagentValues("K3") Is Nothing = False AndAlso context.ProcessedMeasuredValues.ReagentValues("K3").Count > 0 Then
    ReDim processedRunResults.Reagents.K3(context.ProcessedMeasuredValues.ReagentValues("K3").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.ProcessedMeasuredValues.ReagentValues("K3")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     processedRunResults.Reagents.K3(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  ' Processed samples are counted from ProcessedMeasuredValues itself. Nothing here checks that
  ' the source, processed and filtered sets hold the same number of samples in the same order.
  ' Index i refers to the same sample across the three arrays only if the inputs line up.
  ReDim processedRunResults.Samples(context.ProcessedMeasuredValues.Samples.Count - 1)
  ' Each set has its own counter starting at 0 (sourceSampleIndex, processedSampleIndex,
  ' filteredSampleIndex). Reusing the source counter without resetting it would start this array
  ' at the wrong slot and run past its end.
  Dim processedSampleIndex = 0
  ' The processed samples loop matches the source one, including the fallback for samples without
  ' Mix1.
  For Each measure In context.ProcessedMeasuredValues.Samples
   ' points is new for each processed sample, so every SampleMeasureData constructor receives its
   ' own dictionary and no two processed samples share one. Reusing a single dictionary would also
   ' make points.Add throw on the second sample that has Mix1.
   Dim points As New Dictionary(Of String, Calculator.PointData)
   If measure.Points.ContainsKey("Mix1") Then
    'mix
    Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
    If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
     End If


     ' A processed sample's Ct is read from the processed data, so it can differ from the source
     ' Ct recorded for the same sample. Both values reach ExecuteCalculate, each in its own array,
     ' and nothing here checks that they agree.
     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
     channelDatas.Add("Green", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
     End If

     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
     channelDatas.Add("Yellow", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
     End If
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
     channelDatas.Add("Orange", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
     End If
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
     channelDatas.Add("Red", channelData)
    End If

    'point
    Dim pointData As New Calculator.PointData(channelDatas)
    pointData.MixName = "Mix1"
    points.Add("Mix1", pointData)
   End If
   'measure
   processedRunResults.Samples(processedSampleIndex) = New Calculator.SampleMeasureData(points)
   ' Age and Sex are taken from the processed sample itself, not copied from the source sample at
   ' the same index. If the two sets disagree on a sample's age, each array keeps its own value.
   processedRunResults.Samples(processedSampleIndex).Age = measure.Age
   processedRunResults.Samples(processedSampleIndex).Sex = measure.Sex
   ' Biomaterial is mapped again for each set. It is read from each set's own sample, not copied
   ' from the source set.
   If measure.Biomaterial = "Swab" Then
    processedRunResults.Samples(processedSampleIndex).Biomaterial = E_Biomaterials.Swab
   ElseIf measure.Biomaterial = "Smear" Then
    processedRunResults.Samples(processedSampleIndex).Biomaterial = E_Biomaterials.Smear
   ElseIf measure.Biomaterial = "NotDetermined" Then
    processedRunResults.Samples(processedSampleIndex).Biomaterial = E_Biomaterials.NotDetermined
   End If
   ' processedSampleIndex ends equal to ProcessedMeasuredValues.Samples.Count. For an empty
   ' processed set it stays 0, the array has zero slots and the loop body never runs.
   processedSampleIndex += 1
  Next
#End Region

#Region "Filtered RunResults"
  ' The filtered set is the third independent copy, built the same way as the other two.
  Dim filteredRunResults As New RunResultsData
  ' The filtered channel objects are created fresh, like the source and processed ones. With three
  ' sets and four channels, twelve separate RunDataForChannel objects exist by the time
  ' ExecuteCalculate runs, and no two sets share one.
  filteredRunResults.RunValues.Green = New RunDataForChannel
  filteredRunResults.RunValues.Yellow = New RunDataForChannel
  filteredRunResults.RunValues.Orange = New RunDataForChannel
  filteredRunResults.RunValues.Red = New RunDataForChannel

  ' The same rule applies to the filtered set: filteredThresholds stays Nothing unless the entry
  ' is a Dictionary(Of String, Object).
  Dim filteredThresholds As Dictionary(Of String, Object)
  ' Filtered thresholds come only from FilteredMeasuredValues.RunValues. When all three sets hold
  ' a Threashold entry, each variable refers to its own set's dictionary. Nothing here merges or
  ' compares the three.
  If context.FilteredMeasuredValues.RunValues.ContainsKey("Threashold") Then
   If TypeOf (context.FilteredMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object) Then
    filteredThresholds = CType(context.FilteredMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
   End If
  End If

  ' Filtered K1 is skipped when absent or empty, regardless of what the source and processed sets
  ' held.
  If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K1") Then
   ' Example: filtered K1 with one measure gives filteredRunResults.Reagents.K1(0 To 0), a single
   ' slot, even when the source and processed K1 lists each held several measures. The filtered
   ' array reflects only the filtered list.
   If context.FilteredMeasuredValues.ReagentValues("K1") Is Nothing = False AndAlso context.FilteredMeasuredValues.ReagentValues("K1").Count > 0 Then
    ReDim filteredRunResults.Reagents.K1(context.FilteredMeasuredValues.ReagentValues("K1").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.FilteredMeasuredValues.ReagentValues("K1")

     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       ' The filtered curve goes through the same reference cast. Only a one-dimensional Double
       ' array matches it. A two-dimensional Double(,) or a jagged Double()() fails with
       ' InvalidCastException, just as a list would.
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     filteredRunResults.Reagents.K1(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If


  If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K2") Then
   If context.FilteredMeasuredValues.ReagentValues("K2") Is Nothing = False AndAlso context.FilteredMeasuredValues.ReagentValues("K2").Count > 0 Then
    ReDim filteredRunResults.Reagents.K2(context.FilteredMeasuredValues.ReagentValues("K2").Count - 1)


    Dim measureIndex = 0
    ' Each For Each declares its own measure variable, scoped to that loop. The same name can
    ' therefore be used in every group and in the sample loops without one loop's variable
    ' carrying into the next.
    For Each measure In context.FilteredMeasuredValues.ReagentValues("K2")

     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     filteredRunResults.Reagents.K2(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") = True Then
   If context.FilteredMeasuredValues.ReagentValues("Kminus") Is Nothing = False AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0 Then
    ReDim filteredRunResults.Reagents.Kminus(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1)


    Dim measureIndex = 0
    ' The filtered Kminus list is enumerated, not indexed, so measureIndex is the only link
    ' between an input measure and its array slot. The slots follow whatever order the list's
    ' enumeration produces.
    For Each measure In context.FilteredMeasuredValues.ReagentValues("Kminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     filteredRunResults.Reagents.Kminus(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Bminus") = True Then
   If context.FilteredMeasuredValues.ReagentValues("Bminus") Is Nothing = False AndAlso context.FilteredMeasuredValues.ReagentValues("Bminus").Count > 0 Then
    ReDim filteredRunResults.Reagents.Bminus(context.FilteredMeasuredValues.ReagentValues("Bminus").Count - 1)


    Dim measureIndex = 0
    ' measure.Points("Mix1") is looked up again for each color and each value rather than held in
    ' a local. Every lookup uses the same key on the same measure, so the result is the same as
    ' reading it once.
    For Each measure In context.FilteredMeasuredValues.ReagentValues("Bminus")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     filteredRunResults.Reagents.Bminus(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  If context.FilteredMeasuredValues.ReagentValues.ContainsKey("K3") = True Then
   If context.FilteredMeasuredValues.ReagentValues("K3") Is Nothing = False AndAlso context.FilteredMeasuredValues.ReagentValues("K3").Count > 0 Then
    ' After the filtered K3 block, each reagent array in the three RunResultsData objects has
    ' either been rebuilt from its own set's list or left as created. That choice is made
    ' separately for each set and each group.
    ReDim filteredRunResults.Reagents.K3(context.FilteredMeasuredValues.ReagentValues("K3").Count - 1)


    Dim measureIndex = 0
    For Each measure In context.FilteredMeasuredValues.ReagentValues("K3")
     Dim points As New Dictionary(Of String, Calculator.PointData)
     If measure.Points.ContainsKey("Mix1") Then
      'mix
      Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
      If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
       End If


       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
       channelDatas.Add("Green", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
       End If

       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
       channelDatas.Add("Yellow", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
       End If
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
       channelDatas.Add("Orange", channelData)
      End If
      If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
       Dim channelData As New Calculator.ChannelData
       If context.ChannelsInfo.ContainsKey("Mix1") = True Then
        If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
       End If
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
       If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
       channelDatas.Add("Red", channelData)
      End If

      'point
      Dim pointData As New Calculator.PointData(channelDatas)
      pointData.MixName = "Mix1"
      points.Add("Mix1", pointData)
     End If
     'measure
     filteredRunResults.Reagents.K3(measureIndex) = New Calculator.MeasureData(points)
     measureIndex += 1
    Next
   End If
  End If

  ' The same rule applies to the filtered set: its array length comes from FilteredMeasuredValues
  ' alone. It is not compared with the other two sets.
  ReDim filteredRunResults.Samples(context.FilteredMeasuredValues.Samples.Count - 1)
  ' Example: 5 source samples, 5 processed and 3 filtered give arrays of 5, 5 and 3 slots.
  ' Filtered index 2 is then the third filtered sample, which need not be the sample at source
  ' index 2.
  Dim filteredSampleIndex = 0
  ' Samples without Mix1 still get an entry, so the filtered array has one slot per filtered
  ' input sample.
  For Each measure In context.FilteredMeasuredValues.Samples
   Dim points As New Dictionary(Of String, Calculator.PointData)
   If measure.Points.ContainsKey("Mix1") Then
    'mix
    Dim channelDatas As New Dictionary(Of String, Calculator.ChannelData)
    If measure.Points("Mix1").Channels.ContainsKey("Green") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Green") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Green")
     End If


     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Green").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Green").Values("FluorescenceValues"), Double())
     channelDatas.Add("Green", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Yellow") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Yellow") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Yellow")
     End If

     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Yellow").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues"), Double())
     channelDatas.Add("Yellow", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Orange") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Orange") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Orange")
     End If
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Orange").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues"), Double())
     channelDatas.Add("Orange", channelData)
    End If
    If measure.Points("Mix1").Channels.ContainsKey("Red") = True Then
     Dim channelData As New Calculator.ChannelData
     If context.ChannelsInfo.ContainsKey("Mix1") = True Then
      If context.ChannelsInfo("Mix1").ContainsKey("Red") = True Then channelData.Info = context.ChannelsInfo("Mix1")("Red")
     End If
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("Ct") = True Then channelData.Ct = CType(measure.Points("Mix1").Channels("Red").Values("Ct"), Double)
     If measure.Points("Mix1").Channels("Red").Values.ContainsKey("FluorescenceValues") = True Then channelData.FluorescenceValues = CType(measure.Points("Mix1").Channels("Red").Values("FluorescenceValues"), Double())
     channelDatas.Add("Red", channelData)
    End If

    'point
    Dim pointData As New Calculator.PointData(channelDatas)
    pointData.MixName = "Mix1"
    points.Add("Mix1", pointData)
   End If
   'measure
   filteredRunResults.Samples(filteredSampleIndex) = New Calculator.SampleMeasureData(points)
   ' The filtered set carries Age and Sex as well, so ExecuteCalculate receives these values three
   ' times, once per set, each from that set's own input record.
   filteredRunResults.Samples(filteredSampleIndex).Age = measure.Age
   filteredRunResults.Samples(filteredSampleIndex).Sex = measure.Sex
   ' Any biomaterial text other than the three names leaves the default, as in the other two
   ' sets.
   If measure.Biomaterial = "Swab" Then
    filteredRunResults.Samples(filteredSampleIndex).Biomaterial = E_Biomaterials.Swab
   ElseIf measure.Biomaterial = "Smear" Then
    filteredRunResults.Samples(filteredSampleIndex).Biomaterial = E_Biomaterials.Smear
   ElseIf measure.Biomaterial = "NotDetermined" Then
    filteredRunResults.Samples(filteredSampleIndex).Biomaterial = E_Biomaterials.NotDetermined
   End If
   filteredSampleIndex += 1
  Next

#End Region

  ' The settings and all three views of the run go to ExecuteCalculate together. Everything after
  ' this only copies its answer into the ResultContext shape and computes nothing new.
  Dim res = ExecuteCalculate(serieData, sourceRunResults, processedRunResults, filteredRunResults)

  ' ResultContext is created here, and its ReagentResults, SamplesResults, AdditionalMixResults
  ' and Graphs are used below without New. Its constructor must therefore create all four
  ' collections. Otherwise the first Add on any of them throws NullReferenceException, after the
  ' evaluation has already run.
  Dim resultContext = New ResultContext

  ' The run status and comments are copied unchanged: RunComment1 goes to ErrorMessage1 and
  ' RunComment2 to ErrorMessage2.
  resultContext.RunStatus = res.RunStatus
  ' The two comments are copied whatever RunStatus says, so ErrorMessage1 and ErrorMessage2 can
  ' hold text even for a run that passed. A caller should read RunStatus before treating either
  ' message as an error.
  resultContext.ErrorMessage1 = res.RunComment1
  resultContext.ErrorMessage2 = res.RunComment2

  ' A reagent key appears in ReagentResults only when the evaluation returned an array for it. An
  ' empty array still adds the key, with an empty list.
  If Not res.Reagents.K1 Is Nothing Then
   ' ReagentResults uses the same group names as the input side (K1, K2, Kminus, Bminus and K3),
   ' so a caller can find a group's results under the key it used for that group's measures. Each
   ' key is added at most once in this method.
   Dim measureResultsList As New List(Of CalculationLib.EndResult)
   ' The list is stored in ReagentResults before it is filled. List is a reference type, so the
   ' entries added in the loop are visible through ReagentResults.
   resultContext.ReagentResults.Add("K1", measureResultsList)

   ' Inside the outer test this condition is always true, so the loop runs whenever the K1 key was
   ' added. The list stays empty only when res.Reagents.K1 has no elements.
   If Not res.Reagents.K1 Is Nothing Then
    ' No element of res.Reagents.K1 may be Nothing. Its members are read without a guard, starting
    ' with Res9, so a Nothing element throws NullReferenceException.
    For Each measureRes In res.Reagents.K1
     ' measureResult is a new EndResult for each entry, so the ContainsKey tests below find a key
     ' only if EndResult's constructor puts one there. For an EndResult that starts with empty
     ' dictionaries, every test takes the Add branch.
     Dim measureResult As New CalculationLib.EndResult
     ' Results keep the order of res.Reagents.K1, one EndResult per entry. Any position-based
     ' pairing with the input relies on the evaluation keeping that order.
     measureResultsList.Add(measureResult)

     'testResult
     If Not measureRes.Res9 Is Nothing Then
      ' Res9, Res7, Res56 and ResSum are stored only when the evaluation set them. A key missing
      ' from TestResults therefore means "no value", and readers must not assume all four keys
      ' are present. The ContainsKey branch overwrites an existing key instead of adding it
      ' twice.
      If measureResult.TestResults.ContainsKey("Res9") = True Then
       measureResult.TestResults("Res9") = measureRes.Res9
      Else
       ' Res9 is stored as the object the evaluation returned, with no conversion in this method,
       ' so TestResults holds whatever type ExecuteCalculate used for it.
       measureResult.TestResults.Add("Res9", measureRes.Res9)
      End If
     End If
     ' Res9, Res7, Res56 and ResSum are tested separately. For example, a result in which only
     ' ResSum is set gives TestResults a single ResSum key, plus ResClinicalSignificance if that
     ' is set as well.
     If Not measureRes.Res7 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res7") = True Then
       measureResult.TestResults("Res7") = measureRes.Res7
      Else
       measureResult.TestResults.Add("Res7", measureRes.Res7)
      End If
     End If
     If Not measureRes.Res56 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res56") = True Then
       measureResult.TestResults("Res56") = measureRes.Res56
      Else
       measureResult.TestResults.Add("Res56", measureRes.Res56)
      End If
     End If
     If Not measureRes.ResSum Is Nothing Then
      If measureResult.TestResults.ContainsKey("ResSum") = True Then
       measureResult.TestResults("ResSum") = measureRes.ResSum
      Else
       measureResult.TestResults.Add("ResSum", measureRes.ResSum)
      End If
     End If
     ' When ResClinicalSignificance is Nothing, TestResults gets no ResClinicalSignificance key at
     ' all, rather than an entry with an empty Result. A caller must test for the key before
     ' reading Result.
     If Not measureRes.ResClinicalSignificance Is Nothing Then
      ' A new EnumTestResult is created on every pass, even when the branch below replaces it with
      ' an existing entry. In that case the new object is dropped, and only the fetched entry is
      ' filled.
      Dim EnumRes As New CalculationLib.EnumTestResult
      If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
       ' If an entry already exists it is reused and the fields below are written onto it.
       ' Otherwise the new object is stored first and filled afterwards. Both paths rely on
       ' EnumTestResult being a class. With a value type the dictionary would hold a copy, and
       ' the stored entry would keep empty fields.
       EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
      Else
       measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
      End If
      EnumRes.ErrorMessage1 = measureRes.ResClinicalSignificance.ErrorMessage1
      EnumRes.ErrorMessage2 = measureRes.ResClinicalSignificance.ErrorMessage2
      EnumRes.IsError = measureRes.ResClinicalSignificance.IsError
      ' Each enum member is written as text. A Result outside these six members leaves
      ' EnumRes.Result as EnumTestResult starts it. The text is what the caller receives,
      ' including the spelling Hightened. Renaming the enum member does not change it; editing
      ' the string does.
      If measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
       ' Example: a Result equal to Significant sets the text Significant, and the chain stops
       ' there. For any value that matches, exactly one of the six branches assigns. The
       ' comparisons are made by enum value, not by member name.
       EnumRes.Result = "Negative"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
       EnumRes.Result = "LittleSignificant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
       EnumRes.Result = "Significant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
       EnumRes.Result = "Hightened"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
       EnumRes.Result = "Invalid"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
       ' None is mapped to the text None like any other member, so when the evaluation reports
       ' that value, the caller sees the string None rather than Nothing.
       EnumRes.Result = "None"
      End If
     End If

     'AdditionalEndResults

     If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
      ' Unlike the test results above, PhilogeneticGroup, CellsCount and Quality_HPV_HR are
      ' always stored, even when the value is Nothing. These three keys are therefore present on
      ' every reagent and sample result. measureRes.AdditionalResults itself must not be Nothing,
      ' or this line throws.
      measureResult.AdditionalResults("PhilogeneticGroup") = measureRes.AdditionalResults.PhilogeneticGroup
     Else
      measureResult.AdditionalResults.Add("PhilogeneticGroup", measureRes.AdditionalResults.PhilogeneticGroup)
     End If
     If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
      ' CellsCount is copied as the evaluation returned it. This method does not compare it with
      ' MinCellsCountM or MinCellsCountF from the settings, so the value passes through unchanged.
      measureResult.AdditionalResults("CellsCount") = measureRes.AdditionalResults.CellsCount
     Else
      measureResult.AdditionalResults.Add("CellsCount", measureRes.AdditionalResults.CellsCount)
     End If
     If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
      ' The key text Quality_HPV_HR is fixed in this method. A caller reading the additional
      ' results depends on this exact string, including its underscores and capitals.
      measureResult.AdditionalResults("Quality_HPV_HR") = measureRes.AdditionalResults.Quality_HPV_HR
     Else
      measureResult.AdditionalResults.Add("Quality_HPV_HR", measureRes.AdditionalResults.Quality_HPV_HR)
     End If


     ' Mix1 always receives all four channels, each with a Ct entry, whatever channels the input
     ' measure had. A channel absent from the input still carries whatever the evaluation left in
     ' its Ct. Mixes.Mix1.Channels and each of its four channel objects must exist.
     Dim endResultMix As New CalculationLib.AdditionalResultForMix
     ' The mix is stored before its channels are added. The channels still appear in the stored
     ' entry, because ChannelResults is a collection object reached through endResultMix, and the
     ' stored entry refers to that same collection.
     measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
     Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
     ' Green is added before its Ct is written, as the mix was. The Ct set below goes into the
     ' Results collection of the object that is already stored under Green.
     endResultMix.ChannelResults.Add("Green", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
     End If
     ' Each channel gets a new AdditionalResultForChannel. Without the New, all four channel keys
     ' would share one Results dictionary, and each later channel would overwrite the Ct of the
     ' one before.
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Yellow", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Orange", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Red", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
     End If
    Next
   End If
  End If
  ' K2 results are mapped exactly like K1. A change to the K1 mapping must be repeated here and
  ' in the Kminus, Bminus, K3 and sample blocks.
  If Not res.Reagents.K2 Is Nothing Then
   Dim measureResultsList As New List(Of CalculationLib.EndResult)
   ' The K2 list is registered under its key before any entry is added. If the loop throws, the
   ' partly filled list sits in a ResultContext that Calculate never returns, so a caller never
   ' receives a partial K2 list.
   resultContext.ReagentResults.Add("K2", measureResultsList)

   If Not res.Reagents.K2 Is Nothing Then
    ' Example: res.Reagents.K2 with two entries gives a K2 list of two EndResults, index 0 for the
    ' first entry and index 1 for the second, however many K2 measures the input held.
    For Each measureRes In res.Reagents.K2
     Dim measureResult As New CalculationLib.EndResult
     measureResultsList.Add(measureResult)

     'testResult
     If Not measureRes.Res9 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res9") = True Then
       measureResult.TestResults("Res9") = measureRes.Res9
      Else
       measureResult.TestResults.Add("Res9", measureRes.Res9)
      End If
     End If
     If Not measureRes.Res7 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res7") = True Then
       measureResult.TestResults("Res7") = measureRes.Res7
      Else
       measureResult.TestResults.Add("Res7", measureRes.Res7)
      End If
     End If
     If Not measureRes.Res56 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res56") = True Then
       measureResult.TestResults("Res56") = measureRes.Res56
      Else
       measureResult.TestResults.Add("Res56", measureRes.Res56)
      End If
     End If
     If Not measureRes.ResSum Is Nothing Then
      If measureResult.TestResults.ContainsKey("ResSum") = True Then
       measureResult.TestResults("ResSum") = measureRes.ResSum
      Else
       measureResult.TestResults.Add("ResSum", measureRes.ResSum)
      End If
     End If
     If Not measureRes.ResClinicalSignificance Is Nothing Then
      Dim EnumRes As New CalculationLib.EnumTestResult
      If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
       ' As for K1: fields are written after the entry is stored or fetched. The stored result
       ' gets them only because EnumTestResult instances are shared by reference.
       EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
      Else
       measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
      End If
      EnumRes.ErrorMessage1 = measureRes.ResClinicalSignificance.ErrorMessage1
      EnumRes.ErrorMessage2 = measureRes.ResClinicalSignificance.ErrorMessage2
      EnumRes.IsError = measureRes.ResClinicalSignificance.IsError
      If measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
       EnumRes.Result = "Negative"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
       EnumRes.Result = "LittleSignificant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
       EnumRes.Result = "Significant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
       EnumRes.Result = "Hightened"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
       EnumRes.Result = "Invalid"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
       EnumRes.Result = "None"
      End If
     End If

     'AdditionalEndResults

     If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
      measureResult.AdditionalResults("PhilogeneticGroup") = measureRes.AdditionalResults.PhilogeneticGroup
     Else
      measureResult.AdditionalResults.Add("PhilogeneticGroup", measureRes.AdditionalResults.PhilogeneticGroup)
     End If
     If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
      measureResult.AdditionalResults("CellsCount") = measureRes.AdditionalResults.CellsCount
     Else
      measureResult.AdditionalResults.Add("CellsCount", measureRes.AdditionalResults.CellsCount)
     End If
     If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
      measureResult.AdditionalResults("Quality_HPV_HR") = measureRes.AdditionalResults.Quality_HPV_HR
     Else
      measureResult.AdditionalResults.Add("Quality_HPV_HR", measureRes.AdditionalResults.Quality_HPV_HR)
     End If


     Dim endResultMix As New CalculationLib.AdditionalResultForMix
     measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
     Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Green", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Yellow", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Orange", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Red", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
     End If
    Next
   End If
  End If
  ' Kminus results follow the same mapping. They appear under the key Kminus only when the
  ' evaluation returned an array.
  If Not res.Reagents.Kminus Is Nothing Then
   Dim measureResultsList As New List(Of CalculationLib.EndResult)
   ' Kminus results go under the key Kminus, the same text used to read the input group, so a
   ' caller can match an input group to its output list by that key.
   resultContext.ReagentResults.Add("Kminus", measureResultsList)

   If Not res.Reagents.Kminus Is Nothing Then
    For Each measureRes In res.Reagents.Kminus
     Dim measureResult As New CalculationLib.EndResult
     measureResultsList.Add(measureResult)

     'testResult
     If Not measureRes.Res9 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res9") = True Then
       measureResult.TestResults("Res9") = measureRes.Res9
      Else
       measureResult.TestResults.Add("Res9", measureRes.Res9)
      End If
     End If
     If Not measureRes.Res7 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res7") = True Then
       measureResult.TestResults("Res7") = measureRes.Res7
      Else
       measureResult.TestResults.Add("Res7", measureRes.Res7)
      End If
     End If
     If Not measureRes.Res56 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res56") = True Then
       measureResult.TestResults("Res56") = measureRes.Res56
      Else
       measureResult.TestResults.Add("Res56", measureRes.Res56)
      End If
     End If
     If Not measureRes.ResSum Is Nothing Then
      If measureResult.TestResults.ContainsKey("ResSum") = True Then
       measureResult.TestResults("ResSum") = measureRes.ResSum
      Else
       measureResult.TestResults.Add("ResSum", measureRes.ResSum)
      End If
     End If
     If Not measureRes.ResClinicalSignificance Is Nothing Then
      Dim EnumRes As New CalculationLib.EnumTestResult
      If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
       ' Same order as for K1 and K2. The entry must be a reference type for the assignments
       ' below to reach the stored result.
       EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
      Else
       measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
      End If
      EnumRes.ErrorMessage1 = measureRes.ResClinicalSignificance.ErrorMessage1
      EnumRes.ErrorMessage2 = measureRes.ResClinicalSignificance.ErrorMessage2
      EnumRes.IsError = measureRes.ResClinicalSignificance.IsError
      If measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
       EnumRes.Result = "Negative"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
       EnumRes.Result = "LittleSignificant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
       EnumRes.Result = "Significant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
       EnumRes.Result = "Hightened"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
       EnumRes.Result = "Invalid"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
       EnumRes.Result = "None"
      End If
     End If

     'AdditionalEndResults

     If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
      measureResult.AdditionalResults("PhilogeneticGroup") = measureRes.AdditionalResults.PhilogeneticGroup
     Else
      measureResult.AdditionalResults.Add("PhilogeneticGroup", measureRes.AdditionalResults.PhilogeneticGroup)
     End If
     If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
      measureResult.AdditionalResults("CellsCount") = measureRes.AdditionalResults.CellsCount
     Else
      measureResult.AdditionalResults.Add("CellsCount", measureRes.AdditionalResults.CellsCount)
     End If
     If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
      measureResult.AdditionalResults("Quality_HPV_HR") = measureRes.AdditionalResults.Quality_HPV_HR
     Else
      measureResult.AdditionalResults.Add("Quality_HPV_HR", measureRes.AdditionalResults.Quality_HPV_HR)
     End If


     Dim endResultMix As New CalculationLib.AdditionalResultForMix
     measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
     Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Green", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Yellow", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Orange", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Red", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
     End If
    Next
   End If
  End If
  ' Bminus results follow the same mapping and the same presence rule.
  If Not res.Reagents.Bminus Is Nothing Then
   Dim measureResultsList As New List(Of CalculationLib.EndResult)
   resultContext.ReagentResults.Add("Bminus", measureResultsList)

   If Not res.Reagents.Bminus Is Nothing Then
    ' For Bminus, as for the other groups, the number of results follows res.Reagents.Bminus, not
    ' the input list. If the evaluation returns three entries for four input measures, the caller
    ' gets three EndResults.
    For Each measureRes In res.Reagents.Bminus
     Dim measureResult As New CalculationLib.EndResult
     measureResultsList.Add(measureResult)

     'testResult
     If Not measureRes.Res9 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res9") = True Then
       measureResult.TestResults("Res9") = measureRes.Res9
      Else
       measureResult.TestResults.Add("Res9", measureRes.Res9)
      End If
     End If
     If Not measureRes.Res7 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res7") = True Then
       measureResult.TestResults("Res7") = measureRes.Res7
      Else
       measureResult.TestResults.Add("Res7", measureRes.Res7)
      End If
     End If
     If Not measureRes.Res56 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res56") = True Then
       measureResult.TestResults("Res56") = measureRes.Res56
      Else
       measureResult.TestResults.Add("Res56", measureRes.Res56)
      End If
     End If
     If Not measureRes.ResSum Is Nothing Then
      If measureResult.TestResults.ContainsKey("ResSum") = True Then
       measureResult.TestResults("ResSum") = measureRes.ResSum
      Else
       measureResult.TestResults.Add("ResSum", measureRes.ResSum)
      End If
     End If
     If Not measureRes.ResClinicalSignificance Is Nothing Then
      Dim EnumRes As New CalculationLib.EnumTestResult
      If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
       ' The same stored-then-filled order applies to Bminus results.
       EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
      Else
       measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
      End If
      EnumRes.ErrorMessage1 = measureRes.ResClinicalSignificance.ErrorMessage1
      EnumRes.ErrorMessage2 = measureRes.ResClinicalSignificance.ErrorMessage2
      EnumRes.IsError = measureRes.ResClinicalSignificance.IsError
      If measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
       EnumRes.Result = "Negative"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
       EnumRes.Result = "LittleSignificant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
       EnumRes.Result = "Significant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
       EnumRes.Result = "Hightened"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
       EnumRes.Result = "Invalid"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
       EnumRes.Result = "None"
      End If
     End If

     'AdditionalEndResults

     If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
      measureResult.AdditionalResults("PhilogeneticGroup") = measureRes.AdditionalResults.PhilogeneticGroup
     Else
      measureResult.AdditionalResults.Add("PhilogeneticGroup", measureRes.AdditionalResults.PhilogeneticGroup)
     End If
     If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
      measureResult.AdditionalResults("CellsCount") = measureRes.AdditionalResults.CellsCount
     Else
      measureResult.AdditionalResults.Add("CellsCount", measureRes.AdditionalResults.CellsCount)
     End If
     If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
      measureResult.AdditionalResults("Quality_HPV_HR") = measureRes.AdditionalResults.Quality_HPV_HR
     Else
      measureResult.AdditionalResults.Add("Quality_HPV_HR", measureRes.AdditionalResults.Quality_HPV_HR)
     End If


     Dim endResultMix As New CalculationLib.AdditionalResultForMix
     measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
     Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Green", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Yellow", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Orange", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Red", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
     End If
    Next
   End If
  End If
  ' K3 results follow the same mapping and the same presence rule.
  If Not res.Reagents.K3 Is Nothing Then
   Dim measureResultsList As New List(Of CalculationLib.EndResult)
   resultContext.ReagentResults.Add("K3", measureResultsList)

   If Not res.Reagents.K3 Is Nothing Then
    ' K3 is the last reagent group mapped. After it, this method has added at most five keys to
    ' ReagentResults, one for each of K1, K2, Kminus, Bminus and K3 whose result array is not
    ' Nothing.
    For Each measureRes In res.Reagents.K3
     Dim measureResult As New CalculationLib.EndResult
     measureResultsList.Add(measureResult)

     'testResult
     If Not measureRes.Res9 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res9") = True Then
       measureResult.TestResults("Res9") = measureRes.Res9
      Else
       measureResult.TestResults.Add("Res9", measureRes.Res9)
      End If
     End If
     If Not measureRes.Res7 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res7") = True Then
       measureResult.TestResults("Res7") = measureRes.Res7
      Else
       measureResult.TestResults.Add("Res7", measureRes.Res7)
      End If
     End If
     If Not measureRes.Res56 Is Nothing Then
      If measureResult.TestResults.ContainsKey("Res56") = True Then
       measureResult.TestResults("Res56") = measureRes.Res56
      Else
       measureResult.TestResults.Add("Res56", measureRes.Res56)
      End If
     End If
     If Not measureRes.ResSum Is Nothing Then
      If measureResult.TestResults.ContainsKey("ResSum") = True Then
       measureResult.TestResults("ResSum") = measureRes.ResSum
      Else
       measureResult.TestResults.Add("ResSum", measureRes.ResSum)
      End If
     End If
     If Not measureRes.ResClinicalSignificance Is Nothing Then
      Dim EnumRes As New CalculationLib.EnumTestResult
      If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
       ' The same stored-then-filled order applies to K3 results.
       EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
      Else
       measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
      End If
      EnumRes.ErrorMessage1 = measureRes.ResClinicalSignificance.ErrorMessage1
      EnumRes.ErrorMessage2 = measureRes.ResClinicalSignificance.ErrorMessage2
      EnumRes.IsError = measureRes.ResClinicalSignificance.IsError
      If measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
       EnumRes.Result = "Negative"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
       EnumRes.Result = "LittleSignificant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
       EnumRes.Result = "Significant"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
       EnumRes.Result = "Hightened"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
       EnumRes.Result = "Invalid"
      ElseIf measureRes.ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
       EnumRes.Result = "None"
      End If
     End If

     'AdditionalEndResults

     If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
      measureResult.AdditionalResults("PhilogeneticGroup") = measureRes.AdditionalResults.PhilogeneticGroup
     Else
      measureResult.AdditionalResults.Add("PhilogeneticGroup", measureRes.AdditionalResults.PhilogeneticGroup)
     End If
     If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
      measureResult.AdditionalResults("CellsCount") = measureRes.AdditionalResults.CellsCount
     Else
      measureResult.AdditionalResults.Add("CellsCount", measureRes.AdditionalResults.CellsCount)
     End If
     If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
      measureResult.AdditionalResults("Quality_HPV_HR") = measureRes.AdditionalResults.Quality_HPV_HR
     Else
      measureResult.AdditionalResults.Add("Quality_HPV_HR", measureRes.AdditionalResults.Quality_HPV_HR)
     End If


     Dim endResultMix As New CalculationLib.AdditionalResultForMix
     measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
     Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Green", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Yellow", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Orange", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
     End If
     endresultChannel = New CalculationLib.AdditionalResultForChannel
     endResultMix.ChannelResults.Add("Red", endresultChannel)
     If endresultChannel.Results.ContainsKey("Ct") Then
      endresultChannel.Results("Ct") = measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct
     Else
      endresultChannel.Results.Add("Ct", measureRes.AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
     End If
    Next
   End If
  End If

  ' Samples are walked by index rather than For Each, but the effect is the same: one result per
  ' entry, in array order.
  If Not res.Samples Is Nothing Then
   ' For i = 0 To Length - 1 with a Length of 3 visits 0, 1 and 2. With a Length of 0 the range 0
   ' To -1 is empty and the body never runs, so SamplesResults stays as ResultContext created it.
   For i = 0 To res.Samples.Length - 1
    ' SamplesResults gets one EndResult per res.Samples entry, in array order. An empty array
    ' adds none. Each res.Samples(i) must not be Nothing.
    Dim measureResult As New CalculationLib.EndResult
    ' Add takes no key here, so a caller finds a sample result only by its position in
    ' SamplesResults. Position i holds the result for res.Samples(i), whichever input sample that
    ' entry came from.
    resultContext.SamplesResults.Add(measureResult)

    'testResult
    If Not res.Samples(i).Res9 Is Nothing Then
     If measureResult.TestResults.ContainsKey("Res9") = True Then
      measureResult.TestResults("Res9") = res.Samples(i).Res9
     Else
      measureResult.TestResults.Add("Res9", res.Samples(i).Res9)
     End If
    End If
    If Not res.Samples(i).Res7 Is Nothing Then
     If measureResult.TestResults.ContainsKey("Res7") = True Then
      measureResult.TestResults("Res7") = res.Samples(i).Res7
     Else
      measureResult.TestResults.Add("Res7", res.Samples(i).Res7)
     End If
    End If
    If Not res.Samples(i).Res56 Is Nothing Then
     If measureResult.TestResults.ContainsKey("Res56") = True Then
      measureResult.TestResults("Res56") = res.Samples(i).Res56
     Else
      measureResult.TestResults.Add("Res56", res.Samples(i).Res56)
     End If
    End If
    If Not res.Samples(i).ResSum Is Nothing Then
     If measureResult.TestResults.ContainsKey("ResSum") = True Then
      measureResult.TestResults("ResSum") = res.Samples(i).ResSum
     Else
      measureResult.TestResults.Add("ResSum", res.Samples(i).ResSum)
     End If
    End If
    ' res.Samples(i) is indexed again for every field rather than held in a local. Nothing in this
    ' loop changes res.Samples, so every read sees the same element.
    If Not res.Samples(i).ResClinicalSignificance Is Nothing Then
     Dim EnumRes As New CalculationLib.EnumTestResult
     If measureResult.TestResults.ContainsKey("ResClinicalSignificance") = True Then
      ' For samples too, the fields are assigned after the entry sits in TestResults. This works
      ' only while EnumTestResult is a class.
      EnumRes = CType(measureResult.TestResults("ResClinicalSignificance"), CalculationLib.EnumTestResult)
     Else
      measureResult.TestResults.Add("ResClinicalSignificance", EnumRes)
     End If
     EnumRes.ErrorMessage1 = res.Samples(i).ResClinicalSignificance.ErrorMessage1
     ' Both error messages and IsError are copied as given. No flag is derived here from the
     ' Result value.
     EnumRes.ErrorMessage2 = res.Samples(i).ResClinicalSignificance.ErrorMessage2
     EnumRes.IsError = res.Samples(i).ResClinicalSignificance.IsError
     ' A sample whose Result is Negative gets the text Negative in
     ' TestResults("ResClinicalSignificance").Result. Samples map the same six members to the same
     ' six texts as the reagent groups, so one list of texts serves both.
     If res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Negative Then
      EnumRes.Result = "Negative"
     ElseIf res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.LittleSignificant Then
      EnumRes.Result = "LittleSignificant"
     ElseIf res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Significant Then
      EnumRes.Result = "Significant"
     ElseIf res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Hightened Then
      EnumRes.Result = "Hightened"
     ElseIf res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.Invalid Then
      EnumRes.Result = "Invalid"
     ElseIf res.Samples(i).ResClinicalSignificance.Result = Calculator.ResClinicalSignificanceAvailableValues.None Then
      EnumRes.Result = "None"
     End If
    End If

    'AdditionalEndResults

    If measureResult.AdditionalResults.ContainsKey("PhilogeneticGroup") Then
     measureResult.AdditionalResults("PhilogeneticGroup") = res.Samples(i).AdditionalResults.PhilogeneticGroup
    Else
     measureResult.AdditionalResults.Add("PhilogeneticGroup", res.Samples(i).AdditionalResults.PhilogeneticGroup)
    End If
    If measureResult.AdditionalResults.ContainsKey("CellsCount") Then
     measureResult.AdditionalResults("CellsCount") = res.Samples(i).AdditionalResults.CellsCount
    Else
     measureResult.AdditionalResults.Add("CellsCount", res.Samples(i).AdditionalResults.CellsCount)
    End If
    If measureResult.AdditionalResults.ContainsKey("Quality_HPV_HR") Then
     measureResult.AdditionalResults("Quality_HPV_HR") = res.Samples(i).AdditionalResults.Quality_HPV_HR
    Else
     measureResult.AdditionalResults.Add("Quality_HPV_HR", res.Samples(i).AdditionalResults.Quality_HPV_HR)
    End If


    Dim endResultMix As New CalculationLib.AdditionalResultForMix
    measureResult.AdditionalMixResults.Add("Mix1", endResultMix)
    Dim endresultChannel As New CalculationLib.AdditionalResultForChannel
    endResultMix.ChannelResults.Add("Green", endresultChannel)
    If endresultChannel.Results.ContainsKey("Ct") Then
     endresultChannel.Results("Ct") = res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct
    Else
     endresultChannel.Results.Add("Ct", res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
    End If
    endresultChannel = New CalculationLib.AdditionalResultForChannel
    endResultMix.ChannelResults.Add("Yellow", endresultChannel)
    If endresultChannel.Results.ContainsKey("Ct") Then
     endresultChannel.Results("Ct") = res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
    Else
     endresultChannel.Results.Add("Ct", res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
    End If
    endresultChannel = New CalculationLib.AdditionalResultForChannel
    endResultMix.ChannelResults.Add("Orange", endresultChannel)
    If endresultChannel.Results.ContainsKey("Ct") Then
     endresultChannel.Results("Ct") = res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
    Else
     endresultChannel.Results.Add("Ct", res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
    End If
    endresultChannel = New CalculationLib.AdditionalResultForChannel
    endResultMix.ChannelResults.Add("Red", endresultChannel)
    If endresultChannel.Results.ContainsKey("Ct") Then
     endresultChannel.Results("Ct") = res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Red.Ct
    Else
     endresultChannel.Results.Add("Ct", res.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Red.Ct)
    End If
   Next
  End If


  ' Run-level values go into the ResultContext's own AdditionalMixResults, apart from the
  ' per-sample ones. B, K and Corrcoef are written for all four channels with no Nothing checks.
  ' res.AdditionalResults.Mixes.Mix1 and each channel object must therefore exist.
  Dim runMix = New CalculationLib.AdditionalResultForMix
  ' The run-level results use Mix1 only, matching the single mix read from the input.
  resultContext.AdditionalMixResults.Add("Mix1", runMix)
  ' The Green run channel gets three keys, added in the order B, K, Corrcoef. Each value comes
  ' from res.AdditionalResults and not from any single sample, so the value applies to the whole
  ' run.
  Dim runChannel As New CalculationLib.AdditionalResultForChannel
  runMix.ChannelResults.Add("Green", runChannel)
  If runChannel.Results.ContainsKey("B") Then
   runChannel.Results("B") = res.AdditionalResults.Mixes.Mix1.Channels.Green.B
  Else
   runChannel.Results.Add("B", res.AdditionalResults.Mixes.Mix1.Channels.Green.B)
  End If
  If runChannel.Results.ContainsKey("K") Then
   runChannel.Results("K") = res.AdditionalResults.Mixes.Mix1.Channels.Green.K
  Else
   runChannel.Results.Add("K", res.AdditionalResults.Mixes.Mix1.Channels.Green.K)
  End If
  ' Corrcoef is stored beside B and K without any comparison against the CorrCoefMin setting in
  ' this method. The number passes to the caller exactly as ExecuteCalculate returned it.
  If runChannel.Results.ContainsKey("Corrcoef") Then
   runChannel.Results("Corrcoef") = res.AdditionalResults.Mixes.Mix1.Channels.Green.Corrcoef
  Else
   runChannel.Results.Add("Corrcoef", res.AdditionalResults.Mixes.Mix1.Channels.Green.Corrcoef)
  End If

  ' A new channel object is needed again here. Otherwise Yellow would share Green's Results
  ' dictionary and overwrite its B, K and Corrcoef.
  runChannel = New CalculationLib.AdditionalResultForChannel
  runMix.ChannelResults.Add("Yellow", runChannel)
  If runChannel.Results.ContainsKey("B") Then
   runChannel.Results("B") = res.AdditionalResults.Mixes.Mix1.Channels.Yellow.B
  Else
   runChannel.Results.Add("B", res.AdditionalResults.Mixes.Mix1.Channels.Yellow.B)
  End If
  If runChannel.Results.ContainsKey("K") Then
   runChannel.Results("K") = res.AdditionalResults.Mixes.Mix1.Channels.Yellow.K
  Else
   runChannel.Results.Add("K", res.AdditionalResults.Mixes.Mix1.Channels.Yellow.K)
  End If
  If runChannel.Results.ContainsKey("Corrcoef") Then
   runChannel.Results("Corrcoef") = res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Corrcoef
  Else
   runChannel.Results.Add("Corrcoef", res.AdditionalResults.Mixes.Mix1.Channels.Yellow.Corrcoef)
  End If

  ' A fresh object keeps Orange's values apart from Yellow's.
  runChannel = New CalculationLib.AdditionalResultForChannel
  runMix.ChannelResults.Add("Orange", runChannel)
  If runChannel.Results.ContainsKey("B") Then
   runChannel.Results("B") = res.AdditionalResults.Mixes.Mix1.Channels.Orange.B
  Else
   runChannel.Results.Add("B", res.AdditionalResults.Mixes.Mix1.Channels.Orange.B)
  End If
  If runChannel.Results.ContainsKey("K") Then
   runChannel.Results("K") = res.AdditionalResults.Mixes.Mix1.Channels.Orange.K
  Else
   runChannel.Results.Add("K", res.AdditionalResults.Mixes.Mix1.Channels.Orange.K)
  End If
  If runChannel.Results.ContainsKey("Corrcoef") Then
   runChannel.Results("Corrcoef") = res.AdditionalResults.Mixes.Mix1.Channels.Orange.Corrcoef
  Else
   runChannel.Results.Add("Corrcoef", res.AdditionalResults.Mixes.Mix1.Channels.Orange.Corrcoef)
  End If


  ' A fresh object keeps Red's values apart from Orange's.
  runChannel = New CalculationLib.AdditionalResultForChannel
  ' Red is the last run channel. Once its three keys are added, runMix holds four channel entries
  ' with three keys each, twelve run-level values in all.
  runMix.ChannelResults.Add("Red", runChannel)
  If runChannel.Results.ContainsKey("B") Then
   runChannel.Results("B") = res.AdditionalResults.Mixes.Mix1.Channels.Red.B
  Else
   runChannel.Results.Add("B", res.AdditionalResults.Mixes.Mix1.Channels.Red.B)
  End If
  If runChannel.Results.ContainsKey("K") Then
   runChannel.Results("K") = res.AdditionalResults.Mixes.Mix1.Channels.Red.K
  Else
   runChannel.Results.Add("K", res.AdditionalResults.Mixes.Mix1.Channels.Red.K)
  End If
  If runChannel.Results.ContainsKey("Corrcoef") Then
   runChannel.Results("Corrcoef") = res.AdditionalResults.Mixes.Mix1.Channels.Red.Corrcoef
  Else
   runChannel.Results.Add("Corrcoef", res.AdditionalResults.Mixes.Mix1.Channels.Red.Corrcoef)
  End If

  ' Each chart gets its CalibrationLine and CalibrationPoints stored as the evaluation returned
  ' them, Nothing included. res.Graphs and each ChartX object must exist.
  resultContext.Graphs.Add("ChartGreen", New CalculationLib.GraphContext)
  ' The line and points are passed on as the evaluation built them. This method neither copies
  ' nor checks them.
  resultContext.Graphs("ChartGreen").Components.Add("CalibrationLine", res.Graphs.ChartGreen.CalibrationLine)
  resultContext.Graphs("ChartGreen").Components.Add("CalibrationPoints", res.Graphs.ChartGreen.CalibrationPoints)
  ' Each chart is added and then reached again through the Graphs indexer by the same literal
  ' name. The name passed to Add and the name in the two lookups after it must match, or a lookup
  ' either fails or puts components into a different chart.
  resultContext.Graphs.Add("ChartYellow", New CalculationLib.GraphContext)
  ' Yellow adds its points before its line, unlike the other charts. The components are keyed by
  ' name, so this order matters only to code that enumerates Components.
  resultContext.Graphs("ChartYellow").Components.Add("CalibrationPoints", res.Graphs.ChartYellow.CalibrationPoints)
  resultContext.Graphs("ChartYellow").Components.Add("CalibrationLine", res.Graphs.ChartYellow.CalibrationLine)
  resultContext.Graphs.Add("ChartOrange", New CalculationLib.GraphContext)
  resultContext.Graphs("ChartOrange").Components.Add("CalibrationLine", res.Graphs.ChartOrange.CalibrationLine)
  resultContext.Graphs("ChartOrange").Components.Add("CalibrationPoints", res.Graphs.ChartOrange.CalibrationPoints)
  ' The four charts are added in the order Green, Yellow, Orange, Red, and each Graphs.Add
  ' receives its own new GraphContext, so no chart is stored under two keys.
  resultContext.Graphs.Add("ChartRed", New CalculationLib.GraphContext)
  resultContext.Graphs("ChartRed").Components.Add("CalibrationLine", res.Graphs.ChartRed.CalibrationLine)
  resultContext.Graphs("ChartRed").Components.Add("CalibrationPoints", res.Graphs.ChartRed.CalibrationPoints)

  ' By this point the result holds four charts, one run-level Mix1 with four channels, and the
  ' reagent and sample result lists. This method fills nothing further after returning it.
  Return resultContext
 End Function

End Class
