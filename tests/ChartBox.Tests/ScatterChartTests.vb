''' <summary>
''' Thermo_ScatterAVGChart 470 × 300 with two columns, 200 px each, centred on x 150 and 350. With
''' the fixed axis of 50 a value v lands on row 250 - v × 4.6.
''' </summary>
Public Class ScatterChartTests
    ''' <summary>Readings A 10 and B 40, both averages 30 and an average line at 20.</summary>
    Private Shared Sub AddModeOne(chart As Thermo_ScatterAVGChart)
        ' With the fixed axis of 50, reading 10 lands on row 204, reading 40 on row 66, the
        ' averages of 30 on row 112 and the average line of 20 on row 158.
        Assert.True(chart.AddPoint("A", "12/01", 10))
        Assert.True(chart.AddPoint("B", "12/02", 40))
        Assert.True(chart.AddAVGPoint(30))
        Assert.True(chart.AddAVGPoint(30))
        Assert.True(chart.Add_Avg_Line_Point1("A", "", 20))
        Assert.True(chart.Add_Avg_Line_Point1("B", "", 20))
    End Sub

    Private Shared Function DrawModeOne() As Thermo_ScatterAVGChart
        Dim chart = NewScatter()
        Assert.True(chart.initializeGraphSheet())
        AddModeOne(chart)
        Assert.True(chart.DrawGraph())
        Return chart
    End Function

    ''' <summary>
    ''' Draw_normal_GLU_type 2 selects the mode with a max and min pair per average; averages and
    ''' pairs are counted separately so that a mismatch can be built.
    ''' </summary>
    Private Shared Function ModeTwo(averages As Integer, pairs As Integer) As Thermo_ScatterAVGChart
        Dim chart = NewScatter()
        chart.Draw_normal_GLU_type = 2
        chart.initializeGraphSheet()
        chart.AddPoint("A", "12/01", 10)
        chart.AddPoint("B", "12/02", 10)
        For i As Integer = 1 To averages
            chart.AddAVGPoint(30)
        Next
        For i As Integer = 1 To pairs
            chart.Add_Max_Min_GLU_Point(45, 15)
        Next
        Return chart
    End Function

    <Fact>
    Public Sub ModeOneDrawsReadingsAverageMarkersAndTheAverageLine()
        Dim chart = DrawModeOne()
        ' Reading A sits on row 204 and its average on row 112; x 250 is the border between the
        ' columns, so the red there at row 158 shows the average line runs across it.
        Assert.Equal(Rgb(chart.PointColor), PixelAt(chart, 151, 205))
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 148, 110))
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 250, 158))
    End Sub

    <Fact>
    Public Sub ModeTwoMarksMaxAndMinBesideTheStem()
        Dim chart = ModeTwo(1, 1)
        Assert.True(chart.DrawGraph())
        ' The maximum 45 is on row 43, the minimum 15 on row 181, the stem on x 146.
        For Each x In {138, 154}
            Assert.Equal(Rgb(Color.Red), PixelAt(chart, x, 44))
            Assert.Equal(Rgb(Color.Green), PixelAt(chart, x, 181))
        Next
        ' The average of 30 is on row 112; the stem is red between it and the maximum and green
        ' between it and the minimum.
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 146, 80))
        Assert.Equal(Rgb(Color.Green), PixelAt(chart, 146, 150))
    End Sub

    <Fact>
    Public Sub ModeTwoFailsWhenAnAverageHasNoMaxMinPair()
        ' Two averages with only one max and min pair make DrawGraph return False.
        Assert.False(ModeTwo(2, 1).DrawGraph())
    End Sub

    <Fact>
    Public Sub HoveringShowsAReadingsDateAndValueAndAnAveragesValue()
        Dim chart = DrawModeOne()
        ' Reading A near row 204 gives its date and value, the average near row 112 its value
        ' alone, and the empty point (200, 60) no tooltip.
        Assert.Equal("12/01 10", Hover(chart, 149, 203))
        Assert.Equal("30", Hover(chart, 150, 110))
        Assert.Null(Hover(chart, 200, 60))
    End Sub

    <Fact>
    Public Sub AveragesPinnedToTheTopKeepTheirOwnValuesInTheTooltips()
        Dim chart = NewScatter()
        chart.initializeGraphSheet()
        chart.AddPoint("A", "12/01", 10)
        chart.AddPoint("B", "12/02", 10)
        ' Both averages exceed the fixed axis of 50, so both are drawn at the top near row 18, yet
        ' each column's tooltip keeps its own value.
        chart.AddAVGPoint(135)
        chart.AddAVGPoint(140)
        Assert.True(chart.DrawGraph())
        Assert.Equal("135", Hover(chart, 150, 18))
        Assert.Equal("140", Hover(chart, 350, 18))
    End Sub

    <Fact>
    Public Sub ClearDataEmptiesThePictureAndTheTooltips()
        Dim chart = DrawModeOne()
        chart.clearData()
        ' PicColor where reading A was drawn, and no tooltip, show clearData resets both the
        ' picture and the hover targets.
        Assert.Equal(Rgb(chart.PicColor), PixelAt(chart, 151, 205))
        Assert.Null(Hover(chart, 149, 203))
        Assert.Null(Hover(chart, 150, 110))
    End Sub

    <Fact>
    Public Sub DrawingAgainAfterClearDataGivesTheSamePicture()
        Dim chart = NewScatter()
        chart.ShowTitle = True
        chart.ShowLegend = True
        chart.initializeGraphSheet()
        AddModeOne(chart)
        Assert.True(chart.DrawGraph())
        Dim first As Byte() = chart.saveGraph()
        Assert.True(chart.clearData())
        AddModeOne(chart)
        Assert.True(chart.DrawGraph())
        Assert.Equal(first, chart.saveGraph())
    End Sub

    <Theory>
    <InlineData(150, 100)>
    <InlineData(200, 200)>
    <InlineData(400, 300)>
    Public Sub AutoScaleTakesTheNextStepAboveTheLargestReading(largest As Single, halfTop As Single)
        Dim chart = NewScatter()
        chart.IfFixMaxY = False
        chart.initializeGraphSheet()
        chart.AddPoint("A", "", halfTop)
        chart.AddPoint("B", "", largest)
        For Each draw In {1, 2}
            Assert.True(chart.DrawGraph())
            ' The smaller reading is half the largest and lands about halfway up the plot, so the
            ' axis is twice it: 150 gives 200, 200 gives 400 and 400 gives 600. A reading equal to
            ' a step moves to the next one, and two draws give the same scale.
            Assert.Equal(Rgb(chart.PointColor), PixelAt(chart, 151, 136))
        Next
    End Sub

    <Fact>
    Public Sub ReadingsAboveTheAxisArePinnedToTheTopAndNegativeOnesAreNotDrawn()
        Dim chart = NewScatter()
        chart.initializeGraphSheet()
        chart.AddPoint("A", "hi", 80)
        chart.AddPoint("B", "lo", -5)
        Assert.True(chart.DrawGraph())
        ' Reading 80 is pinned to the top near row 21, but its tooltip keeps 80; -5 leaves no dot
        ' and no tooltip.
        Assert.Equal(Rgb(chart.PointColor), PixelAt(chart, 151, 21))
        Assert.Equal("hi 80", Hover(chart, 149, 19))
        Assert.NotEqual(Rgb(chart.PointColor), PixelAt(chart, 351, 274))
        Assert.Null(Hover(chart, 349, 272))
    End Sub
End Class
