' A WinForms user control that draws a scatter chart into an off-screen bitmap and shows it
' through a picture box. It draws readings grouped by category, up to four overlay series joined
' by lines, and a per-column average, either as red squares on a line or as blue squares with max
' and min markers. initializeGraphSheet must run first, since it creates the bitmap, its Graphics
' and the shared pen, brushes and font; without it clearData throws and DrawGraph returns False.
' Readings come in through AddPoint and the Add_Avg_Line_Point methods, which also raise a running
' maximum, and through AddAVGPoint and Add_Max_Min_GLU_Point, which append by column index.
' DrawGraph repaints the whole bitmap from these collections and rebuilds two pixel-to-text maps,
' which the mouse-move handler reads to show a tooltip label.
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms


<ComClass(), _
 Serializable()> _
Partial Public Class Thermo_ScatterAVGChart
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' One reading: MDate is the text placed before the value in its tooltip, and MValue is the
    ''' value plotted on the Y axis.
    ''' </summary>
    Private Structure PointData
        Dim MDate As String
        Dim MValue As Single
    End Structure

    ''' <summary>
    ''' Number of X columns; DrawGraph sets it to the number of keys in DrawPoint before dividing
    ''' the plot width by it.
    ''' </summary>
    Private Xscale_Max As UShort = 3
    ''' <summary>
    ''' The axis maximum, set by DrawGraph from YData_Max, the running maximum of added values that
    ''' clearData resets to 0.
    ''' </summary>
    Private Yscale_Max As UShort = 0
    ''' <summary>
    ''' Raised by AddPoint and the four Add_Avg_Line_Point methods; it reaches the axis only through
    ''' MaxY, and only when IfFixMaxY is False.
    ''' </summary>
    Private YData_Max As UShort = 0
    Public Yscale_Min As UShort
    ''' <summary>
    ''' Pixels per X column and pixels per Y data unit, computed in DrawGraph from the plot area and
    ''' the two scale maxima; YAxisPoint and every x position in a draw depend on them.
    ''' </summary>
    Private XPoint As Single
    Private YPoint As Single
    ''' <summary>
    ''' Margins around the plot area in pixels. DrawGraph resets the top and bottom margins to 20
    ''' and 50 on each draw, then widens them for the title band and the legend; the left and right
    ''' margins stay fixed.
    ''' </summary>
    Private UBoundary As Single = 20
    Private DBoundary As Single = 50
    Private LBoundary As Single = 50
    Private RBoundary As Single = 20
    Public XGrid As Boolean = True
    Public YGrid As Boolean = True
    ''' <summary>
    ''' Step between Y-axis labels and grid lines, in data units; MaxY overwrites it when IfFixMaxY
    ''' is False.
    ''' </summary>
    Public YUnitLabel As UShort = 20
    ''' <summary>
    ''' Y-axis maximum used when IfFixMaxY is True, which is the default.
    ''' </summary>
    Public YAixsMax As UShort = 50
    ''' <summary>
    ''' Top and bottom of the shaded target band, in data units.
    ''' </summary>
    Public UTarget As UShort
    Public FTarget As UShort
    Public fontSize As Single = 8
    ''' <summary>
    ''' PointSize is overwritten during DrawGraph (2 for scatter and overlay dots, 0 and 3 in the
    ''' range mode), and it sets both the dot size and the hover area. PointSize2 is half the side
    ''' of the average squares and of each marker triangle.
    ''' </summary>
    Public PointSize As UShort = 3
    Public PointSize2 As UShort = 4
    Public ShowBorder As Boolean = True
    Public ShowTitle As Boolean = False
    Public TitleHeight As UShort = 20
    Public TitleFontSize As UShort = 10
    Public Title As String = ""
    Public ShowLegend As Boolean = False
    Public BGLegend As String = ""
    Public BGAVGLegend As String = ""
    Public XLabel As String = ""
    Public YLabel As String = ""
    Private IfInitializedSheet As Boolean = True
    ''' <summary>
    ''' True by default, so the axis maximum comes from YAixsMax and the data never rescales it.
    ''' </summary>
    Public IfFixMaxY As Boolean = True

    Public GridColor As Drawing.Color = Color.Peru
    Public AxisColor As Drawing.Color = Color.Black
    Public LabelColor As Drawing.Color = Color.Black
    Public UnitTitleColor As Drawing.Color = Color.Black

    ''' <summary>
    ''' PicColor fills the whole picture, ChartColor the plot area and TargetColor the target band.
    ''' </summary>
    Public PicColor As Drawing.Color = Color.LightGreen
    Public ChartColor As Drawing.Color = Color.LightYellow
    Public TargetColor As Drawing.Color = Color.LightBlue
    Public PointColor As Drawing.Color = Color.Blue
    Public AVGPointColor As Drawing.Color = Color.Red
    Public TitleBackColor As Drawing.Color = Color.Blue
    Public TitleFontColor As Drawing.Color = Color.White

    Private oG As Drawing.Graphics
    Private oGraph As Drawing.Bitmap
    Private oPen As Drawing.Pen
    Private oFont As Drawing.Font
    Private oSolidBrush As Drawing.SolidBrush
    Private oSolidBrush_AVG As Drawing.SolidBrush
    Private oSolidBrush_Max As Drawing.SolidBrush
    Private oSolidBrush_Min As Drawing.SolidBrush
    ''' <summary>
    ''' Scatter readings grouped by X category. Each key becomes one column, in the order the
    ''' dictionary enumerates its keys.
    ''' </summary>
    Private DrawPoint As New Dictionary(Of String, List(Of PointData))
    ''' <summary>
    ''' Four overlay series with the same key-to-column layout, drawn in red, green, purple and dark
    ''' red respectively.
    ''' </summary>
    Private Draw_Avg_Line_Point1 As New Dictionary(Of String, List(Of PointData))
    Private Draw_Avg_Line_Point2 As New Dictionary(Of String, List(Of PointData))
    Private Draw_Avg_Line_Point3 As New Dictionary(Of String, List(Of PointData))
    Private Draw_Avg_Line_Point4 As New Dictionary(Of String, List(Of PointData))
    ''' <summary>
    ''' Maps a pixel Point to the tooltip text of the scatter dot drawn there. Point compares by
    ''' value, so a lookup with the mouse position finds the entry.
    ''' </summary>
    Private HPoint As New System.Collections.Hashtable
    ''' <summary>
    ''' Averages by column index: entry 0 is drawn at the centre of the first column, entry 1 at the
    ''' second, and so on, whatever the keys are.
    ''' </summary>
    Private AVGPoint As New List(Of Single)
    ''' <summary>
    ''' Scratch list, cleared and refilled for each overlay series in DrawGraph with the values that
    ''' series' line passes through.
    ''' </summary>
    Private AVGPoint_Temp As New List(Of Single)
    ''' <summary>
    ''' Max and min values paired by index with AVGPoint; the range mode reads entry i of each list
    ''' for average i.
    ''' </summary>
    Private MaxGluPoint As New List(Of Single)
    Private minGluPoint As New List(Of Single)
    ''' <summary>
    ''' Pixel-to-text map for the average squares. The mouse-move handler checks it only when HPoint
    ''' has no entry at that pixel.
    ''' </summary>
    Private HPoint_AVG As New System.Collections.Hashtable
    Public MaxyDivInteger As Single = 1
    ''' <summary>
    ''' A value of 1 draws the scatter dots, the overlay series and the red average line; 2 draws
    ''' each average with max and min markers instead. Any other value draws only the frame, axes,
    ''' labels and target band.
    ''' </summary>
    Public Draw_normal_GLU_type = 1
    Public Avg_Line_Type As String = 0
    Public YLabel_horizontal As Boolean = False
#Region "initialize"

    Private Sub BG_ScatterAVGChart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Empties every data collection and both hover maps, resets the running maximum and blanks the
    ''' bitmap to PicColor. It needs initializeGraphSheet to have run, because oG is used outside
    ''' any Try. The chart stays blank until DrawGraph runs again.
    ''' </summary>
    Public Function clearData() As Boolean
        YData_Max = 0
        DrawPoint.Clear()
        Draw_Avg_Line_Point1.Clear()
        Draw_Avg_Line_Point2.Clear()
        Draw_Avg_Line_Point3.Clear()
        Draw_Avg_Line_Point4.Clear()
        HPoint.Clear()
        AVGPoint.Clear()
        HPoint_AVG.Clear()
        oG.Clear(PicColor)
        oG.Flush()
        MaxGluPoint.Clear()
        minGluPoint.Clear()
        Me.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Creates the bitmap at the control's current size, plus the Graphics, pen, font and brushes
    ''' that every draw shares, then stretches PictureMain over the whole control. The bitmap does
    ''' not follow later resizes, and the font takes fontSize as it is at this call, so either
    ''' change needs another call. Any exception makes it return False.
    ''' </summary>
    Public Function initializeGraphSheet() As Boolean
        Try

            oGraph = New Drawing.Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
            oG = Drawing.Graphics.FromImage(oGraph)

            oPen = New Drawing.Pen(Color.Black)
            oFont = New Drawing.Font("Verdana", fontSize, FontStyle.Regular)
            oSolidBrush = New Drawing.SolidBrush(Color.Black)
            oSolidBrush_AVG = New Drawing.SolidBrush(Color.Black)
            oSolidBrush_Max = New Drawing.SolidBrush(Color.Black)
            oSolidBrush_Min = New Drawing.SolidBrush(Color.Black)

            PictureMain.Left = 0
            PictureMain.Top = 0
            PictureMain.Width = Me.Width
            PictureMain.Height = Me.Height
            oG.Flush()

            Me.Invalidate()
            IfInitializedSheet = True
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Until a bitmap exists, the picture box stays hidden and a centred label fills the control.
    ''' After that the label is hidden and the picture box shows the very bitmap object that
    ''' DrawGraph draws into.
    ''' </summary>
    Private Sub BG_ScatterAVGChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If Not IsNothing(oGraph) Then
            lblDesc.Visible = False
            PictureMain.Image = oGraph
            PictureMain.Visible = True
        Else
            lblDesc.Left = 0
            lblDesc.Top = 0
            lblDesc.Width = Me.Width
            lblDesc.Height = Me.Height
            lblDesc.Text = "BG_ScatterAVGChart Control - " & ControlChars.NewLine & ControlChars.NewLine & "Not Initialized (or) No graph to display"
            lblDesc.TextAlign = ContentAlignment.MiddleCenter
            lblDesc.Visible = True
        End If
    End Sub

#End Region

#Region "Add Point"

    ''' <summary>
    ''' Appends a reading to its X category's list and creates the list on the first reading for
    ''' that key. Negative readings are stored but never drawn, and they leave the running maximum
    ''' unchanged because it starts at 0.
    ''' </summary>
    Public Function AddPoint(ByVal XData As String, ByVal MDate As String, ByVal MValue As Single) As Boolean
        Try
            Dim oPoint As New PointData
            oPoint.MDate = MDate
            oPoint.MValue = MValue
            ' YData_Max is a UShort, so the value is rounded on assignment. A value above 65535
            ' throws here, the call returns False and the reading is not stored.
            If YData_Max < MValue Then YData_Max = MValue

            ' Several readings with the same key share one column and are spread evenly across it.
            If DrawPoint.ContainsKey(XData) Then
                DrawPoint(XData).Add(oPoint)
            Else
                Dim oArray As New List(Of PointData)
                oArray.Add(oPoint)
                DrawPoint.Add(XData, oArray)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same as AddPoint, but for the first overlay series; its values also raise the running
    ''' maximum.
    ''' </summary>
    Public Function Add_Avg_Line_Point1(ByVal XData As String, ByVal MDate As String, ByVal MValue As Single) As Boolean
        Try
            Dim oPoint As New PointData
            oPoint.MDate = MDate
            oPoint.MValue = MValue
            If YData_Max < MValue Then YData_Max = MValue

            If Draw_Avg_Line_Point1.ContainsKey(XData) Then
                Draw_Avg_Line_Point1(XData).Add(oPoint)
            Else
                Dim oArray As New List(Of PointData)
                oArray.Add(oPoint)
                Draw_Avg_Line_Point1.Add(XData, oArray)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same as Add_Avg_Line_Point1, for the second overlay series.
    ''' </summary>
    Public Function Add_Avg_Line_Point2(ByVal XData As String, ByVal MDate As String, ByVal MValue As Single) As Boolean
        Try
            Dim oPoint As New PointData
            oPoint.MDate = MDate
            oPoint.MValue = MValue
            If YData_Max < MValue Then YData_Max = MValue

            If Draw_Avg_Line_Point2.ContainsKey(XData) Then
                Draw_Avg_Line_Point2(XData).Add(oPoint)
            Else
                Dim oArray As New List(Of PointData)
                oArray.Add(oPoint)
                Draw_Avg_Line_Point2.Add(XData, oArray)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same as Add_Avg_Line_Point1, for the third overlay series.
    ''' </summary>
    Public Function Add_Avg_Line_Point3(ByVal XData As String, ByVal MDate As String, ByVal MValue As Single) As Boolean
        Try
            Dim oPoint As New PointData
            oPoint.MDate = MDate
            oPoint.MValue = MValue
            If YData_Max < MValue Then YData_Max = MValue

            If Draw_Avg_Line_Point3.ContainsKey(XData) Then
                Draw_Avg_Line_Point3(XData).Add(oPoint)
            Else
                Dim oArray As New List(Of PointData)
                oArray.Add(oPoint)
                Draw_Avg_Line_Point3.Add(XData, oArray)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same as Add_Avg_Line_Point1, for the fourth overlay series.
    ''' </summary>
    Public Function Add_Avg_Line_Point4(ByVal XData As String, ByVal MDate As String, ByVal MValue As Single) As Boolean
        Try
            Dim oPoint As New PointData
            oPoint.MDate = MDate
            oPoint.MValue = MValue
            If YData_Max < MValue Then YData_Max = MValue

            If Draw_Avg_Line_Point4.ContainsKey(XData) Then
                Draw_Avg_Line_Point4(XData).Add(oPoint)
            Else
                Dim oArray As New List(Of PointData)
                oArray.Add(oPoint)
                Draw_Avg_Line_Point4.Add(XData, oArray)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Appends the average for the next column index. No key is involved, so the caller must keep
    ''' the averages in step with the category order.
    ''' </summary>
    Public Function AddAVGPoint(ByVal MValue As Single) As Boolean
        Try
            AVGPoint.Add(MValue)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "Draw Graph"

    ''' <summary>
    ''' Repaints the whole bitmap from the stored data in a fixed order: background, title, legend,
    ''' border, plot area, axis labels, target band, grid and ticks, category labels, scatter dots,
    ''' overlay series, averages, and last the plot frame, so later layers cover earlier ones. It
    ''' must follow initializeGraphSheet. Any exception midway returns False and leaves the bitmap
    ''' partly drawn.
    ''' </summary>
    Public Function DrawGraph() As Boolean

        Try
            PictureMain.BackColor = PicColor
            oSolidBrush.Color = PicColor
            oG.FillRectangle(oSolidBrush, 0, 0, PictureMain.Width, PictureMain.Height)

            ' The margins and the hover maps are set anew at each draw, so the title band and the
            ' legend are added once and the tooltips follow the points drawn last.
            UBoundary = 20
            DBoundary = 50
            HPoint.Clear()
            HPoint_AVG.Clear()
            If ShowTitle Then
                oSolidBrush.Color = TitleBackColor
                oG.FillRectangle(oSolidBrush, 0, 0, PictureMain.Width, TitleHeight)
                UBoundary = UBoundary + TitleHeight

                'Drawing Title
                oSolidBrush.Color = TitleFontColor
                Dim oTitleFont As New Drawing.Font("Arial", TitleFontSize, FontStyle.Bold)
                ' The title is centred in the band: on a 400 px wide picture, a title 120 px wide
                ' starts at x = 200 - 60 = 140.
                Dim xTitle As Single = oG.MeasureString(Title, oTitleFont).Width
                xTitle = (PictureMain.Width / 2) - (xTitle / 2)
                Dim yTitle As Single = oG.MeasureString(Title, oTitleFont).Height
                yTitle = (TitleHeight / 2) - (yTitle / 2)
                oG.DrawString(Title, oTitleFont, oSolidBrush, xTitle, yTitle)
                oTitleFont.Dispose()
            End If

            If ShowLegend Then
                ' The extra 40 px of bottom margin leaves room for the legend box, which starts 34
                ' px above the bottom edge and is 300 by 22 px.
                DBoundary = DBoundary + 40
                Dim legend_height As Int16 = 28
                oPen.Color = Drawing.Color.Black
                oG.DrawRectangle(oPen, LBoundary - 3, PictureMain.Height - legend_height - 6, 300, 22)
                oSolidBrush.Color = PointColor

                ' A sample dot for the scatter series, then a sample square in AVGPointColor 108
                ' px to its right, each followed by its caption.
                oG.FillEllipse(oSolidBrush, LBoundary, PictureMain.Height - legend_height, 8, 8)

                Dim oLegFont As New Drawing.Font("Arial", 10, FontStyle.Regular)
                oSolidBrush.Color = Drawing.Color.Black
                oG.DrawString(BGLegend, oLegFont, oSolidBrush, LBoundary + 10, PictureMain.Height - legend_height - 4)

                oSolidBrush.Color = AVGPointColor
                oG.FillRectangle(oSolidBrush, LBoundary + 108, PictureMain.Height - legend_height, (PointSize2 * 2), (PointSize2 * 2))

                oSolidBrush.Color = Drawing.Color.Black
                oG.DrawString(BGAVGLegend, oLegFont, oSolidBrush, LBoundary + 118, PictureMain.Height - legend_height - 4)
                oLegFont.Dispose()

            End If

            If ShowBorder Then
                oPen.Color = Drawing.Color.Black
                oG.DrawRectangle(oPen, 0, 0, PictureMain.Width - 1, PictureMain.Height - 1)
            End If

            'Draw Rectangle

            oSolidBrush.Color = ChartColor
            ' Plot area between the four margins; YAxisPoint maps every data value into this
            ' rectangle.
            oG.FillRectangle(oSolidBrush, LBoundary, UBoundary, PictureMain.Width - (LBoundary + RBoundary), PictureMain.Height - (UBoundary + DBoundary))

            Dim oLabelFont As New Drawing.Font("Arial", 10, FontStyle.Bold)

            'Draw X Label
            Dim xXUnit As Single = ((PictureMain.Width - (LBoundary + RBoundary)) / 2) + LBoundary
            xXUnit = xXUnit - oG.MeasureString(XLabel, oLabelFont).Width / 2
            oSolidBrush.Color = UnitTitleColor
            If ShowLegend Then
                ' With a legend, the label goes 30 px below the X axis, above the legend box;
                ' without one, it goes 20 px above the bottom edge.
                oG.DrawString(XLabel, oLabelFont, oSolidBrush, xXUnit, YAxisPoint(0) + 30)
            Else
                oG.DrawString(XLabel, oLabelFont, oSolidBrush, xXUnit, PictureMain.Height - 20)
            End If

            'Draw Y Label
            Select Case YLabel_horizontal
                Case False
                    ' Vertical Y label: the middle of the plot height minus half the text length
                    ' gives the starting y, and the text runs top to bottom at x = 3.
                    Dim xYUnit As Single = ((PictureMain.Height - (UBoundary + DBoundary)) / 2) + UBoundary
                    xYUnit = xYUnit - oG.MeasureString(YLabel, oLabelFont).Width / 2
                    Dim oStringFormat As New StringFormat
                    oStringFormat.FormatFlags = StringFormatFlags.DirectionVertical
                    oG.DrawString(YLabel, oLabelFont, oSolidBrush, 3, xYUnit, oStringFormat)
                    oStringFormat.Dispose()
                Case True
                    ' Centred over the left margin, as the other labels are over their space.
                    Dim xYUnit As Single = (LBoundary / 2) - oG.MeasureString(YLabel, oLabelFont).Width / 2
                    Dim oStringFormat As New StringFormat
                    oG.DrawString(YLabel, oLabelFont, oSolidBrush, xYUnit, UBoundary - 20, oStringFormat)
                    oStringFormat.Dispose()
            End Select
            oLabelFont.Dispose()

            'Set scale
            Xscale_Max = DrawPoint.Count
            ' The axis comes from the running maximum collected by the Add methods. With IfFixMaxY,
            ' the data is ignored and YAixsMax is used.
            Yscale_Max = MaxY(YData_Max)

            ' Example: a 400 px wide picture with 50 px left and 20 px right margins and 5
            ' categories gives XPoint = 330 / 5 = 66 px per column.
            XPoint = (PictureMain.Width - (LBoundary + RBoundary)) / Xscale_Max
            ' Example: a 300 px high picture with margins of 20 and 50 and an axis maximum of 50
            ' gives YPoint = 230 / 50 = 4.6 px per unit.
            YPoint = (PictureMain.Height - (UBoundary + DBoundary)) / Yscale_Max

            ' The public field keeps the lowered value, so the band stays clamped in later draws
            ' even if the axis grows.
            If UTarget > Yscale_Max Then
                UTarget = Yscale_Max
            End If

            'Draw Target box
            oSolidBrush.Color = TargetColor
            ' The band runs from UTarget down to FTarget, and its height is positive only when
            ' FTarget is below UTarget. With YPoint 4.6, UTarget 40 and FTarget 10 give y values
            ' of 66 and 204, a band 138 px high.
            oG.FillRectangle(oSolidBrush, LBoundary, YAxisPoint(UTarget), PictureMain.Width - (LBoundary + RBoundary), YAxisPoint(FTarget) - YAxisPoint(UTarget))

            'Draw Y axis
            oSolidBrush.Color = LabelColor
            Dim iCountLabels As Int16
            ' Labels and grid lines go every YUnitLabel units from 0. The top value gets one only
            ' if it is a multiple of the step: a maximum of 50 with step 20 labels 0, 20 and 40.
            For iCountLabels = 0 To Yscale_Max Step YUnitLabel
                If YGrid = True Then
                    oPen.Color = GridColor
                    oG.DrawLine(oPen, LBoundary, YAxisPoint(iCountLabels), PictureMain.Width - RBoundary, YAxisPoint(iCountLabels))
                End If
                oPen.Color = AxisColor
                oG.DrawLine(oPen, LBoundary - 3, YAxisPoint(iCountLabels), LBoundary, YAxisPoint(iCountLabels))

                ' Each value is padded to three characters and drawn 28 px left of the axis and 6
                ' px above its grid line.
                oG.DrawString(iCountLabels.ToString.Trim.PadLeft(3, " "), oFont, oSolidBrush, LBoundary - 28, YAxisPoint(iCountLabels) - 6)

            Next

            Dim iCountTicks As Int16
            ' Xscale_Max + 1 vertical lines bound the columns, and each tick reaches 3 px below
            ' the X axis.
            For iCountTicks = 0 To Xscale_Max
                If XGrid = True Then
                    oPen.Color = GridColor
                    oG.DrawLine(oPen, (iCountTicks * XPoint) + LBoundary, YAxisPoint(Yscale_Max), (iCountTicks * XPoint) + LBoundary, YAxisPoint(0))
                End If
                oPen.Color = AxisColor
                oG.DrawLine(oPen, (iCountTicks * XPoint) + LBoundary, YAxisPoint(0), (iCountTicks * XPoint) + LBoundary, PictureMain.Height - (DBoundary - 3))

            Next

            'Draw Point
            Dim keys As Dictionary(Of String, List(Of PointData)).KeyCollection = DrawPoint.Keys
            Dim j As Int16
            j = 1

            For Each key As String In keys
                oSolidBrush.Color = LabelColor
                Dim keyWidth As Single = oG.MeasureString(key, oFont).Width
                ' A key narrower than its column is centred in it. A wider key is drawn only in
                ' every n-th column, where n is the number of columns it spans, starting from the
                ' first: a 50 px key in 20 px columns gives n = 3, so columns 1, 4 and 7 get
                ' labels.
                If keyWidth < XPoint Then
                    oG.DrawString(key, oFont, oSolidBrush, ((j * XPoint) + LBoundary) - (XPoint / 2) - (keyWidth / 2), YAxisPoint(0) + 6)
                ElseIf (j Mod Math.Ceiling(keyWidth / XPoint)) = 1 Then
                    oG.DrawString(key, oFont, oSolidBrush, ((j * XPoint) + LBoundary) - (XPoint / 2) - (keyWidth / 2), YAxisPoint(0) + 6)

                End If

                oSolidBrush.Color = PointColor
                ' Readings in a column are spaced evenly inside it: with XPoint 66 and two
                ' readings, xSpacing is 22, so the dots sit 22 and 44 px into the column.
                Dim xSpacing As Single = (XPoint / (DrawPoint(key).Count + 1))

                If Me.Draw_normal_GLU_type = 1 Then
                    ' Forced to 2, so each dot is 6 px across and AddHashTable registers a 4 by 4
                    ' px hover square at the dot's top-left corner.
                    PointSize = 2
                    Dim iCountOPointList As UInt16
                    For iCountOPointList = 1 To DrawPoint(key).Count()

                        Dim oPoint As PointData = DrawPoint(key)(iCountOPointList - 1)
                        Dim datamark As String
                        ' Only readings of 0 or more are drawn and get a tooltip.
                        If oPoint.MValue >= 0 Then
                            ' tool tip
                            datamark = oPoint.MDate & " " & oPoint.MValue.ToString


                            ' draw pic 
                            ' Readings above the axis maximum are pinned to the top edge while the
                            ' tooltip still shows the real value.
                            Select Case oPoint.MValue > Yscale_Max
                                Case True
                                    oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * iCountOPointList) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 3), (PointSize * 3))
                                    AddHashTable((LBoundary + (xSpacing * iCountOPointList) + (XPoint * (j - 1)) - PointSize), (YAxisPoint(Yscale_Max) - PointSize), datamark)
                                Case Else
                                    oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * iCountOPointList) + (XPoint * (j - 1)) - PointSize, YAxisPoint(oPoint.MValue) - PointSize, (PointSize * 3), (PointSize * 3))
                                    AddHashTable((LBoundary + (xSpacing * iCountOPointList) + (XPoint * (j - 1)) - PointSize), (YAxisPoint(oPoint.MValue) - PointSize), datamark)
                            End Select

                        End If
                    Next
                End If
                j = j + 1
            Next
            ' Overlay pass. Each value above 0 gets a 4 px dot, placed like the scatter dots and
            ' pinned to the top edge when above the axis, and adds an entry to AVGPoint_Temp. The
            ' entries are then joined by straight segments, and entry k is drawn at column k
            ' whichever key it came from.
            If Draw_Avg_Line_Point1.Count <> 0 Then
                AVGPoint_Temp.Clear()
                Dim keys_avg1 As Dictionary(Of String, List(Of PointData)).KeyCollection = Draw_Avg_Line_Point1.Keys
                j = 1

                For Each key As String In keys_avg1
                    oSolidBrush.Color = Drawing.Color.Red
                    Dim xSpacing As Single = (XPoint / (Draw_Avg_Line_Point1(key).Count + 1))

                    If Me.Draw_normal_GLU_type = 1 Then
                        PointSize = 2
                        Dim i As UInt16
                        For i = 1 To Draw_Avg_Line_Point1(key).Count()
                            If Draw_Avg_Line_Point1(key)(i - 1).MValue > 0 Then 'if data>0 redraw

                                Select Case Draw_Avg_Line_Point1(key)(i - 1).MValue > Yscale_Max
                                    Case True
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 2), (PointSize * 2))
                                    Case False
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Draw_Avg_Line_Point1(key)(i - 1).MValue) - PointSize, (PointSize * 2), (PointSize * 2))
                                End Select
                                ' Adds the column's first reading once for each reading drawn in
                                ' that column.
                                AVGPoint_Temp.Add(Draw_Avg_Line_Point1(key)(0).MValue)
                            End If

                        Next

                    End If
                    j = j + 1
                Next

                If Me.Draw_normal_GLU_type = 1 Then
                    oPen.Width = 2
                    oPen.Brush = Brushes.Red
                    oPen.Color = Color.Red
                    Dim i As Single
                    ' Each segment starts at column i's centre and ends PointSize2 short of column
                    ' i+1's centre. Clamping rewrites only the scratch list, which is cleared
                    ' before the next series.
                    For i = 0 To AVGPoint_Temp.Count - 1
                        Dim curpoint As Single
                        curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                        If i < AVGPoint_Temp.Count - 1 Then
                            If (AVGPoint_Temp(i) > 0) AndAlso (AVGPoint_Temp(i + 1) > 0) Then
                                If AVGPoint_Temp(i) > Yscale_Max Then AVGPoint_Temp(i) = Yscale_Max
                                If AVGPoint_Temp(i + 1) > Yscale_Max Then AVGPoint_Temp(i + 1) = Yscale_Max
                                oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(AVGPoint_Temp(i)), (curpoint) + XPoint, YAxisPoint(AVGPoint_Temp(i + 1)))
                            End If
                        End If
                    Next
                End If
            End If

            ' Second series, in green, drawn in the same steps as the first.
            If Draw_Avg_Line_Point2.Count <> 0 Then
                AVGPoint_Temp.Clear()
                Dim keys_avg As Dictionary(Of String, List(Of PointData)).KeyCollection = Draw_Avg_Line_Point2.Keys
                j = 1

                For Each key As String In keys_avg
                    oSolidBrush.Color = Drawing.Color.Green
                    Dim xSpacing As Single = (XPoint / (Draw_Avg_Line_Point2(key).Count + 1))

                    If Me.Draw_normal_GLU_type = 1 Then
                        PointSize = 2
                        Dim i As UInt16
                        For i = 1 To Draw_Avg_Line_Point2(key).Count()
                            If Draw_Avg_Line_Point2(key)(i - 1).MValue > 0 Then 'if data>0 redraw

                                Select Case Draw_Avg_Line_Point2(key)(i - 1).MValue > Yscale_Max
                                    Case True
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 2), (PointSize * 2))
                                    Case False
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Draw_Avg_Line_Point2(key)(i - 1).MValue) - PointSize, (PointSize * 2), (PointSize * 2))
                                End Select
                                AVGPoint_Temp.Add(Draw_Avg_Line_Point2(key)(0).MValue)
                            End If

                        Next

                    End If
                    j = j + 1
                Next

                If Me.Draw_normal_GLU_type = 1 Then
                    oPen.Width = 2
                    oPen.Brush = Brushes.Green
                    oPen.Color = Color.Green
                    Dim i As Single
                    For i = 0 To AVGPoint_Temp.Count - 1
                        Dim curpoint As Single
                        curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                        If i < AVGPoint_Temp.Count - 1 Then
                            If (AVGPoint_Temp(i) > 0) AndAlso (AVGPoint_Temp(i + 1) > 0) Then
                                If AVGPoint_Temp(i) > Yscale_Max Then AVGPoint_Temp(i) = Yscale_Max
                                If AVGPoint_Temp(i + 1) > Yscale_Max Then AVGPoint_Temp(i + 1) = Yscale_Max
                                oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(AVGPoint_Temp(i)), (curpoint) + XPoint, YAxisPoint(AVGPoint_Temp(i + 1)))
                            End If
                        End If
                    Next
                End If
            End If

            If Draw_Avg_Line_Point2.Count <> 0 Then
                AVGPoint_Temp.Clear()
                Dim keys_avg As Dictionary(Of String, List(Of PointData)).KeyCollection = Draw_Avg_Line_Point2.Keys
                j = 1

                For Each key As String In keys_avg
                    oSolidBrush.Color = Drawing.Color.Green
                    Dim xSpacing As Single = (XPoint / (Draw_Avg_Line_Point2(key).Count + 1))

                    If Me.Draw_normal_GLU_type = 1 Then
                        PointSize = 2
                        Dim i As UInt16
                        For i = 1 To Draw_Avg_Line_Point2(key).Count()
                            If Draw_Avg_Line_Point2(key)(i - 1).MValue > 0 Then 'if data>0 redraw

                                Select Case Draw_Avg_Line_Point2(key)(i - 1).MValue > Yscale_Max
                                    Case True
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 2), (PointSize * 2))
                                    Case False
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Draw_Avg_Line_Point2(key)(i - 1).MValue) - PointSize, (PointSize * 2), (PointSize * 2))
                                End Select
                                AVGPoint_Temp.Add(Draw_Avg_Line_Point2(key)(0).MValue)
                            End If

                        Next

                    End If
                    j = j + 1
                Next

                If Me.Draw_normal_GLU_type = 1 Then
                    oPen.Width = 2
                    oPen.Brush = Brushes.Green
                    oPen.Color = Color.Green
                    Dim i As Single
                    For i = 0 To AVGPoint_Temp.Count - 1
                        Dim curpoint As Single
                        curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                        If i < AVGPoint_Temp.Count - 1 Then
                            If (AVGPoint_Temp(i) > 0) AndAlso (AVGPoint_Temp(i + 1) > 0) Then
                                If AVGPoint_Temp(i) > Yscale_Max Then AVGPoint_Temp(i) = Yscale_Max
                                If AVGPoint_Temp(i + 1) > Yscale_Max Then AVGPoint_Temp(i + 1) = Yscale_Max
                                oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(AVGPoint_Temp(i)), (curpoint) + XPoint, YAxisPoint(AVGPoint_Temp(i + 1)))
                            End If
                        End If
                    Next
                End If
            End If

            ' Third series, in purple, drawn in the same steps.
            If Draw_Avg_Line_Point3.Count <> 0 Then
                AVGPoint_Temp.Clear()
                Dim keys_avg As Dictionary(Of String, List(Of PointData)).KeyCollection = Draw_Avg_Line_Point3.Keys
                j = 1

                For Each key As String In keys_avg
                    oSolidBrush.Color = Drawing.Color.Purple
                    Dim xSpacing As Single = (XPoint / (Draw_Avg_Line_Point3(key).Count + 1))

                    If Me.Draw_normal_GLU_type = 1 Then
                        PointSize = 2
                        Dim i As UInt16
                        For i = 1 To Draw_Avg_Line_Point3(key).Count()
                            If Draw_Avg_Line_Point3(key)(i - 1).MValue > 0 Then 'if data>0 redraw

                                Select Case Draw_Avg_Line_Point3(key)(i - 1).MValue > Yscale_Max
                                    Case True
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 2), (PointSize * 2))
                                    Case False
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Draw_Avg_Line_Point3(key)(i - 1).MValue) - PointSize, (PointSize * 2), (PointSize * 2))
                                End Select
                                AVGPoint_Temp.Add(Draw_Avg_Line_Point3(key)(0).MValue)
                            End If

                        Next

                    End If
                    j = j + 1
                Next

                If Me.Draw_normal_GLU_type = 1 Then
                    oPen.Width = 2
                    oPen.Brush = Brushes.Purple
                    oPen.Color = Color.Purple
                    Dim i As Single
                    For i = 0 To AVGPoint_Temp.Count - 1
                        Dim curpoint As Single
                        curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                        If i < AVGPoint_Temp.Count - 1 Then
                            If (AVGPoint_Temp(i) > 0) AndAlso (AVGPoint_Temp(i + 1) > 0) Then
                                If AVGPoint_Temp(i) > Yscale_Max Then AVGPoint_Temp(i) = Yscale_Max
                                If AVGPoint_Temp(i + 1) > Yscale_Max Then AVGPoint_Temp(i + 1) = Yscale_Max
                                oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(AVGPoint_Temp(i)), (curpoint) + XPoint, YAxisPoint(AVGPoint_Temp(i + 1)))
                            End If
                        End If
                    Next
                End If
            End If

            ' Fourth series, in dark red, drawn in the same steps.
            If Draw_Avg_Line_Point4.Count <> 0 Then
                AVGPoint_Temp.Clear()
                Dim keys_avg As Dictionary(Of String, List(Of PointData)).KeyCollection = Draw_Avg_Line_Point4.Keys
                j = 1

                For Each key As String In keys_avg
                    oSolidBrush.Color = Drawing.Color.DarkRed

                    Dim xSpacing As Single = (XPoint / (Draw_Avg_Line_Point4(key).Count + 1))

                    If Me.Draw_normal_GLU_type = 1 Then
                        PointSize = 2
                        Dim i As UInt16
                        For i = 1 To Draw_Avg_Line_Point4(key).Count()
                            If Draw_Avg_Line_Point4(key)(i - 1).MValue > 0 Then 'if data>0 redraw

                                Select Case Draw_Avg_Line_Point4(key)(i - 1).MValue > Yscale_Max
                                    Case True
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Yscale_Max) - PointSize, (PointSize * 2), (PointSize * 2))
                                    Case False
                                        oG.FillEllipse(oSolidBrush, LBoundary + (xSpacing * i) + (XPoint * (j - 1)) - PointSize, YAxisPoint(Draw_Avg_Line_Point4(key)(i - 1).MValue) - PointSize, (PointSize * 2), (PointSize * 2))
                                End Select
                                AVGPoint_Temp.Add(Draw_Avg_Line_Point4(key)(0).MValue)
                            End If

                        Next

                    End If
                    j = j + 1
                Next

                If Me.Draw_normal_GLU_type = 1 Then
                    oPen.Width = 2
                    oPen.Brush = Brushes.DarkRed
                    oPen.Color = Color.DarkRed
                    Dim i As Single
                    For i = 0 To AVGPoint_Temp.Count - 1
                        Dim curpoint As Single
                        curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                        If i < AVGPoint_Temp.Count - 1 Then
                            If (AVGPoint_Temp(i) > 0) AndAlso (AVGPoint_Temp(i + 1) > 0) Then
                                If AVGPoint_Temp(i) > Yscale_Max Then AVGPoint_Temp(i) = Yscale_Max
                                If AVGPoint_Temp(i + 1) > Yscale_Max Then AVGPoint_Temp(i + 1) = Yscale_Max
                                oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(AVGPoint_Temp(i)), (curpoint) + XPoint, YAxisPoint(AVGPoint_Temp(i + 1)))
                            End If
                        End If
                    Next
                End If
            End If

            ' Averages in scatter mode: a red square of side 2 × PointSize2, centred on its column
            ' and value, is pinned to the top edge when above the axis. Its hover entry shows the
            ' value as added.
            If Me.Draw_normal_GLU_type = 1 Then
                oPen.Width = 1
                oPen.Color = Color.Red
                Dim i As Single

                For i = 0 To AVGPoint.Count - 1

                    Dim curpoint As Single
                    curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                    ' An average of 0 or less gets no square and breaks the line on both sides.
                    If AVGPoint(i) > 0 Then
                        Select Case AVGPoint(i) > Yscale_Max

                            Case True
                                AddAVGHashTable(curpoint, YAxisPoint(Yscale_Max) - PointSize2, AVGPoint(i).ToString)
                                oG.FillRectangle(Brushes.Red, curpoint, YAxisPoint(Yscale_Max) - PointSize2, (PointSize2 * 2), (PointSize2 * 2))
                            Case Else
                                AddAVGHashTable(curpoint, YAxisPoint(AVGPoint(i)) - PointSize2, AVGPoint(i).ToString)
                                oG.FillRectangle(Brushes.Red, curpoint, YAxisPoint(AVGPoint(i)) - PointSize2, (PointSize2 * 2), (PointSize2 * 2))
                        End Select
                    End If

                    If i < AVGPoint.Count - 1 Then
                        If (AVGPoint(i) > 0) AndAlso (AVGPoint(i + 1) > 0) Then
                            ' Only the line's ends are clamped to the axis maximum; AVGPoint keeps
                            ' the values as added, for the tooltips and later draws.
                            oG.DrawLine(oPen, (curpoint) + PointSize2, YAxisPoint(Math.Min(AVGPoint(i), Yscale_Max)), (curpoint) + XPoint, YAxisPoint(Math.Min(AVGPoint(i + 1), Yscale_Max)))

                        End If


                    End If
                Next
            End If
            ' Text colours for the range-mode labels: blue for averages, black for max and min.
            oSolidBrush_AVG.Color = Drawing.Color.Blue

            oSolidBrush_Max.Color = Drawing.Color.Black
            oSolidBrush_Min.Color = Drawing.Color.Black


            ' Range mode. For each average index it draws a red marker at the max and a green
            ' marker at the min, each joined to the average by a 2 px stem and labelled with its
            ' value, then a blue square at the average if that is above 0. MaxGluPoint and
            ' minGluPoint need an entry for every AVGPoint index; a missing one throws and
            ' DrawGraph returns False partway.
            If Me.Draw_normal_GLU_type = 2 Then
                oSolidBrush.Color = AVGPointColor
                For i As Int16 = 0 To AVGPoint.Count - 1
                    Dim curpoint As Single
                    curpoint = LBoundary + (XPoint * i) + (XPoint / 2) - PointSize2
                    'draw triangle
                    PointSize = 0

                    oSolidBrush.Color = Color.Red
                    ' Three triangles side by side, each 2 × PointSize2 wide, form one marker 6 ×
                    ' PointSize2 wide centred on the column, which is 24 px with PointSize2 at 4.
                    oG.FillPolygon(oSolidBrush, getPointArry(curpoint, YAxisPoint(MaxGluPoint(i)), 0))
                    oG.FillPolygon(oSolidBrush, getPointArry_right(curpoint, YAxisPoint(MaxGluPoint(i)), 0))
                    oG.FillPolygon(oSolidBrush, getPointArry_left(curpoint, YAxisPoint(MaxGluPoint(i)), 0))
                    oPen.Color = Color.Red
                    oPen.Width = 2
                    ' PointSize is 0 here, so the stem starts 3 px above the average's position on
                    ' screen and runs up to the max.
                    oG.DrawLine(oPen, curpoint, YAxisPoint(AVGPoint(i)) + PointSize - 3, curpoint, YAxisPoint(MaxGluPoint(i)))
                    ' The label's y is worked out in data units, 4 × PointSize2 units above the
                    ' max (16 units with PointSize2 at 4), so its pixel gap changes with the axis
                    ' scale.
                    oG.DrawString(MaxGluPoint(i), oFont, oSolidBrush_Max, curpoint - (PointSize2 * 3), YAxisPoint(MaxGluPoint(i) + (PointSize2 * 4)))

                    PointSize = 0
                    oSolidBrush.Color = Color.Green
                    oG.FillPolygon(oSolidBrush, getPointArry(curpoint, YAxisPoint(minGluPoint(i)), 0))
                    oG.FillPolygon(oSolidBrush, getPointArry_right(curpoint, YAxisPoint(minGluPoint(i)), 0))
                    oG.FillPolygon(oSolidBrush, getPointArry_left(curpoint, YAxisPoint(minGluPoint(i)), 0))
                    oPen.Color = Color.Green
                    ' The min stem starts 3 px below the average's position on screen and runs
                    ' down to the min.
                    oG.DrawLine(oPen, curpoint, YAxisPoint(AVGPoint(i)) - PointSize + 3, curpoint, YAxisPoint(minGluPoint(i)))
                    ' The min label's top edge is at the min itself, so the label hangs below the
                    ' marker.
                    oG.DrawString(minGluPoint(i), oFont, oSolidBrush_Min, curpoint - (PointSize2 * 3), YAxisPoint(minGluPoint(i) - 0))

                    'draw avg
                    If AVGPoint(i) > 0 Then
                        oSolidBrush.Color = Color.Blue
                        PointSize = 3
                        oG.FillRectangle(oSolidBrush, (curpoint) - PointSize2, YAxisPoint(AVGPoint(i)) - PointSize2, (PointSize2 * 2), (PointSize2 * 2))
                        ' The hover entry shows the full value, while the drawn text is rounded.
                        AddAVGHashTable(curpoint, YAxisPoint(AVGPoint(i)) - PointSize2, AVGPoint(i).ToString)
                        ' Math.Round rounds halves to even, so an average of 120.5 is shown as
                        ' 120.
                        oG.DrawString(Math.Round(AVGPoint(i)), oFont, oSolidBrush_AVG, curpoint + (PointSize2 * 2), YAxisPoint(AVGPoint(i) + (PointSize2 * 2)))
                    End If


                    oPen.Color = Me.AVGPointColor
                Next

            End If

            oPen.Color = AxisColor
            ' The plot frame is drawn last, so dots and lines at the edges don't cover it.
            oG.DrawRectangle(oPen, LBoundary, UBoundary, PictureMain.Width - (LBoundary + RBoundary), PictureMain.Height - (UBoundary + DBoundary))
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
#End Region


