' The start: does the host program's part. Reads a run file into a CalculationContext, hands it
' to the real calculator and writes the ResultContext it returns as JSON.
Module Program

    Sub Main(args As String())
        Dim context = JsonConvert.DeserializeObject(Of CalculationLib.CalculationContext)(IO.File.ReadAllText(args(0)), New ObjectValueConverter)
        Dim calculator As CalculationLib.ICalculator = New Calculator.Calculator
        Console.WriteLine(JsonConvert.SerializeObject(calculator.Calculate(context), Formatting.Indented, New Converters.StringEnumConverter))
    End Sub

    ''' <summary>
    ''' Gives the values of the context's Object dictionaries the types that Calculate casts
    ''' them to: a number as Double, a list as Double(), text as String.
    ''' </summary>
    Private Class ObjectValueConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType Is GetType(Object)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Select Case reader.TokenType
                Case JsonToken.Integer, JsonToken.Float
                    Return Convert.ToDouble(reader.Value)
                Case JsonToken.StartArray
                    Return serializer.Deserialize(Of Double())(reader)
                Case Else
                    Return reader.Value
            End Select
        End Function

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Throw New NotSupportedException()
        End Sub
    End Class

End Module
