<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks how SetText parses and refuses text for each data type, how the value list and number
''' list kinds behave, and how values are shown through DisplayForm.
''' </summary>
Public Class TestParameterTests

    ''' <summary>
    ''' The values have a gap (0, then 3), so "2" matches no member and is refused. "crossed" is
    ''' accepted by member name in any case, and "Mic-&gt;Spk direct" is accepted by its
    ''' description.
    ''' </summary>
    Private Enum Route
        <ComponentModel.Description("Mic->Spk direct")> DIRECT = 0
        <ComponentModel.Description("Mic->Spk crossed")> CROSSED = 3
    End Enum

    ' aDisplay Nothing: the text is refused and the value stays 7.
    <Theory>
    <InlineData(TestParameter.eDataType.typeUInt8, "255", "255", 255L)>
    <InlineData(TestParameter.eDataType.typeUInt8, "256", Nothing, 0L)>
    <InlineData(TestParameter.eDataType.Decimal, "12a", Nothing, 0L)>
    <InlineData(TestParameter.eDataType.DT_Short, "-16", "-16", -16L)>
    <InlineData(TestParameter.eDataType.DT_hex8, "0xfe", "FE", 254L)>
    <InlineData(TestParameter.eDataType.DT_hex16, "1FFFF", Nothing, 0L)>
    <InlineData(TestParameter.eDataType.Hex32, "a", "0000000A", 10L)>
    <InlineData(TestParameter.eDataType.Hexadecimal, "C6967E", "C6967E", 13014654L)>
    <InlineData(TestParameter.eDataType.HexadecimalSigned, "-a", "-A", -10L)>
    <InlineData(TestParameter.eDataType.typeBdAddr, "00025b00ff01", "00025B00FF01", &H25B00FF01L)>
    <InlineData(TestParameter.eDataType.typeBdAddr, "25B00FF01", Nothing, 0L)>
    <InlineData(TestParameter.eDataType.Bool, "true", "True", 1L)>
    <InlineData(TestParameter.eDataType.Enumeration, "crossed", "Mic->Spk crossed", 3L)>
    <InlineData(TestParameter.eDataType.Enumeration, "Mic->Spk direct", "Mic->Spk direct", 0L)>
    <InlineData(TestParameter.eDataType.Enumeration, "2", Nothing, 0L)>
    Public Sub SetTextParsesByTypeAndRefusesBadText(aType As TestParameter.eDataType, aText As String, aDisplay As String, aValue As Long)
        ' Every case starts from value 7. Only the Enumeration cases pass the Route type; the
        ' other types get Nothing.
        Dim lParameter As New TestParameter("P", 7, aType, If(aType = TestParameter.eDataType.Enumeration, GetType(Route), Nothing))
        ' Taken before SetText so that a refused text can be shown to leave the display unchanged.
        Dim lBefore As String = lParameter.DisplayForm(0)
        Dim lError As String = Nothing
        ' SetText must return True exactly when the case gives an expected display.
        Assert.Equal(aDisplay IsNot Nothing, lParameter.SetText(aText, lError))
        If aDisplay Is Nothing Then
            ' The error message must quote the text that was refused.
            Assert.Contains(aText, lError)
            Assert.Equal(lBefore, lParameter.DisplayForm(0))
            Assert.Equal(7L, lParameter.Value)
        Else
            ' The display is normalised rather than echoed. For example, "0xfe" as DT_hex8 shows
            ' "FE" with value 254, and "a" as Hex32 is padded to eight digits, "0000000A".
            Assert.Equal(aDisplay, lParameter.DisplayForm()(0))
            Assert.Equal(aValue, lParameter.Value)
        End If
    End Sub

    <Fact>
    Public Sub ValueListDoubleAndArrayParameters()
        Dim lError As String = Nothing
        ' Passing a Long array with Enumeration restricts the value to that list. On a refusal,
        ' the error lists the allowed values joined by ", ".
        Dim lRates As New TestParameter("Rate", 8000L, TestParameter.eDataType.Enumeration, New Long() {8000, 44100})
        Assert.True(lRates.SetText("44100", lError))
        Assert.Equal(44100L, lRates.Value)
        Assert.False(lRates.SetText("12000", lError))
        Assert.Contains("8000, 44100", lError)

        Dim lDouble As New TestParameter("F", 2441.0, TestParameter.eDataType.DT_Double)
        Assert.True(lDouble.SetText("2441.25", lError))
        Assert.Equal(2441.25, lDouble.ValueDouble)

        ' With only a Long array and no type, the type becomes NumberList. The second SetText
        ' gives one item where two are held, and it is refused.
        Dim lPower As New TestParameter("Power", New Long() {255, 50})
        Assert.Equal(TestParameter.eDataType.NumberList, lPower.Type)
        Assert.True(lPower.SetText("2, -3", lError))
        Assert.Equal({"2", "-3"}, lPower.DisplayForm())
        Assert.Equal(-3L, lPower.ValueArray(1))
        Assert.False(lPower.SetText("2", lError))
    End Sub

    <Fact>
    Public Sub DisplayFormOfEnumAndBdAddress()
        ' The data type is left out and the enum type is passed, so value 3 is shown by its
        ' description.
        Assert.Equal("Mic->Spk crossed", New TestParameter("R", 3, , GetType(Route)).DisplayForm(0))
        Assert.Equal("00025B00FF01", New TestParameter("A", &H25B00FF01UL, TestParameter.eDataType.typeBdAddr).DisplayForm()(0))
    End Sub

End Class

''' <summary>
''' Runs a polling test through a hosted TestControlBase on a shown form, and checks when polling
''' stops.
''' </summary>
Public Class ContinuousTestTests

    ''' <summary>
    ''' Polls starts at 0 and is raised before each check, so a FailAt or DisableAt of 0 never
    ''' fires.
    ''' </summary>
    Private Class PollTest
        Inherits TestBase
        Public Polls, FailAt, DisableAt As Integer
        Public Sub New()
            MyBase.New("POLL")
            ContinuousEnabled = True
        End Sub
        Public Overrides Function PerformTest() As Integer
            Return c_host_Clean_Exit
        End Function
        Public Overrides Function GetContinuousTestPeriod() As Integer
            Return 10
        End Function
        Public Overrides Function PerformContinuousTest() As Integer
            Polls += 1
            mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "poll " & Polls)
            If Polls = DisableAt Then ContinuousEnabled = False
            ' Any result other than c_host_Clean_Exit, here 0, counts as a failed poll.
            Return If(Polls = FailAt, 0, c_host_Clean_Exit)
        End Function
    End Class

    Private Class Host
        Inherits TestControlBase
        Public ReadOnly Test As New PollTest
        Public Sub New()
            ' The host holds only this test, so it sits at index 0 of ListTests.
            AddTest(Test)
        End Sub
    End Class

    ' Pumps messages until the test has polled aPolls times (at most 5 s), then 100 ms more.
    Private Shared Sub Pump(aHost As Host, aPolls As Integer)
        ' The 5 s cap makes a stalled poll loop fail the assertion instead of hanging the run.
        Dim lEnd As Date = Date.Now.AddSeconds(5)
        While aHost.Test.Polls < aPolls AndAlso Date.Now < lEnd
            Application.DoEvents()
            Threading.Thread.Sleep(2)
        End While
        ' The extra 100 ms gives any poll past the expected count time to happen, so the equality
        ' assert would catch it.
        lEnd = Date.Now.AddMilliseconds(100)
        While Date.Now < lEnd
            Application.DoEvents()
            Threading.Thread.Sleep(2)
        End While
    End Sub

    ' Polling stops when a poll fails (3), when the test clears ContinuousEnabled (2), or on Stop (4).
    <Theory>
    <InlineData(3, 0, False)>
    <InlineData(0, 2, False)>
    <InlineData(0, 0, True)>
    Public Sub PollsUntilFailureDisableOrStop(aFailAt As Integer, aDisableAt As Integer, aStop As Boolean)
        Using lForm As New Form, lHost As New Host
            lHost.Test.FailAt = aFailAt
            lHost.Test.DisableAt = aDisableAt
            lForm.Controls.Add(lHost)
            lForm.Show()
            ' Controls are found by name, searching nested controls. A test must be selected
            ' before ButtonRun is clicked.
            CType(lHost.Controls.Find("ListTests", True)(0), ListBox).SelectedIndex = 0
            CType(lHost.Controls.Find("ButtonRun", True)(0), Button).PerformClick()
            If aStop Then
                Pump(lHost, 4)
                CType(lHost.Controls.Find("ButtonStop", True)(0), Button).PerformClick()
            End If
            ' With Stop, the expected count is the number of polls reached when Stop was clicked,
            ' so no poll may follow it. Otherwise the count is the trigger that fired: (3, 0)
            ' gives 3 and (0, 2) gives 2.
            Dim lExpected As Integer = If(aStop, lHost.Test.Polls, Math.Max(aFailAt, aDisableAt))
            Pump(lHost, lExpected)
            Assert.Equal(lExpected, lHost.Test.Polls)
            ' The snapshot is the test's own: the framework clears nothing between polls.
            Assert.Equal(Enumerable.Range(1, lExpected).Select(Function(i) "poll " & i), lHost.Controls.Find("TextSnapshot", True)(0).Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Sub

End Class
