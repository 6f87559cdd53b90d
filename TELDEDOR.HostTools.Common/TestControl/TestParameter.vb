Namespace TestControl

    ''' <summary>
    ''' A named value of a test, shown and edited as text. Numbers are kept as Long (a Boolean as
    ''' 1 or 0), a Double apart, an array as Long().
    ''' </summary>
    Public Class TestParameter

        ''' <summary>
        ''' How the value is written and which range it takes.
        ''' </summary>
        Public Enum eDataType
            Bool = 0
            typeUInt8 = 1           ' 0..255
            HEX = 2                 ' hex 0..FFFF
            DT_Short = 3            ' -32768..32767
            [Decimal] = 4           ' 0..4294967295
            Decimal16 = 5           ' 0..65535
            DT_Int = 6              ' Int32
            DT_Double = 7
            NumberList = 8          ' comma list of Long
            Hexadecimal = 9         ' hex 0..FFFFFFFF
            DT_hex8 = 10
            DT_hex16 = 11
            Hex32 = 12
            HexadecimalSigned = 13  ' hex -8000..7FFF
            typeBdAddr = 14         ' 12 hex digits
            Enumeration = 15        ' a name of the enum Type or an entry of the value list
        End Enum

        ' Per type: minimum, maximum, hex digits shown (-1: decimal, 0: hex unpadded).
        Private Shared ReadOnly mRanges As New Dictionary(Of eDataType, Long()) From {
            {eDataType.typeUInt8, {0, Byte.MaxValue, -1}}, {eDataType.HEX, {0, UShort.MaxValue, 4}},
            {eDataType.DT_Short, {Short.MinValue, Short.MaxValue, -1}}, {eDataType.Decimal, {0, UInteger.MaxValue, -1}},
            {eDataType.Decimal16, {0, UShort.MaxValue, -1}}, {eDataType.DT_Int, {Integer.MinValue, Integer.MaxValue, -1}},
            {eDataType.Hexadecimal, {0, UInteger.MaxValue, 0}}, {eDataType.DT_hex8, {0, Byte.MaxValue, 2}},
            {eDataType.DT_hex16, {0, UShort.MaxValue, 4}}, {eDataType.Hex32, {0, UInteger.MaxValue, 8}},
            {eDataType.HexadecimalSigned, {Short.MinValue, Short.MaxValue, 0}}, {eDataType.typeBdAddr, {0, &HFFFFFFFFFFFFL, 12}},
            {eDataType.Enumeration, {Integer.MinValue, Integer.MaxValue, -1}}}

        Private ReadOnly mName As String
        Private ReadOnly mType As eDataType
        Private ReadOnly mChoices As Long()
        Private ReadOnly mChoiceNames As String()
        Private ReadOnly mMemberNames As String()
        Private mValues As Long()
        Private mDouble As Double

        ''' <summary>
        ''' aType defaults to Bool for a Boolean value, NumberList for a Long() value, Enumeration
        ''' when aChoices is given, else Decimal. aChoices is an enum Type (values named by their
        ''' Description, else the member name) or a Long()/Integer() list of allowed values.
        ''' </summary>
        Public Sub New(ByVal aName As String, ByVal aValue As Object, Optional ByVal aType As eDataType? = Nothing, Optional ByVal aChoices As Object = Nothing)
            mName = aName
            If aType.HasValue Then
                mType = aType.Value
            ElseIf TypeOf aValue Is Boolean Then
                mType = eDataType.Bool
            ElseIf TypeOf aValue Is Long() Then
                mType = eDataType.NumberList
            ElseIf aChoices IsNot Nothing Then
                mType = eDataType.Enumeration
            Else
                mType = eDataType.Decimal
            End If

            If TypeOf aChoices Is Type Then
                Dim lFields = DirectCast(aChoices, Type).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                ReDim mChoices(lFields.Length - 1), mChoiceNames(lFields.Length - 1), mMemberNames(lFields.Length - 1)
                For i As Integer = 0 To lFields.Length - 1
                    mChoices(i) = Convert.ToInt64(lFields(i).GetValue(Nothing))
                    mMemberNames(i) = lFields(i).Name
                    Dim lDescription = CType(Attribute.GetCustomAttribute(lFields(i), GetType(ComponentModel.DescriptionAttribute)), ComponentModel.DescriptionAttribute)
                    mChoiceNames(i) = If(lDescription Is Nothing, lFields(i).Name, lDescription.Description)
                Next
            ElseIf aChoices IsNot Nothing Then
                mChoices = (From lChoice In DirectCast(aChoices, Array).Cast(Of Object)() Select Convert.ToInt64(lChoice)).ToArray()
                mChoiceNames = Array.ConvertAll(mChoices, Function(aChoice) aChoice.ToString())
                mMemberNames = mChoiceNames
            End If

            If TypeOf aValue Is Array Then
                mValues = (From lItem In DirectCast(aValue, Array).Cast(Of Object)() Select Convert.ToInt64(lItem)).ToArray()
            ElseIf mType = eDataType.DT_Double Then
                mDouble = Convert.ToDouble(aValue)
            Else
                mValues = {Convert.ToInt64(aValue)}
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Type As eDataType
            Get
                Return mType
            End Get
        End Property

        ''' <summary>The value; a Double rounded, the first element of an array.</summary>
        Public ReadOnly Property Value As Long
            Get
                Return If(mType = eDataType.DT_Double, CLng(mDouble), mValues(0))
            End Get
        End Property

        Public ReadOnly Property ValueDouble As Double
            Get
                Return If(mType = eDataType.DT_Double, mDouble, mValues(0))
            End Get
        End Property

        Public ReadOnly Property ValueArray(ByVal aIndex As Integer) As Long
            Get
                Return mValues(aIndex)
            End Get
        End Property

        ''' <summary>
        ''' The value as text, one string per element: the name of an enumerated value, the hex
        ''' digits of a hex value or BD address, else the number.
        ''' </summary>
        Public Function DisplayForm() As String()
            If mType = eDataType.DT_Double Then Return {mDouble.ToString(Globalization.CultureInfo.InvariantCulture)}
            If mType = eDataType.Bool Then Return {(mValues(0) <> 0).ToString()}
            Return (From lValue In mValues Select Format(lValue)).ToArray()
        End Function

        Private Function Format(ByVal aValue As Long) As String
            Dim lIndex As Integer = If(mChoices Is Nothing, -1, Array.IndexOf(mChoices, aValue))
            If lIndex >= 0 Then Return mChoiceNames(lIndex)
            Dim lRange As Long() = Nothing
            If Not mRanges.TryGetValue(mType, lRange) OrElse lRange(2) < 0 Then Return aValue.ToString()
            Return If(aValue < 0, "-", "") & Math.Abs(aValue).ToString("X" & lRange(2))
        End Function

        ''' <summary>
        ''' Sets the value from the text the user typed (for an array, a comma list). Text that does
        ''' not parse, is out of range or not in the list leaves the value as it was, returns False
        ''' and says why in aError.
        ''' </summary>
        Public Function SetText(ByVal aText As String, ByRef aError As String) As Boolean
            Dim lText As String = If(aText, "").Trim()
            Dim lExpected As String = Nothing
            If mType = eDataType.DT_Double Then
                Dim lDouble As Double
                If Double.TryParse(lText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lDouble) Then
                    mDouble = lDouble
                    Return True
                End If
                lExpected = "a number"
            ElseIf mType = eDataType.Bool Then
                Dim lBool As Boolean
                If Boolean.TryParse(lText, lBool) Then
                    mValues = {If(lBool, 1L, 0L)}
                    Return True
                End If
                lExpected = "True or False"
            ElseIf mType = eDataType.NumberList OrElse mValues.Length > 1 Then
                Dim lItems As String() = lText.Split(","c)
                Dim lValues(lItems.Length - 1) As Long
                Dim lOk As Boolean = lItems.Length = mValues.Length
                For i As Integer = 0 To lItems.Length - 1
                    lOk = lOk AndAlso Long.TryParse(lItems(i).Trim(), lValues(i))
                Next
                If lOk Then
                    mValues = lValues
                    Return True
                End If
                lExpected = String.Format("{0} whole numbers separated by commas", mValues.Length)
            ElseIf mChoices IsNot Nothing Then
                Dim lIndex As Integer = Array.FindIndex(mChoiceNames, Function(aName) String.Equals(aName, lText, StringComparison.OrdinalIgnoreCase))
                If lIndex < 0 Then lIndex = Array.FindIndex(mMemberNames, Function(aName) String.Equals(aName, lText, StringComparison.OrdinalIgnoreCase))
                If lIndex >= 0 Then
                    mValues = {mChoices(lIndex)}
                    Return True
                End If
                lExpected = "one of " & String.Join(", ", mChoiceNames)
            Else
                Dim lRange As Long() = mRanges(mType)
                Dim lValue As Long
                Dim lOk As Boolean
                If lRange(2) < 0 Then
                    lOk = Long.TryParse(lText, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, lValue)
                Else
                    Dim lNegative As Boolean = lText.StartsWith("-") AndAlso lRange(0) < 0
                    Dim lDigits As String = If(lNegative, lText.Substring(1), lText)
                    If lDigits.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then lDigits = lDigits.Substring(2)
                    lOk = lDigits.Length > 0 AndAlso lDigits.Length <= 15 AndAlso
                          (mType <> eDataType.typeBdAddr OrElse lDigits.Length = 12) AndAlso
                          Long.TryParse(lDigits, Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, lValue)
                    If lNegative Then lValue = -lValue
                End If
                If lOk AndAlso lValue >= lRange(0) AndAlso lValue <= lRange(1) Then
                    mValues = {lValue}
                    Return True
                End If
                lExpected = If(mType = eDataType.typeBdAddr, "12 hex digits",
                               String.Format(If(lRange(2) < 0, "a whole number from {0} to {1}", "hex from {0} to {1}"), Format(lRange(0)), Format(lRange(1))))
            End If
            aError = String.Format("'{0}' is not valid for {1}: expected {2}.", lText, mName, lExpected)
            Return False
        End Function

    End Class

End Namespace
