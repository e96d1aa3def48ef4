''' <summary>
''' Draws a range-and-average chart into an off-screen bitmap, which the control's PictureMain shows
''' on paint, and shows hover tooltips over the range bars. initializeChart must run first, because
''' it creates the bitmap, Graphics, pen, font and brush that clearData, DrawGraph and saveGraph
''' draw with. Callers add columns with AddPoint in left-to-right order and then call DrawGraph.
''' DrawGraph lays out the margins, picks the Y scale through MaxY, maps values to pixels through
''' YAxisPoint and fills HPoint with a map from pixels to tooltip text. The MouseMove handler reads
''' that map to show Label1, and clearData empties the data, the map and the running maximum.
''' </summary>
<Serializable()> _
<ComClass()> _
Public Class Thermo_RangeAVGChart

    ''' <summary>
    ''' DrawGraph overwrites this with the number of data columns, so the starting value of 3 is
    ''' never used for layout.
    ''' </summary>
    Private Xscale_Max As UInt16 = 3        '每節刻度間格
    Private Yscale_Max As UInt16 = 0        '每節間格刻度為
    Private YData_Max As UInt16 = 0         'largest Max added since clearData, the auto scale's input

    ''' <summary>
    ''' Width in pixels of one data column, set in DrawGraph as the plot width divided by the column
    ''' count.
    ''' </summary>
    Private XPoint As Single                '每一點的x位置
    ''' <summary>
    ''' Pixels per Y unit, set in DrawGraph as the plot height divided by the Y scale; YAxisPoint
    ''' depends on it.
    ''' </summary>
    Private YPoint As Single                '每一點的y位置

    ''' <summary>
    ''' DrawGraph resets this to 20 and then adds TitleHeight when the title is shown.
    ''' </summary>
    Private UBoundary As Single = 20        '表格上邊緣離frame 上緣
    Private DBoundary As Single = 50        '表格下邊緣離frame 上緣
    Private LBoundary As Single = 50        '表格左邊緣離frame 左緣
    Private RBoundary As Single = 20        '表格右邊緣離frame 左緣

    Public XGrid As Boolean = True          'X方向的坐標網是否要顯示
    Public YGrid As Boolean = True          'y方向的坐標網是否要顯示
    ''' <summary>
    ''' Used as the Step of the Y label loop, so with a scale of 600 and a step of 20 there are 31
    ''' labels, from 0 to 600.
    ''' </summary>
    Public YUnitLabel As UInt16 = 20        '每隔二個刻度 顯示一個長度的數值
    ''' <summary>
    ''' The band is filled from UTarget down to FTarget, so it only has positive height when FTarget
    ''' is below UTarget.
    ''' </summary>
    Public UTarget As UInt16                '目標值上限
    Public FTarget As UInt16                '目標值下限

    Public fontSize As Single = 8           '表格字型大小
    Public AVGPointSize As UInt16 = 3       'AVG 點大小
    Public RangeBarSize As UInt16 = 4       'Range bar 寬度
    Public ShowBorder As Boolean = True     '是否有邊線
    Public ShowTitle As Boolean = False     '是否有標題欄
    Public TitleHeight As UInt16 = 20       '標題欄高度
    Public TitleFontSize As UInt16 = 10     '標題字體大小
    Public Title As String = ""             '表格標題
    Public ShowLegend As Boolean = False    'X軸表格名稱是否顯示在圖表的下方 (ex. true 則名稱會顯示在圖表的右上方)
    Public XLabel As String = ""            'X denotes category names
    Public YLabel As String = ""            'Y denotes unit names

    Private IfInitializedSheet As Boolean = False       '圖表是不是已初使化
    ''' <summary>
    ''' True gives a Y scale of 600 / MaxyDivInteger; False derives the scale from the largest Max
    ''' added, through MaxY.
    ''' </summary>
    Public IfFixMaxY As Boolean = True
    'Color
    Public GridColor As System.Drawing.Color = Color.Peru '顏色設定
    Public AxisColor As System.Drawing.Color = Color.Black '顏色設定
    Public LabelColor As System.Drawing.Color = Color.Black   '顏色設定
    Public UnitTitleColor As System.Drawing.Color = Color.Black   '顏色設定
    Public PicColor As System.Drawing.Color = Color.LightGreen    '顏色設定
    Public ChartColor As System.Drawing.Color = Color.LightYellow '顏色設定
    Public TargetColor As System.Drawing.Color = Color.Yellow   '顏色設定
    Public RangeBarColor As System.Drawing.Color = Color.Blue   '顏色設定
    Public AVGPointColor As System.Drawing.Color = Color.Red    '顏色設定
    Public TitleBackColor As System.Drawing.Color = Color.Blue '顏色設定
    Public TitleFontColor As System.Drawing.Color = Color.White '顏色設定
    '畫面用系統變數
    Private oG As System.Drawing.Graphics           '畫布物件
    Private oGraph As System.Drawing.Bitmap         '畫紙物件
    Private oPen As System.Drawing.Pen              '筆桿物件
    Private oFont As System.Drawing.Font         '字型物件
    Private oSolidBrush As System.Drawing.SolidBrush    '顏料

    '滑鼠判斷
    Private HPoint As New Hashtable
    ''' <summary>
    ''' One column of the chart: its axis label, the top and bottom of the range bar, and the
    ''' average dot.
    ''' </summary>
    Private Structure PointData                 '資料物件型態
        Public XLabel As String                 'X軸名稱
        Public Max As Single                    '最大值
        Public Min As Single                    '最小值
        Public AVG As Single                    '平均值
    End Structure
    Private DataList As New List(Of PointData)  '資料

    '增加方法
    Public MaxyDivInteger As Single = 1

    '清繪圖面
    Public Function clearData() As Boolean
        ' Resetting the running maximum makes the auto scale in MaxY reflect only points added
        ' after this call.
        YData_Max = 0
        HPoint.Clear()
        DataList.Clear()

        ' Needs oG from initializeChart; the bitmap is painted over with PicColor and the data is
        ' gone until new AddPoint calls and a DrawGraph.
        oG.Clear(PicColor)
        oG.Flush()
        Invalidate()
        Return True
    End Function

    '初使化圖表
    Public Function initializeChart() As Boolean
        ' Any failure returns False and leaves IfInitializedSheet unchanged.
        Try
            '計算出 Graph 影像 的大小
            oGraph = New System.Drawing.Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
            '依 Graph 影像 設定Graphics物件
            oG = Graphics.FromImage(oGraph)

            '建立 Pen 物件
            oPen = New Pen(Color.Black)
            '建立 Font 物件
            oFont = New Font("Verdana", fontSize, FontStyle.Regular)
            '建立顏料
            oSolidBrush = New SolidBrush(Drawing.Color.Black)

            '設定 Box 大小
            PictureMain.Left = 0
            ' PictureMain fills the whole control, so bitmap pixels match the mouse coordinates
            ' used by the hover map.
            PictureMain.Top = 0
            PictureMain.Width = Me.Width
            PictureMain.Height = Me.Height

            oG.Flush()
            Invalidate()
            IfInitializedSheet = True
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Redraws the entire bitmap from DataList; the order of steps matters because later fills
    ''' paint over earlier ones, and the outer plot border is drawn last.
    ''' </summary>
    Public Function DrawGraph() As Boolean
        Try
            '--------------背景設定------------------
            '清空背景
            PictureMain.BackColor = PicColor
            oSolidBrush.Color = PicColor
            oG.FillRectangle(oSolidBrush, 0, 0, PictureMain.Width, PictureMain.Height)

            ' The top margin and the hover map are set anew at each draw, so the title band is added
            ' once and the tooltips follow the bars drawn last.
            UBoundary = 20
            HPoint.Clear()
            If ShowTitle = True Then
                '設定表頭
                oSolidBrush.Color = TitleBackColor
                oG.FillRectangle(oSolidBrush, 0, 0, PictureMain.Width, TitleHeight)
                UBoundary += TitleHeight

                Dim FontTitle As Drawing.Font
                Dim drawTitleX As Single
                Dim drawTitleY As Single
                oSolidBrush.Color = TitleFontColor
                FontTitle = New Drawing.Font("Arial", TitleFontSize, FontStyle.Bold)
                drawTitleX = oG.MeasureString(Title, FontTitle).Width
                ' Centres the title: for a 400 px wide box and a 100 px wide text, the text starts
                ' at 200 - 50 = 150.
                drawTitleX = (PictureMain.Width / 2) - (drawTitleX / 2)
                drawTitleY = oG.MeasureString(Title, FontTitle).Height
                drawTitleY = (TitleHeight / 2) - (drawTitleY / 2)
                oG.DrawString(Title, FontTitle, oSolidBrush, drawTitleX, drawTitleY)
                FontTitle.Dispose()
            End If

            If ShowBorder Then
                '畫外邊線
                oPen.Color = Color.Black
                oG.DrawRectangle(oPen, 0, 0, PictureMain.Width - 1, PictureMain.Height - 1)
            End If

            '畫背景擴颜色
            oSolidBrush.Color = ChartColor
            ' The plot area starts below the title band, because UBoundary has already grown by
            ' TitleHeight.
            oG.FillRectangle(oSolidBrush, LBoundary, UBoundary, PictureMain.Width - (LBoundary + RBoundary), PictureMain.Height - (UBoundary + DBoundary))

            '----從此到底是在寫內容 寫內容時 座標統一為0 (與視窗座標不一樣)-----------------------------
            Dim FontUnit As New Font("Arial", 10, FontStyle.Bold)   '單位字型
            Dim DrawHere As Single      '畫文字在指定的某個座標

            '將x單位畫下來
            DrawHere = (PictureMain.Width - (LBoundary + RBoundary)) / 2 + LBoundary
            DrawHere = DrawHere - (oG.MeasureString(XLabel, FontUnit).Width / 2)
            oSolidBrush.Color = UnitTitleColor

            If ShowLegend Then
                ' YAxisPoint(0) is the plot's bottom edge, UBoundary plus the plot height.
                oG.DrawString(XLabel, FontUnit, oSolidBrush, DrawHere, YAxisPoint(0) + 30)
            Else
                oG.DrawString(XLabel, FontUnit, oSolidBrush, DrawHere, PictureMain.Height - 20)
            End If

            '將y單位畫下來
            DrawHere = (PictureMain.Height - (UBoundary + DBoundary)) / 2 + UBoundary
            ' With vertical text, the measured width becomes the vertical length, so this centres
            ' the label along the plot height.
            DrawHere = DrawHere - (oG.MeasureString(YLabel, FontUnit).Width / 2)
            Dim myStringFormat As New StringFormat
            myStringFormat.FormatFlags = StringFormatFlags.DirectionVertical
            oG.DrawString(YLabel, FontUnit, oSolidBrush, 3, DrawHere, myStringFormat)
            FontUnit.Dispose()
            myStringFormat.Dispose()

            '標出邊界
            Xscale_Max = DataList.Count

            ' The scale must be fixed before XPoint, YPoint and every YAxisPoint call below.
            Yscale_Max = MaxY(YData_Max)

            XPoint = (PictureMain.Width - (LBoundary + RBoundary)) / Xscale_Max
            ' Example: Height 300 with margins 20 and 50 gives 230 px; a scale of 600 gives about
            ' 0.383 px per unit.
            YPoint = (PictureMain.Height - (UBoundary + DBoundary)) / Yscale_Max

            '標出Target區間
            oSolidBrush.Color = TargetColor
            ' The height is the pixel distance from UTarget down to FTarget.
            oG.FillRectangle(oSolidBrush, LBoundary, YAxisPoint(UTarget), PictureMain.Width - (LBoundary + RBoundary), YAxisPoint(FTarget) - YAxisPoint(UTarget))

            oSolidBrush.Color = LabelColor

            For I As Int16 = 0 To Yscale_Max Step YUnitLabel      '獨立畫y軸的間格線
                '畫坐標線
                If YGrid Then
                    oPen.Color = GridColor
                    oG.DrawLine(oPen, LBoundary, YAxisPoint(I), PictureMain.Width - RBoundary, YAxisPoint(I))
                End If

                '畫y軸格子邊線
                oPen.Color = AxisColor
                oG.DrawLine(oPen, LBoundary - 3, YAxisPoint(I), LBoundary, YAxisPoint(I))

                '將y區間內容畫出
                oG.DrawString(I.ToString.Trim.PadLeft(3, " "), oFont, oSolidBrush, LBoundary - 28, YAxisPoint(I) - 6)

            Next

            ' Runs Count+1 times to draw the column boundaries, including both plot edges; each
            ' tick goes 3 px below the plot.
            For I As Int16 = 0 To Xscale_Max
                '將x線間格線畫出來
                If XGrid Then
                    oPen.Color = GridColor
                    oG.DrawLine(oPen, (I * XPoint) + LBoundary, YAxisPoint(Yscale_Max), (I * XPoint) + LBoundary, YAxisPoint(0))
                End If
                '畫邊格線
                oPen.Color = AxisColor
                oG.DrawLine(oPen, (I * XPoint) + LBoundary, YAxisPoint(0), (I * XPoint) + LBoundary, PictureMain.Height - (DBoundary - 3))

            Next

            Dim x As Single
            For I As Int16 = 0 To DataList.Count - 1

                '畫x軸坐標標籤
                oSolidBrush.Color = LabelColor
                ' Labels narrower than a column are always drawn centred under it; wider labels go
                ' only to columns where I Mod ceil(width/XPoint) = 1, which thins crowded labels.
                ' Example: width 250 and XPoint 110 give 3, so columns 1, 4, 7 and so on.
                x = oG.MeasureString(DataList(I).XLabel, oFont).Width
                If x < XPoint Then
                    oG.DrawString(DataList(I).XLabel, oFont, oSolidBrush, ((I + 1) * XPoint) + LBoundary - (XPoint / 2) - (x / 2), YAxisPoint(0) + 6)
                ElseIf I Mod Math.Ceiling(x / XPoint) = 1 Then
                    oG.DrawString(DataList(I).XLabel, oFont, oSolidBrush, ((I + 1) * XPoint) + LBoundary - (XPoint / 2) - (x / 2), YAxisPoint(0) + 6)
                End If

                ' A column whose AVG is zero or below gets no bar, no tooltip and no dot.
                If DataList(I).AVG > 0 Then
                    oSolidBrush.Color = RangeBarColor
                    ' Bar centre is LBoundary + (I + 0.5) * XPoint; example: 330 px across 3
                    ' columns gives XPoint 110, so column 0 is centred at 105 and the bar is
                    ' RangeBarSize*2 wide.
                    oG.FillRectangle(oSolidBrush, ((I + 1) * XPoint) + LBoundary - (XPoint / 2) - RangeBarSize, YAxisPoint(DataList(I).Max), (RangeBarSize * 2), YAxisPoint(DataList(I).Min) - YAxisPoint(DataList(I).Max))

                    AddHashTable(((I + 1) * XPoint) + LBoundary - (XPoint / 2) - RangeBarSize, YAxisPoint(DataList(I).Max), YAxisPoint(DataList(I).Min) - YAxisPoint(DataList(I).Max), "Maximum:" & DataList(I).Max & vbNewLine & "Minimum:" & DataList(I).Min & vbNewLine & "Average:" & DataList(I).AVG)
                End If
            Next

            ' A separate pass after all bars, so the dots and connecting lines lie over every bar.
            For I As Int16 = 0 To DataList.Count - 1
                If DataList(I).AVG > 0 Then
                    oSolidBrush.Color = AVGPointColor
                    oG.FillEllipse(oSolidBrush, ((I + 1) * XPoint) + LBoundary - (XPoint / 2) - AVGPointSize, YAxisPoint(DataList(I).AVG) - AVGPointSize, AVGPointSize * 2, AVGPointSize * 2)

                    '畫點的連結線
                    oPen.Color = AVGPointColor
                    ' Lines join only neighbours that both have a positive AVG, so a skipped
                    ' column breaks the line.
                    If I < DataList.Count - 1 Then
                        If DataList(I + 1).AVG > 0 Then
                            oG.DrawLine(oPen, ((I + 1) * XPoint) + LBoundary - (XPoint / 2), YAxisPoint(DataList(I).AVG), ((I + 2) * XPoint) + LBoundary - (XPoint / 2), YAxisPoint(DataList(I + 1).AVG))
                        End If
                    End If


                End If
            Next

            '畫外邊線
            oPen.Color = AxisColor
            oG.DrawRectangle(oPen, LBoundary, UBoundary, PictureMain.Width - (LBoundary + RBoundary), PictureMain.Height - (UBoundary + DBoundary))

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Maps each pixel of a bar rectangle to its tooltip text; h is the bar height in pixels.
    ''' </summary>
    Private Sub AddHashTable(ByVal x As Single, ByVal y As Single, ByVal h As Single, ByVal str As String)
        Dim iPoint As Drawing.Point

        ' A bar under half a pixel tall gets no hover area.
        If h < 0.5 Then Exit Sub

        For AddX As UInt16 = 0 To (RangeBarSize * 2) - 1
            For AddY As UInt16 = 0 To h - 1
                iPoint = New Drawing.Point(x + AddX, y + AddY)
                ' A pixel that is already mapped keeps its first text, so where bars overlap the
                ' earlier column wins.
                If Not HPoint.Contains(iPoint) Then
                    HPoint.Add(iPoint, str)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns a data value into a bitmap Y coordinate, with 0 at the plot bottom and the scale value
    ''' at the top; example: h 230, YPoint 0.383, y 300 gives 20 + 230 - 115 = 135.
    ''' </summary>
    Private Function YAxisPoint(ByVal y As Single) As Single
        Dim h As Single
        h = PictureMain.Height - (UBoundary + DBoundary)
        YAxisPoint = UBoundary + (h - (y * YPoint))
    End Function

    Private Sub BG_RangeAVGChart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub BG_RangeAVGChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Shows the bitmap once initializeChart has created it; otherwise a centred placeholder
        ' label covers the control.
        If Not IsNothing(oGraph) Then
            lblDesc.Visible = False
            PictureMain.Image = oGraph
            PictureMain.Visible = True
        Else
            lblDesc.Left = 0
            lblDesc.Top = 0
            lblDesc.Width = Me.Width
            lblDesc.Height = Me.Height
            lblDesc.Text = "BG_RangeAVGChar Control - " & vbCrLf & vbCrLf & "Not Initialized (or) No graph to display"
            lblDesc.TextAlign = ContentAlignment.MiddleCenter
            lblDesc.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the top of the Y axis; example: 600 / 2 gives 300 in fixed mode.
    ''' </summary>
    Private Function MaxY(ByVal y As Single) As UInt16
        'y是要繪的Yscale_MAX 用到
        If IfFixMaxY Then
            MaxY = 600 / MaxyDivInteger

        Else
            '取整數最大測試機台及最大測試片數
            Dim wholeMax As UInt16 = y
            ' Auto mode rounds up to the next leading digit: 347 gives lead digit 3 and length 3,
            ' so "4" & "00" = 400; 95 gives "10" & "0" = 100; 0 gives 1.
            Dim leadDigit As UInt16 = CInt(Mid(wholeMax.ToString, 1, 1))
            MaxY = CInt(leadDigit + 1 & StrDup(wholeMax.ToString.Length - 1, "0"))
        End If
    End Function

    ''' <summary>
    ''' Appends one column in call order; Min and Max are stored as given, and DrawGraph uses them
    ''' as the bar's bottom and top.
    ''' </summary>
    Public Function AddPoint(ByVal MXLabel As String, ByVal MMax As Single, ByVal MMin As Single, ByVal MAVG As Single) As Boolean
        Try
            ' YData_Max tracks the largest Max added since the last clearData. It is used as the
            ' input for the auto scale. It is a UInt16, so fractions round, and a Max above 65535
            ' throws. In that case AddPoint returns False without adding the point.
            If MMax > YData_Max Then YData_Max = MMax
            Dim PD As PointData
            With PD
                .XLabel = MXLabel
                .Max = MMax
                .Min = MMin
                .AVG = MAVG
            End With
            DataList.Add(PD)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub PictureMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureMain.Click

    End Sub

    ''' <summary>
    ''' Looks up the exact pixel under the cursor, so only pixels registered by AddHashTable during
    ''' the last DrawGraph show a tooltip.
    ''' </summary>
    Private Sub PictureMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureMain.MouseMove

        Dim iPoint As New Drawing.Point(e.X, e.Y)
        If HPoint.Contains(iPoint) Then
            Label1.Text = HPoint(iPoint).ToString
            ' The tooltip sits 26 px below the cursor, and MouseLabelX keeps it from running past
            ' the right edge.
            Label1.Location = New Drawing.Point(MouseLabelX(e.X, Label1.Width), e.Y + 26)
            Label1.ForeColor = Color.Black
            Label1.Visible = True
        Else
            Label1.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Puts the label 30 px left of the cursor and shifts it further left by any overflow; example:
    ''' x 380, w 60, width 400 gives an overflow of 40, so 380 - 70 = 310.
    ''' </summary>
    Private Function MouseLabelX(ByVal x As UInt16, ByVal w As UInt16) As Int16
        Dim i As Int32
        i = x + w - PictureMain.Width
        If i > 0 Then
            MouseLabelX = x - (30 + i)
        Else
            MouseLabelX = x - 30
        End If
    End Function

    'Save Graph as Bitmap
    ' Return Bytes Stream
    Public Function saveGraph() As Byte()
        ' Goes through a temporary file to get the BMP encoding of the current bitmap, then
        ' deletes the file; oGraph must already exist from initializeChart.
        Dim mytempfile As String = My.Computer.FileSystem.GetTempFileName()
        oGraph.Save(mytempfile, Imaging.ImageFormat.Bmp)

        Dim os As Byte()
        os = My.Computer.FileSystem.ReadAllBytes(mytempfile)

        My.Computer.FileSystem.DeleteFile(mytempfile)
        Return os
    End Function


End Class
