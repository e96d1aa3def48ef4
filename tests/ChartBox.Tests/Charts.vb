Imports System.IO
Imports System.Reflection

' libgdiplus is not safe to draw with from several threads at once, so test classes run in turn.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts a chart together as a host program would, and reads back what it shows: pixels from the
''' BMP of saveGraph, and the tooltip from Label1 after a mouse move over PictureMain.
''' </summary>
Module Charts
    Function NewRange() As Thermo_RangeAVGChart
        Dim chart As New Thermo_RangeAVGChart()
        chart.Size = New Size(500, 300)
        Return chart
    End Function

    Function NewScatter() As Thermo_ScatterAVGChart
        Dim chart As New Thermo_ScatterAVGChart()
        chart.Size = New Size(470, 300)
        Return chart
    End Function

    ''' <summary>The colour at (x, y) of the chart's saved BMP, without its alpha.</summary>
    Function PixelAt(chart As Object, x As Integer, y As Integer) As Integer
        Using picture As New Bitmap(New MemoryStream(CType(chart.saveGraph(), Byte())))
            Return picture.GetPixel(x, y).ToArgb() And &HFFFFFF
        End Using
    End Function

    Function Rgb(color As Color) As Integer
        Return color.ToArgb() And &HFFFFFF
    End Function

    ''' <summary>The tooltip shown after the mouse moves to (x, y), or Nothing when none shows.</summary>
    Function Hover(chart As Control, x As Integer, y As Integer) As String
        Dim onMouseMove As MethodInfo = GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance)
        onMouseMove.Invoke(chart.Controls("PictureMain"), New Object() {New MouseEventArgs(MouseButtons.None, 0, x, y, 0)})
        Dim label As Control = chart.Controls("Label1")
        Return If(label.Visible, label.Text, Nothing)
    End Function
End Module
