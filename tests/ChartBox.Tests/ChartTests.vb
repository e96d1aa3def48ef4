Imports System.Reflection

''' <summary>What both controls share: the BMP of saveGraph and the text before initialize.</summary>
Public Class ChartTests
    <Fact>
    Public Sub SaveGraphGivesABmpOfTheControlsSize()
        Dim chart = NewRange()
        chart.initializeChart()
        Dim bytes As Byte() = chart.saveGraph()
        ' "BM" is the two-byte signature that opens every BMP file, so the format is checked
        ' before the bytes are decoded.
        Assert.Equal("BM", Text.Encoding.ASCII.GetString(bytes, 0, 2))
        Using picture As New Bitmap(New IO.MemoryStream(bytes))
            ' NewRange sized the control 500 × 300, so the saved picture takes the control's size.
            Assert.Equal(New Size(500, 300), picture.Size)
        End Using
    End Sub

    <Fact>
    Public Sub PaintShowsThePlaceholderUntilInitializeThenThePicture()
        ' OnPaint is protected on Control, so it is fetched by reflection and run on an offscreen
        ' 10 × 10 canvas without showing a form.
        Dim onPaint As MethodInfo = GetType(Control).GetMethod("OnPaint", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each chart As Object In New Control() {NewRange(), NewScatter()}
            Using canvas As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(canvas)
                onPaint.Invoke(chart, {New PaintEventArgs(g, New Rectangle(0, 0, 10, 10))})
                Assert.Contains("Not Initialized", chart.Controls("lblDesc").Text)
                Assert.True(chart.Controls("lblDesc").Visible)
                ' The two types name their initialize method differently; chart is typed Object,
                ' so these calls are late-bound.
                If TypeOf chart Is Thermo_RangeAVGChart Then chart.initializeChart() Else chart.initializeGraphSheet()
                onPaint.Invoke(chart, {New PaintEventArgs(g, New Rectangle(0, 0, 10, 10))})
                Assert.False(chart.Controls("lblDesc").Visible)
                Assert.NotNull(CType(chart.Controls("PictureMain"), PictureBox).Image)
            End Using
        Next
    End Sub
End Class
