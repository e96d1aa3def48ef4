''' <summary>
''' One form with both charts: a few categories on the range chart, and readings, averages and
''' one average line on the scatter chart. Hover the bars, dots and markers to read the tooltips.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Public Shared Sub Main()
        Application.Run(New ExampleForm())
    End Sub

    Public Sub New()
        Text = "ChartBox example"
        ClientSize = New Size(520, 630)

        Dim range As New Thermo_RangeAVGChart()
        range.SetBounds(10, 10, 500, 300)
        Controls.Add(range)
        range.ShowTitle = True
        range.Title = "Daily range"
        range.IfFixMaxY = False
        range.initializeChart()
        range.AddPoint("Mon", 180, 90, 130)
        range.AddPoint("Tue", 210, 120, 160)
        range.AddPoint("Wed", 160, 70, 110)
        range.AddPoint("Thu", 250, 140, 190)
        range.DrawGraph()

        Dim scatter As New Thermo_ScatterAVGChart()
        scatter.SetBounds(10, 320, 500, 300)
        Controls.Add(scatter)
        scatter.IfFixMaxY = False
        scatter.initializeGraphSheet()
        Dim readings As Single()() = {New Single() {95, 120, 110}, New Single() {130, 150, 142}, New Single() {88, 101, 97}}
        Dim days As String() = {"Mon", "Tue", "Wed"}
        For c As Integer = 0 To days.Length - 1
            Dim sum As Single = 0
            For r As Integer = 0 To readings(c).Length - 1
                scatter.AddPoint(days(c), "12/0" & (r + 1), readings(c)(r))
                sum += readings(c)(r)
            Next
            scatter.AddAVGPoint(sum / readings(c).Length)
            scatter.Add_Avg_Line_Point1(days(c), "", 100)
        Next
        scatter.DrawGraph()
    End Sub
End Class
