''' <summary>
''' Thermo_RangeAVGChart 500 × 300 with one category: its slot centre is x 265, and with the fixed
''' scale of 600 a value v lands on row 250 - v × 230 / 600.
''' </summary>
Public Class RangeChartTests
    ''' <summary>
    ''' Runs the order a host needs: initialize, one category "A", then draw. The test fails if any
    ''' step returns False.
    ''' </summary>
    Private Shared Function DrawOne(chart As Thermo_RangeAVGChart, max As Single, min As Single, avg As Single) As Thermo_RangeAVGChart
        Assert.True(chart.initializeChart())
        Assert.True(chart.AddPoint("A", max, min, avg))
        Assert.True(chart.DrawGraph())
        Return chart
    End Function

    <Fact>
    Public Sub DrawsABarFromMinToMaxAndTheAverageDot()
        Dim chart = DrawOne(NewRange(), 300, 120, 240)
        ' Max 300 lands on row 135 and min 120 on row 204. So row 185 is inside the bar, and the
        ' average 240 is on row 158. Rows 125 and 215 lie above and below the bar, in the
        ' background colour.
        Assert.Equal(Rgb(Color.Blue), PixelAt(chart, 263, 185))
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 265, 158))
        Assert.Equal(Rgb(chart.ChartColor), PixelAt(chart, 263, 125))
        Assert.Equal(Rgb(chart.ChartColor), PixelAt(chart, 263, 215))
    End Sub

    <Fact>
    Public Sub AutoScaleRoundsTheLargestMaxUpOnItsLeadingDigit()
        Dim chart = NewRange()
        chart.IfFixMaxY = False
        DrawOne(chart, 347, 100, 200)
        ' 347 gives an axis of 400, so 200 sits halfway up the 230 px plot, at each draw.
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 265, 135))
        ' Drawing again with the same data keeps the average on the same row, so the scale does
        ' not shift between draws.
        Assert.True(chart.DrawGraph())
        Assert.Equal(Rgb(Color.Red), PixelAt(chart, 265, 135))
    End Sub

    <Fact>
    Public Sub DrawingAgainAfterClearDataGivesTheSamePicture()
        Dim chart = NewRange()
        chart.ShowTitle = True
        chart.Title = "Range"
        Dim first As Byte() = DrawOne(chart, 300, 120, 240).saveGraph()
        Assert.True(chart.clearData())
        Assert.True(chart.AddPoint("A", 300, 120, 240))
        Assert.True(chart.DrawGraph())
        Assert.Equal(first, chart.saveGraph())
    End Sub

    <Fact>
    Public Sub HoveringABarShowsItsMaxMinAndAverage()
        Dim chart = DrawOne(NewRange(), 300, 120, 240)
        Assert.Equal("Maximum:300" & vbNewLine & "Minimum:120" & vbNewLine & "Average:240", Hover(chart, 264, 185))
        ' Row 130 is above the bar's top at row 135, so no tooltip shows.
        Assert.Null(Hover(chart, 264, 130))
    End Sub
End Class