#Region "Calculations"

    ''' <summary>
    ''' Axis maximum: YAixsMax when IfFixMaxY is True. Otherwise it is 200, 400 or 600, whichever is
    ''' the first that y is below, with a label step of 20, 25 or 50 to match; a maximum reading of
    ''' 250 gives 400 in steps of 25. Readings of 600 or more still get 600 and are pinned to the
    ''' top edge.
    ''' </summary>
    Private Function MaxY(ByVal y As Single) As UShort
        If IfFixMaxY Then
            MaxY = YAixsMax
        Else
            If y < 200 Then
                MaxY = 200
                YUnitLabel = 20
            ElseIf y >= 200 And y < 400 Then
                MaxY = 400
                YUnitLabel = 25
            Else
                MaxY = 600
                YUnitLabel = 50
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps a data value to a pixel y, with 0 at the plot's bottom edge and Yscale_Max at its top.
    ''' With height 300, margins 20 and 50 and YPoint 4.6, a value of 0 gives 250, 25 gives 135 and
    ''' 50 gives 20. It uses the YPoint from the latest DrawGraph.
    ''' </summary>
    Private Function YAxisPoint(ByVal y As Single) As Single
        Dim h As Single = PictureMain.Height - (UBoundary + DBoundary)
        Return UBoundary + (h - (y * YPoint))
    End Function

    ''' <summary>
    ''' Registers every pixel of a square 2 × PointSize on a side, with its top-left corner at (x,
    ''' y), under the given text. Coordinates are rounded to whole pixels. A pixel already taken
    ''' keeps its first text, so where dots overlap, the earlier dot's tooltip wins.
    ''' </summary>
    Private Sub AddHashTable(ByVal x As Single, ByVal y As Single, ByVal str As String)
        For i As UInt16 = 0 To (PointSize * 2) - 1
            For j As UInt16 = 0 To (PointSize * 2) - 1
                Dim opoint As New Point(x + i, y + j)
                If Not HPoint.Contains(opoint) Then
                    HPoint.Add(opoint, str)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same as AddHashTable, for the average squares, 2 × PointSize2 on a side, stored in
    ''' HPoint_AVG.
    ''' </summary>
    Private Sub AddAVGHashTable(ByVal x As Single, ByVal y As Single, ByVal str As String)
        For i As UInt16 = 0 To (PointSize2 * 2) - 1
            For j As UInt16 = 0 To (PointSize2 * 2) - 1
                Dim opoint As New Point(x + i, y + j)
                If Not HPoint_AVG.Contains(opoint) Then
                    HPoint_AVG.Add(opoint, str)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Corners of a triangle 2 × PointSize2 wide and high, as big as the average square, centred
    ''' on (x, y + yOffset) with its apex up; yOffset is in pixels, so 0 leaves it on the point.
    ''' </summary>
    Private Function getPointArry(ByVal x As Single, ByVal y As Single, ByVal yOffset As Single) As PointF()
        ' Corners of a triangle 2 × PointSize2 wide and high, with its apex up, centred on (x, y +
        ' yOffset); a yOffset of 0 leaves it on the point.
        y = y + yOffset
        Return New PointF() {New PointF(x - PointSize2, y + PointSize2), New PointF(x + PointSize2, y + PointSize2), New PointF(x, y - PointSize2)}
    End Function

    ''' <summary>
    ''' The same triangle just right of getPointArry's, so the three make one marker across the stem.
    ''' </summary>
    Private Function getPointArry_right(ByVal x As Single, ByVal y As Single, ByVal yOffset As Single) As PointF()
        Return getPointArry(x + (PointSize2 * 2), y, yOffset)
    End Function

    ''' <summary>
    ''' The same triangle just left of getPointArry's.
    ''' </summary>
    Private Function getPointArry_left(ByVal x As Single, ByVal y As Single, ByVal yOffset As Single) As PointF()
        Return getPointArry(x - (PointSize2 * 2), y, yOffset)
    End Function

    Private Sub PictureMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureMain.Click

    End Sub
    Private Sub PictureMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureMain.MouseMove
        ' Looks up the exact pixel under the cursor. Scatter tooltips win over average tooltips
        ' where both exist, and average text is coloured AVGPointColor. The label appears 26 px
        ' below the cursor.
        Dim opoint As New Point(e.X, e.Y)
        If HPoint.Contains(opoint) Then
            Label1.Text = HPoint(opoint).ToString()
            Label1.Location = New Point(MouseLabelX(e.X, Label1.Width), e.Y + 26)
            Label1.ForeColor = Color.Black
            Label1.Visible = True
        ElseIf HPoint_AVG.Contains(opoint) Then
            Label1.Text = HPoint_AVG(opoint).ToString()
            Label1.Location = New Point(MouseLabelX(e.X, Label1.Width), e.Y + 26)
            Label1.ForeColor = AVGPointColor
            Label1.Visible = True
        Else
            Label1.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Places the tooltip 30 px left of the cursor, and further left by however far it would pass
    ''' the picture's right edge. With width 400, the cursor at 380 and a 60 px label, the overrun
    ''' is 40, giving x = 310.
    ''' </summary>
    Private Function MouseLabelX(ByVal x As UShort, ByVal w As UShort) As Short
        Dim OverX As Integer = (x + w) - PictureMain.Width
        If OverX > 0 Then
            Return x - (30 + OverX)
        Else
            Return x - 30
        End If
    End Function

    ''' <summary>
    ''' Vertical counterpart: 26 px above the cursor when the label would pass the bottom edge,
    ''' otherwise 26 px below.
    ''' </summary>
    Private Function MouseLabelY(ByVal y As UShort, ByVal h As UShort) As Short
        Dim OverY As Integer = (y + h) - PictureMain.Height
        If OverY > 0 Then
            Return y - 26
        Else
            Return y + 26
        End If
    End Function

    ''' <summary>
    ''' Returns the bitmap as BMP file bytes by saving it to a temporary file, reading that file
    ''' back and deleting it. oGraph must exist, and nothing here catches a file-system error, so it
    ''' reaches the caller.
    ''' </summary>
    Public Function saveGraph() As Byte()
        Dim tempfilename As String = My.Computer.FileSystem.GetTempFileName()
        oGraph.Save(tempfilename, Imaging.ImageFormat.Bmp)
        Dim bytes() As Byte = My.Computer.FileSystem.ReadAllBytes(tempfilename)
        My.Computer.FileSystem.DeleteFile(tempfilename)
        Return bytes
    End Function

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub

    ''' <summary>
    ''' Appends one max/min pair for the next column index, matched index for index with AVGPoint in
    ''' the range mode.
    ''' </summary>
    Public Function Add_Max_Min_GLU_Point(ByVal MaxValue As Single, ByVal MinValue As Single) As Boolean
        Try
            MaxGluPoint.Add(MaxValue)
            minGluPoint.Add(MinValue)

        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
#End Region


End Class
