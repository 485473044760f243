Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar


''' <summary>
''' Draws one row per distinct RowIdentifier across a 24-hour axis, with each event as a rounded
''' gradient bar. Drawing goes to off-screen bitmaps, which are shown in PictureBox1 (chart) and
''' PictureBox2 (legend) or kept for export.
''' </summary>
Public Class MultiBarChart

    ''' <summary>
    ''' The following Region of code allows users to customise the chart.  Each of the following properties
    ''' can be set programatically or in form design view.
    ''' </summary>
#Region "Customisation properties"

    Public Property VerticalAxisNames() As Boolean
        Get
            Return bVerticalXAxisNames
        End Get
        Set(ByVal Value As Boolean)
            bVerticalXAxisNames = Value
        End Set
    End Property

    Public Property ScaleBarHeight() As Boolean
        Get
            Return bScaleableBarheight
        End Get
        Set(ByVal Value As Boolean)
            bScaleableBarheight = Value
        End Set
    End Property

    Public Property MaxRowDisplay() As Integer
        Get
            Return iMaxDisplayPerPage
        End Get

        Set(ByVal Value As Integer)
            ' Used as the divisor for row height and as the page size for paging, so it must be
            ' above 0.
            iMaxDisplayPerPage = Value
        End Set
    End Property

    ''' <summary>Font to draw lables on the chart with (7,8,9)..</summary>
    Public Property HeaderFont() As String
        Get
            Return sHeaderFont
        End Get
        Set(ByVal Value As String)
            sHeaderFont = Value
            ' The header size stays at 10 pt; drawing may shrink it for a while for vertical
            ' names.
            fFontTitles = New Font(sHeaderFont, 10, FontStyle.Regular)
        End Set
    End Property

    ''' <summary>
    ''' Font to draw custom labels 
    ''' </summary>
    Public Property SmallFont() As String
        Get
            Return sSmallFont
        End Get
        Set(ByVal Value As String)
            sSmallFont = Value
            fFont = New Font(sSmallFont, sFontSize, FontStyle.Regular)
        End Set
    End Property

    ' Set chart title
    Public Property ChartTitle() As String
        Get
            Return sTitle_String
        End Get
        Set(ByVal Value As String)
            sTitle_String = Value
        End Set
    End Property

    'This sets the colour of the chart outer border.  Just check out the Systems colour list
    Public Property AxisColour() As Pen
        Get
            Return pAxiscolour
        End Get
        Set(ByVal Value As Pen)
            ' This pen outlines axes, hour ticks, row-name boxes, shading bands and legend boxes.
            pAxiscolour = Value
        End Set
    End Property

    'Switch that turns the parralell boxes on and off
    Public Property DrawChartBackBoxes() As Boolean
        Get
            Return bDrawChartBackBoxes
        End Get
        Set(ByVal Value As Boolean)
            bDrawChartBackBoxes = Value
        End Set
    End Property


    'The following gives you direct control of the y gap between bars.
    '   or you could like try around with this value to see what you like.
    Public Property YBarSpacing() As Integer
        Get
            Return iYBarBuffer
        End Get
        Set(ByVal Value As Integer)
            ' Each bar starts this many pixels below its row top and is this much shorter than the
            ' row.
            iYBarBuffer = Value
        End Set
    End Property

    'This property specifies the angle of the bar rectangle arc
    Public Property RectangleArc() As Integer
        Get
            Return iRectangleArc
        End Get
        Set(ByVal Value As Integer)
            ' Used as the width and height in pixels of each corner arc, not as an angle; narrow
            ' shapes fall back to 1.
            iRectangleArc = Value
        End Set
    End Property

    'Choose the font size.  Good size for purpose.
    Public Property FontSize() As Single
        Get
            Return sFontSize
        End Get
        Set(ByVal Value As Single)
            ' fFont is rebuilt from this on every base-grid draw, so the new size applies from the
            ' next redraw.
            sFontSize = Value
        End Set
    End Property

    Public Property OpeningTime() As Date
        Set(ByVal Value As Date)
            dSchoolOpenTime = Value
        End Set
        Get
            Return dSchoolOpenTime
        End Get
    End Property

    Public Property ClosingTime() As Date
        Set(ByVal Value As Date)
            dSchoolCloseTime = Value
        End Set
        Get
            Return dSchoolCloseTime
        End Get
    End Property

    Public Property showOpeningHours() As Boolean
        Set(ByVal Value As Boolean)
            ' Also adds a legend slot for the shading key. ClearDataRows turns this off.
            bShowSchoolHours = Value
        End Set
        Get
            Return bShowSchoolHours
        End Get
    End Property

    'The following property renames the Night Rate key.
    Public Property nightRateName() As String
        Get
            Return _nightRateName
        End Get
        Set(ByVal value As String)
            _nightRateName = value
        End Set
    End Property

    Public Property OpeningClosingMaskText() As String
        'This property specifies the Text that appears in the night shaded area.
        Get
            Return sOpenClosedTitleText
        End Get
        Set(ByVal Value As String)
            ' Drawn in the top margin above each shaded band.
            sOpenClosedTitleText = Value
        End Set
    End Property
#End Region

    Private m_DataRows As New List(Of clsDataRow)                 'Contains all of the student/staff data
    Private m_lUniqueDays As New List(Of String)            'List of Single days for the filter
    Private m_lUniqueUsers As New List(Of String)            'List of users from data table
    Private m_lUniqueKeys As New List(Of clsKeyData)            'List of the Legends for the charts

    Private sTitle_String As String = ""

    Private pAxiscolour As Pen = Pens.Black         'Holds the colour of the axis lines on the bargraph
    Private PAxisBackColour As Pen = Pens.DarkGray          'This is the colour of the vertical back lines

    Private bGradientBrush As LinearGradientBrush
    Private pDataBorderPen As Pen
    Private bDrawChartBackBoxes As Boolean = True           'Switch that turns the parallel boxes on and off
    Private bAlpha25gray As New SolidBrush(Color.FromArgb(32, 128, 128, 128))
    Private bAlpha50gray As New SolidBrush(Color.FromArgb(64, 128, 128, 128))

    Private iAxisOffsetFromTopAndBottom As Integer = 30
    Private iYBarBuffer As Integer = 10                 'Vertical gap in pixels between bars

    'Specifies the angle of the bar rectangle arc
    Private iRectangleArc As Integer = 8

    'Set up specific font for the Graph
    Private bFontColour As Brush = Brushes.Black
    Private sFontSize As Single = 8
    Private sSmallFont As String = "Arial"
    Private sHeaderFont As String = "Arial"
    Private fFont As Font = New Font(sSmallFont, sFontSize, FontStyle.Regular)
    Private fFontTitles As Font = New Font(sHeaderFont, 10, FontStyle.Regular)


    'Gap between each graph title set to 20 pixels to avoid repetition of graph title 
    Dim iChartKeyBuffer As Integer = 20

    Private bShowSchoolHours As Boolean = False
    Private dSchoolOpenTime As Date = "09:00:00"                'Times School Open/closes
    Private dSchoolCloseTime As Date = "16:00:00"
    Private sOpenClosedTitleText As String = ""
    Private bScaleableBarheight As Boolean = False
    Private bVerticalXAxisNames As Boolean = False

    'NIGHT SHADED AREAS GET DRAWn on 1ST AND LAST BAR OF EACH BAR CHART

    Private nightShadeKeyColor As Color = Color.FromArgb(80, 0, 0, 0)

    Private nightShadeltColor As Color = Color.FromArgb(64, 0, 0, 0)
    Private nightShadedrkColor As Color = Color.FromArgb(96, 0, 0, 0)

    Private m_GraphBitmap As Bitmap = Nothing
    Private m_LegendBitmap As Bitmap = Nothing

    Private iMaxDisplayPerPage As Integer = 5           'This displays the maximum number of lessons per page
    Private iDisplayIndex As Integer = 0                'Stores the index to the 1st value of iMaxDisplayIndex
    Private bUpdatingChart As Boolean = False
    Private _nightRateName As String
#Region "List, clear and update routines"
    Public Sub ClearDataRows()
        'Remove an items from the chart, chart needs to be cleared and redrawn.
        m_DataRows.Clear()
        ' Clearing also turns opening-hours shading off, so set showOpeningHours again after
        ' reloading.
        bShowSchoolHours = False

        'If there is no data we don't need a scroll bar and we should set its index to 0
        vsScroll.Enabled = False
        iDisplayIndex = 0
        vsScroll.Value = 0

        UpdateChart()
    End Sub

    Public Sub AddDataRow(ByVal p_DataRow As clsDataRow, ByVal b_DrawChartAfter As Boolean)
        'Multiple Data Row items are stored as a seperate events rather than overriding the previously existing events 
        'with current/lastest events.
        m_DataRows.Add(p_DataRow)
        ' Passing False lets a caller add many rows and then call UpdateChart once.
        If b_DrawChartAfter Then
            UpdateChart()
        End If

    End Sub

    Public Sub UpdateChart()

        ' The unique lists must be rebuilt before DrawGraph, which reads them for rows and legend.
        ' The flag stops the date selector handler drawing part-way through.
        bUpdatingChart = True
        ' Re-calculate all of the items which we draw additional controls from.
        CalcUniqueUsers()
        CalcUniqueKeys()
        CalcUniqueDays()

        ' Draw the chart
        DrawGraph()
        bUpdatingChart = False

    End Sub

    Private Sub CalcUniqueDays()
        'Identifies every possible date from the dataset.
        Dim xNode As DevComponents.AdvTree.Node
        m_lUniqueDays.Clear()
        If m_DataRows.Count > 0 Then
            ' Build list of candidate days...
            For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                If m_lUniqueDays.Contains(m_DataRows(iDataIndex).DateOfEvents) = False Then
                    m_lUniqueDays.Add(m_DataRows(iDataIndex).DateOfEvents)
                End If
            Next
            m_lUniqueDays.Sort()

            For iDayIndex As Integer = 0 To m_lUniqueDays.Count - 1
                xNode = New DevComponents.AdvTree.Node
                xNode.Name = m_lUniqueDays(iDayIndex)
                Try
                    xNode.Text = CDate(m_lUniqueDays(iDayIndex)).ToString("dddd, dd MMMM yyyy")
                Catch ex As Exception
                    xNode.Text = m_lUniqueDays(iDayIndex)
                End Try

                xNode = Nothing
            Next
        End If
    End Sub

    Private Sub CalcUniqueUsers()
        'Rebuilds the list of users - Catagories on the X axis
        m_lUniqueUsers.Clear()
        For iDataIndex As Integer = 0 To m_DataRows.Count - 1
            If m_lUniqueUsers.Contains(m_DataRows(iDataIndex).RowIdentifier) = False Then
                m_lUniqueUsers.Add(m_DataRows(iDataIndex).RowIdentifier)
            End If
        Next

        ' Chart rows appear in this text order, not in the order rows were added. Several data
        ' rows with the same RowIdentifier share one chart row.
        m_lUniqueUsers.Sort()
    End Sub

    Private Sub CalcUniqueKeys()
        'Rebuilds the list of KEY definitions by using the lessons and class names for each of the events in the data set
        'm_lUniqueKeys is a list of keyData class, 
        'Class object allows equality between two classes.
        'Key names are sorted in ascending order
        m_lUniqueKeys.Clear()

        Dim unKeyClass As New clsKeyData

        For iDataIndex As Integer = 0 To m_DataRows.Count - 1
            ' Contains uses clsKeyData.Equals, giving one legend entry per distinct name and
            ' colour pair. The same name with other colours gives a second entry.
            unKeyClass = New clsKeyData()
            unKeyClass.m_keyname = m_DataRows(iDataIndex).KeyName

            unKeyClass.m_1stColour = m_DataRows(iDataIndex).BarColour1
            unKeyClass.m_2ndColour = m_DataRows(iDataIndex).BarColour2

            ' Adds only if object is unique.
            If Not m_lUniqueKeys.Contains(unKeyClass) Then
                m_lUniqueKeys.Add(unKeyClass)
            End If
            unKeyClass = Nothing

        Next

        Try
            Dim comparison As Comparison(Of clsKeyData) = AddressOf SortKeyNames

            ' Sorted by name ignoring case; SortKeyNames puts Nothing entries first.
            m_lUniqueKeys.Sort(comparison)

        Catch ex As Exception

        End Try
       
    End Sub

    Private Function SortKeyNames(ByVal x As clsKeyData, ByVal y As clsKeyData) As Integer

        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is nothing and y is nothing, they're equal. 
                Return 0
            Else
                ' If x is nothing and y is not nothing, y is greater. 
                Return -1
            End If
        Else
            ' If x is not nothing...
            '
            If y Is Nothing Then
                ' ...and y is nothing, x is greater.
                Return 1
            Else

                Return System.String.Compare(x.m_keyname, y.m_keyname, True)

            End If
        End If
    End Function
#End Region

    ''' <summary>
    ''' The 30 px margin is kept on all four sides, and the plot is split into 24 equal hour
    ''' columns. A width of 831 gives (831 - 60) / 24 = 32.125 px per hour.
    ''' </summary>
    Private Sub DrawBaseGraphDetail(ByRef gGraphicsHandle As Graphics, ByVal sizeToDraw As Size)
        'This function sets up the settings for drawing the graph - Axis Colours, Arrows, Tickmarks and burst icons.
        gGraphicsHandle.FillRectangle(Brushes.White, 0, 0, sizeToDraw.Width, sizeToDraw.Height)

        ' Size for drawing, where X axis is split by hour.
        Dim pXAxis As PointF = New Point(CInt(iAxisOffsetFromTopAndBottom), CInt(iAxisOffsetFromTopAndBottom))
        Dim pYAxis As PointF = New Point(CInt(iAxisOffsetFromTopAndBottom), CInt(sizeToDraw.Height - iAxisOffsetFromTopAndBottom))

        ' This first line is the left vertical axis. pXAxis is then moved so the second call draws
        ' the bottom horizontal axis.
        gGraphicsHandle.DrawLine(pAxiscolour, pXAxis, pYAxis)

        'Draws Y-Axis
        pXAxis.X = sizeToDraw.Width - iAxisOffsetFromTopAndBottom
        pXAxis.Y = sizeToDraw.Height - iAxisOffsetFromTopAndBottom

        'Draws X-Axis.
        gGraphicsHandle.DrawLine(pAxiscolour, pXAxis, pYAxis)

        'Determines the horizontal gap between consecutive data/hour 
        Dim dbXStep As Double = (sizeToDraw.Width - (iAxisOffsetFromTopAndBottom * 2)) / 24

        bFontColour = New SolidBrush(Color.Black)

        ' Runs 0 to 24 inclusive so the closing 24:00 tick and label are drawn; shaded boxes are
        ' only drawn for 0 to 23.
        For iHourCount As Integer = 0 To 24          'Loops through the graph displaying each consecutive hours
            pXAxis.X = iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep)
            pXAxis.Y = sizeToDraw.Height - iAxisOffsetFromTopAndBottom
            pYAxis.X = iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep)
            pYAxis.Y = sizeToDraw.Height - iAxisOffsetFromTopAndBottom + 10          'Reference line draws 10px below X axis
            gGraphicsHandle.DrawLine(pAxiscolour, pXAxis, pYAxis)            'Draws the reference lines X axis (Time)

            If iHourCount <> 0 Then                 'Draws the vertical background lines

                pXAxis.X = iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep)
                pXAxis.Y = sizeToDraw.Height - iAxisOffsetFromTopAndBottom - 1
                pYAxis.X = iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep)
                pYAxis.Y = iAxisOffsetFromTopAndBottom
                gGraphicsHandle.DrawLine(PAxisBackColour, pXAxis, pYAxis)
            End If

            'Fills alternating shaded boxes between each vertical section
            If iHourCount < 24 AndAlso bDrawChartBackBoxes = True Then
                pXAxis.X = iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep) + 1
                pXAxis.Y = iAxisOffsetFromTopAndBottom
                pYAxis.X = dbXStep - 2
                pYAxis.Y = sizeToDraw.Height - (iAxisOffsetFromTopAndBottom * 2) - 1
                ' Odd hours get the darker fill (alpha 64 against 32).
                If iHourCount Mod 2 <> 0 Then
                    gGraphicsHandle.FillRectangle(bAlpha50gray, pXAxis.X, pXAxis.Y, pYAxis.X, pYAxis.Y)
                Else
                    gGraphicsHandle.FillRectangle(bAlpha25gray, pXAxis.X, pXAxis.Y, pYAxis.X, pYAxis.Y)
                End If
            End If

            'The following formats drawn times
            Dim sTimedescription As String
            If iHourCount < 10 Then
                sTimedescription = "0" + iHourCount.ToString + ":00"
            ElseIf iHourCount < 20 Then
                sTimedescription = iHourCount.ToString + ":00"
            Else
                sTimedescription = iHourCount.ToString + ":00"
            End If

            'This function auto resizes the text depending on the chart width.

            If sizeToDraw.Width < 800 Then
                ' The label font steps down with width: under 800 gives 7 pt, under 700 gives 6,
                ' under 600 gives 5, and under 500 gives 4.
                fFont = New Font(sSmallFont, 7, FontStyle.Regular)
                'if width < 700 then value is 6 for all fonts
                If sizeToDraw.Width < 700 Then
                    fFont = New Font(sSmallFont, 6, FontStyle.Regular)
                    'if width < 600 then value is 5 for all fonts
                    If sizeToDraw.Width < 600 Then
                        fFont = New Font(sSmallFont, 5, FontStyle.Regular)
                        'if width < 500 then minimum value is 4 for all fonts
                        If sizeToDraw.Width < 500 Then
                            fFont = New Font(sSmallFont, 4, FontStyle.Regular)
                        End If
                    End If
                End If
            End If

            Dim szTextSize As SizeF = gGraphicsHandle.MeasureString(sTimedescription, fFont)
            ' Odd-hour labels sit 7 px lower than even ones so neighbouring labels do not collide
            ' on narrow charts.
            If iHourCount Mod 2 <> 0 Then
                'Draws the text on to the X axis
                gGraphicsHandle.DrawString(sTimedescription, fFont, bFontColour, CType(iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep) - (szTextSize.Width / 2), Single), sizeToDraw.Height - iAxisOffsetFromTopAndBottom + 15)
            Else
                'Draws the text on to the X axis
                gGraphicsHandle.DrawString(sTimedescription, fFont, bFontColour, CType(iAxisOffsetFromTopAndBottom + (iHourCount * dbXStep) - (szTextSize.Width / 2), Single), sizeToDraw.Height - iAxisOffsetFromTopAndBottom + 8)
            End If
            ' fFont is shared with the legend, so it is restored to FontSize after each label. A
            ' FontSize change takes effect here.
            fFont = New Font(sSmallFont, sFontSize, FontStyle.Regular)

            If iHourCount = 0 Then                  'Draws the chart title at top of every chart
                szTextSize = gGraphicsHandle.MeasureString(sTitle_String, fFontTitles)
                gGraphicsHandle.DrawString(sTitle_String, fFontTitles, bFontColour, CType((sizeToDraw.Width / 2) - szTextSize.Width / 2, Single), CType((iAxisOffsetFromTopAndBottom / 2) - szTextSize.Height / 2, Single))
            End If
        Next
    End Sub

    Private Function DrawGraph(Optional ByVal isDrawForExport As Boolean = False, Optional ByVal widthToDraw As Integer = 0, Optional ByVal heightToDraw As Integer = 0) As Boolean
        ' This function generates the bar charts and draws them into the appropriate scale.
        'If no width/height is specified use whole chart
        If widthToDraw = 0 Then widthToDraw = PictureBox1.Width

        ' If no height is specified use whole chart.  Changed so the graph uses 90% height of display.
        Dim fixedlegendHeight As Integer = 40       'This is the minimum size of the legend
        Dim isLegendFixedHeight As Boolean = False 'So that pixels do not overlap when exporting to jpeg in non full screen mode

        If heightToDraw = 0 Then
            heightToDraw = PictureBox1.Height
        Else
            ' Export heights over 800 px (where 5% is more than 40) reserve a band for the legend,
            ' so 1000 becomes a 970 px graph. Smaller heights keep 90%, so 600 becomes 540 with a
            ' 40 px legend.
            If (heightToDraw * 0.05) > fixedlegendHeight Then
                heightToDraw = heightToDraw - fixedlegendHeight + 10
                isLegendFixedHeight = True
            Else
                heightToDraw = heightToDraw * 0.9
            End If

        End If

        Dim pGraphSurface As Bitmap
        Try
            ' A zero or too large size makes the Bitmap constructor throw. The user is told and
            ' False is returned, which getGraphImage turns into Nothing.
            pGraphSurface = New Bitmap(widthToDraw, heightToDraw)
        Catch ex As Exception
            MessageBoxEx.Show("Error - Image too large, either decrease size or change export type", "Taltetra")
            Return False
        End Try

        Dim gGraphicsHandle As Graphics = Graphics.FromImage(pGraphSurface)

        Dim lUsersToChart As New List(Of String)
        Dim lDaysToChart As New List(Of String)

        Dim sChartTitle As New SizeF

        Dim iEndTime As Long
        ' Seconds of the day per pixel across the plot area between the 30 px margins. A width of
        ' 831 leaves 771 px, about 112.06 s per pixel, so 09:00 (32400 s) lands near x = 30 + 289.
        Dim dbScaleFactor As Double = 86400 / (widthToDraw - (iAxisOffsetFromTopAndBottom * 2)) 'Determines the X axis scale x seconds per pixel

        Dim iStartTime As Long

        Dim dbYAxisSize As Double

        ' On screen the base grid follows PictureBox1's size; for export it follows the requested
        ' size.
        If isDrawForExport = True Then
            DrawBaseGraphDetail(gGraphicsHandle, New Size(widthToDraw, heightToDraw))
        Else
            DrawBaseGraphDetail(gGraphicsHandle, PictureBox1.Size)
        End If

        ' Draw the keys.
        If PictureBox2.Width > 100 Then
            ' The legend is only drawn, on screen or for export, while PictureBox2 is wider than
            ' 100 px; getGraphImage returns Nothing while no legend bitmap has been made.
            If isDrawForExport Then
                Dim iLegendHeight As Integer
                Dim iLegendWidth As Integer
                If isLegendFixedHeight Then
                    ' Recovers the requested height from the graph height and takes 6% of it: a
                    ' 970 px graph gives 970 / 0.9 * 0.06, about 64.7, stored as 65.
                    Dim sngLegendHeight As Single = heightToDraw / 0.9
                    iLegendHeight = (sngLegendHeight * 0.06)
                Else
                    iLegendHeight = fixedlegendHeight
                End If
                iLegendWidth = widthToDraw
                DrawLegend(isDrawForExport, New Size(iLegendWidth, iLegendHeight))
            Else
                DrawLegend(isDrawForExport, PictureBox2.Size)
            End If
        End If
        ' Calculate rows to display (one for 0 index).
        dbYAxisSize = heightToDraw - (iAxisOffsetFromTopAndBottom * 2)


        ' Calculate which rows to chart
        ' We need to modify the rows to display if the number of rows in this dataset is 
        '   less than the number on the page
        lUsersToChart.Clear()
        For iUserIndex As Integer = 0 To m_lUniqueUsers.Count - 1
            Dim bFoundUser As Boolean = False
            For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                If m_lUniqueUsers(iUserIndex) = m_DataRows(iDataIndex).RowIdentifier Then
                    bFoundUser = True
                    Exit For
                End If
            Next

            If bFoundUser = True Then
                lUsersToChart.Add(m_lUniqueUsers(iUserIndex))
            End If
        Next

        'BOOLEAN SWITCH FOR ROWS TO BE DRAWN ACCORDING TO HOW MANY EVENTS CHOSEN IN OPTIONS FORM
        Dim sngRowHeight As Double
        ' In scaled mode, and always for export, rows share the plot height among the users
        ' present, so fewer users give taller bars. Export never pages, so every user is drawn on
        ' one image. Otherwise rows always take plot height / MaxRowDisplay: a 391 px box leaves
        ' 331 px, so 5 rows of 66.2 px and bars 56.2 px tall with the default 10 px spacing.
        If (bScaleableBarheight Or isDrawForExport) Then
            'CHANGES THE SCROLL BAR STATUS / INDEX ACCORDING TO NUMBER OF USERS
            If lUsersToChart.Count > iMaxDisplayPerPage And isDrawForExport = False Then
                ' Calculate the bar height - use the same height for all of the bars.
                sngRowHeight = dbYAxisSize / iMaxDisplayPerPage
                ' Set scrollbar accordingly
                vsScroll.Enabled = True
                vsScroll.Minimum = 0
                ' With LargeChange 1 the user can reach Maximum, so the top row runs from 0 to
                ' count - page. For example, 12 users at 5 per page gives 0 to 7, and the last
                ' page shows users 7 to 11.
                vsScroll.Maximum = lUsersToChart.Count - iMaxDisplayPerPage
                vsScroll.LargeChange = 1
                vsScroll.SmallChange = 1
            ElseIf lUsersToChart.Count > 1 Then
                ' Calculate the bar height - use the same height for all of the bars.
                sngRowHeight = dbYAxisSize / lUsersToChart.Count
                If isDrawForExport = False Then
                    vsScroll.Enabled = False
                    'All rows fit on the page, so we don't need a scroll bar and we should set its index to 0
                    iDisplayIndex = 0
                    ' Setting Value raises ValueChanged, which calls DrawGraph again when the
                    ' value actually changes.
                    vsScroll.Value = 0
                End If

            ElseIf lUsersToChart.Count = 1 Then
                ' Calculate the bar height - use the same height for all of the bars.
                sngRowHeight = dbYAxisSize / 2
                ' A single user gets half the plot height rather than all of it. With no users at
                ' all no branch runs and the row height stays 0.
                vsScroll.Enabled = False
                'All rows fit on the page, so we don't need a scroll bar and we should set its index to 0
                iDisplayIndex = 0
                vsScroll.Value = 0

            End If

        Else
            ' Calculate the bar height - use the same height for all of the bars.
            sngRowHeight = dbYAxisSize / iMaxDisplayPerPage

            'bool to see if a scroll bar required when number of data rows less than the maximum number of rows to display
            If lUsersToChart.Count > iMaxDisplayPerPage Then
                vsScroll.Enabled = True
                vsScroll.Minimum = 0
                vsScroll.Maximum = lUsersToChart.Count - iMaxDisplayPerPage
                vsScroll.LargeChange = 1
                vsScroll.SmallChange = 1
            ElseIf lUsersToChart.Count > 1 Then
                vsScroll.Enabled = False
                'All rows fit on the page, so we don't need a scroll bar and we should set its index to 0
                iDisplayIndex = 0
                vsScroll.Value = 0
            End If
        End If

        ' Detect if our bar chart has been scaled down to fit multiple users on one page.
        If lUsersToChart.Count > iMaxDisplayPerPage And isDrawForExport = False Then
            ' Draws exactly one page of users starting at iDisplayIndex. This stays in range only
            ' while iDisplayIndex is at most the user count minus MaxRowDisplay, which the scroll
            ' bar Maximum enforces.
            For iUserIndex As Integer = iDisplayIndex To iDisplayIndex + (iMaxDisplayPerPage - 1)        'Displays users by iMaxDisplayPerPage amount
                ' Create one row for each user (student)
                'Loop for no of rows required 

                'Loops through the events for each user
                For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                    If lUsersToChart(iUserIndex) = m_DataRows(iDataIndex).RowIdentifier Then  ' match by lesson period, avoids overflow of different classes displaying in the wrong times as they are selected
                        ' Set the bar details for each user and draw the detail
                        'Display multiple events for the same users on the same line
                        For i2 As Integer = 0 To m_DataRows(iDataIndex).Events.Count - 1

                            'The start and end are in seconds, so we can work out which is the correct hour. 
                            ' Get a string for the start of events.

                            iStartTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(i2).DateTimeStampBegin)
                            iEndTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(i2).DateTimeStampEnd)

                            ' Width is rounded to whole pixels. Events shorter than half a pixel
                            ' (about 56 s at 112 s per pixel) round to 0 and are widened to 1 px
                            ' so they still show. The unpaged branch below skips zero-width bars
                            ' instead.
                            Dim iBarwidth As Integer = CInt((iEndTime / dbScaleFactor) - (iStartTime / dbScaleFactor))
                            If iBarwidth = 0 Then
                                iBarwidth = 1
                            End If

                            ' Rows are placed relative to the first visible user, so iUserIndex -
                            ' iDisplayIndex is the on-screen row, 0 to MaxRowDisplay - 1. Each bar
                            ' starts YBarSpacing below its row top and is that much shorter than
                            ' the row.
                            Dim rectSelect As New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / dbScaleFactor), (sngRowHeight * (iUserIndex - iDisplayIndex)) + iAxisOffsetFromTopAndBottom + iYBarBuffer, iBarwidth, sngRowHeight - (iYBarBuffer))

                            ' Bar colours come from each data row to allow different bar colours in day view
                            bGradientBrush = New LinearGradientBrush(rectSelect, m_DataRows(iDataIndex).BarColour1, m_DataRows(iDataIndex).BarColour2, LinearGradientMode.Vertical)
                            pDataBorderPen = New Pen(m_DataRows(iDataIndex).BarColour2)
                            Me.DrawRoundRect(gGraphicsHandle, Me.iRectangleArc, rectSelect.X, rectSelect.Y, rectSelect.X + rectSelect.Width, rectSelect.Y + rectSelect.Height, bGradientBrush, pDataBorderPen)
                            bGradientBrush.Dispose()
                            pDataBorderPen.Dispose()

                        Next
                    End If
                Next
            Next
        Else    'DO MAPPING FOR USERS 0 TO 5

            For iUserIndex As Integer = 0 To lUsersToChart.Count - 1
                ' Create one row for each user (student)
                'Loop for no of rows required 

                For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                    If lUsersToChart(iUserIndex) = m_DataRows(iDataIndex).RowIdentifier Then  ' match by lesson period, avoids overflow of different classes displaying in the wrong times as they are selected
                        ' Set the bar details for each user and draw the detail
                        'Display multiple events for the same users on the same line
                        For i2 As Integer = 0 To m_DataRows(iDataIndex).Events.Count - 1

                            'The start and end are in seconds, so we can work out which is the correct hour. 
                            ' Get a string for the start of events.

                            iStartTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(i2).DateTimeStampBegin)
                            iEndTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(i2).DateTimeStampEnd)
                            Dim rectSelect As New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / dbScaleFactor), (sngRowHeight * iUserIndex) + iAxisOffsetFromTopAndBottom + iYBarBuffer, CDbl(iEndTime / dbScaleFactor) - CDbl(iStartTime / dbScaleFactor), sngRowHeight - (iYBarBuffer))

                            'CHANGES TO SAVE SECTION SHOWING BLANK INDEX FOR MORE THAN 1 EVENT

                            If rectSelect.Width = 0 Or rectSelect.Height = 0 Then
                                'Empty bars are skipped
                            Else
                                bGradientBrush = New LinearGradientBrush(rectSelect, m_DataRows(iDataIndex).BarColour1, m_DataRows(iDataIndex).BarColour2, LinearGradientMode.Vertical)
                                pDataBorderPen = New Pen(m_DataRows(iDataIndex).BarColour2)
                                Me.DrawRoundRect(gGraphicsHandle, Me.iRectangleArc, rectSelect.X, rectSelect.Y, rectSelect.X + rectSelect.Width, rectSelect.Y + rectSelect.Height, bGradientBrush, pDataBorderPen)
                                bGradientBrush.Dispose()
                                pDataBorderPen.Dispose()

                            End If
                        Next
                    End If
                Next
            Next

        End If

        ' Shading is drawn after the bars, so it lies over any bars outside opening hours.
        If showOpeningHours = True Then
            'The following displays the school open hours in a rectangle 
            DrawOpeningHours(gGraphicsHandle, dbScaleFactor, dbYAxisSize, dbYAxisSize)
        End If

        ' Draw the User's Title - component of rectangle is invisible,
        '   and just contains the label which we use to select the correct user!
        ' Draw the user names (on the left hand side or vertically on the y-axis)

        If lUsersToChart.Count > iMaxDisplayPerPage And isDrawForExport = False Then
            For iUserIndex As Integer = iDisplayIndex To iDisplayIndex + (iMaxDisplayPerPage - 1)     'Draws user names/rectangles by iMaxDisplayPerPage amount

                For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                    If lUsersToChart(iUserIndex) = m_DataRows(iDataIndex).RowIdentifier Then  ' match by lesson period, avoids overflow of different classes displaying in the wrong times as they are selected
                        ' Set the bar details for each user and draw the detail

                        ' Events(0) is read only when the row has one: a row with no events (no
                        ' activity that day) still gets its name.
                        If m_DataRows(iDataIndex).Events.Count > 0 Then
                            iStartTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(0).DateTimeStampBegin)
                            iEndTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(0).DateTimeStampEnd)
                        End If
                        ' Only Y and Height are used from this rectangle, to centre the row name
                        ' on its row.
                        Dim rectSelect As New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / dbScaleFactor), (sngRowHeight * (iUserIndex - iDisplayIndex)) + iAxisOffsetFromTopAndBottom + iYBarBuffer, CDbl(iEndTime / dbScaleFactor) - CDbl(iStartTime / dbScaleFactor), sngRowHeight - (iYBarBuffer))

                        ' Rectangles with rounded corners for the row titles (also highlight when clicked)
                        If Me.bVerticalXAxisNames = False Then
                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                            Me.DrawRoundRect(gGraphicsHandle, Me.iRectangleArc, 0, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2), sChartTitle.Width, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2) + sChartTitle.Height, Brushes.White, pAxiscolour)
                            ' Text for the row titles.
                            gGraphicsHandle.DrawString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles, bFontColour, 0, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2))
                            fFontTitles = New Font(sHeaderFont, 10, FontStyle.Regular)

                        Else

                            ' Under a 90 degree rotation a point (x, y) lands on screen at (-y,
                            ' x). So x becomes the vertical position along the row, and y = -20
                            ' places the name about 20 px from the left edge, reading downward.
                            gGraphicsHandle.RotateTransform(90)
                            'Font
                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                            ' Shrinks the 10 pt title font a point at a time, down to 6 pt, until
                            ' the name fits the row height. 6 pt is used even if the name still
                            ' does not fit.
                            If sChartTitle.Width > sngRowHeight Then
                                fFontTitles = New Font(sHeaderFont, 9, FontStyle.Regular)
                                sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                If sChartTitle.Width > sngRowHeight Then
                                    fFontTitles = New Font(sHeaderFont, 8, FontStyle.Regular)
                                    sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                    If sChartTitle.Width > sngRowHeight Then
                                        fFontTitles = New Font(sHeaderFont, 7, FontStyle.Regular)
                                        sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                        If sChartTitle.Width > sngRowHeight Then
                                            fFontTitles = New Font(sHeaderFont, 6, FontStyle.Regular)
                                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                        End If
                                    End If
                                End If

                            End If

                            gGraphicsHandle.DrawString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles, bFontColour, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Width / 2), -20)
                            gGraphicsHandle.ResetTransform()
                            ' fFontTitles is shared with the chart title and the opening-hours
                            ' text, so it is put back to 10 pt after each name.
                            fFontTitles = New Font(sHeaderFont, 10, FontStyle.Regular)

                        End If
                    End If
                Next
            Next
        Else    'DRAWS USERNAMES / RECTANGLES FOR USERS 0 TO 5

            For iUserIndex As Integer = 0 To lUsersToChart.Count - 1
                For iDataIndex As Integer = 0 To m_DataRows.Count - 1
                    If lUsersToChart(iUserIndex) = m_DataRows(iDataIndex).RowIdentifier Then  ' match by lesson period, avoids overflow of different classes displaying in the wrong times as they are selected
                        ' Set the bar details for each user and draw the detail

                        If m_DataRows(iDataIndex).Events.Count > 0 Then
                            iStartTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(0).DateTimeStampBegin)
                            iEndTime = DistanceFromMidnight(m_DataRows(iDataIndex).Events(0).DateTimeStampEnd)
                        End If
                        Dim rectSelect As New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / dbScaleFactor), (sngRowHeight * iUserIndex) + iAxisOffsetFromTopAndBottom + iYBarBuffer, CDbl(iEndTime / dbScaleFactor) - CDbl(iStartTime / dbScaleFactor), sngRowHeight - (iYBarBuffer))

                        ' Rectangles with rounded corners for the row titles (also highlight when clicked)
                        If Me.bVerticalXAxisNames = False Then
                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                            Me.DrawRoundRect(gGraphicsHandle, Me.iRectangleArc, 0, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2), sChartTitle.Width, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2) + sChartTitle.Height, Brushes.White, pAxiscolour)
                            ' Text for the row titles.
                            gGraphicsHandle.DrawString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles, bFontColour, 0, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Height / 2))
                            fFontTitles = New Font(sHeaderFont, 10, FontStyle.Regular)

                        Else

                            gGraphicsHandle.RotateTransform(90)
                            'Font
                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                            If sChartTitle.Width > sngRowHeight Then
                                fFontTitles = New Font(sHeaderFont, 9, FontStyle.Regular)
                                sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                If sChartTitle.Width > sngRowHeight Then
                                    fFontTitles = New Font(sHeaderFont, 8, FontStyle.Regular)
                                    sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                    If sChartTitle.Width > sngRowHeight Then
                                        fFontTitles = New Font(sHeaderFont, 7, FontStyle.Regular)
                                        sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                        If sChartTitle.Width > sngRowHeight Then
                                            fFontTitles = New Font(sHeaderFont, 6, FontStyle.Regular)
                                            sChartTitle = gGraphicsHandle.MeasureString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles)
                                        End If
                                    End If
                                End If

                            End If

                            gGraphicsHandle.DrawString(m_DataRows(iDataIndex).RowIdentifier, fFontTitles, bFontColour, rectSelect.Y + (rectSelect.Height / 2) - (sChartTitle.Width / 2), -20)
                            gGraphicsHandle.ResetTransform()
                            fFontTitles = New Font(sHeaderFont, 10, FontStyle.Regular)

                        End If
                    End If
                Next
            Next

        End If

        ' Export output is kept in m_GraphBitmap for getGraphImage; on screen it replaces the
        ' picture box image.
        If isDrawForExport Then
            If m_GraphBitmap IsNot Nothing Then m_GraphBitmap.Dispose()
            m_GraphBitmap = pGraphSurface
        Else
            Me.BitmapSurfaceToPicturebox(pGraphSurface, PictureBox1.Image)
        End If

        gGraphicsHandle.Dispose()
        gGraphicsHandle = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Shades from midnight to OpeningTime and from ClosingTime to 23:59:59 over the full plot
    ''' height, labelling each band in the top margin. Only the time of day of the two settings is
    ''' used.
    ''' </summary>
    Private Sub DrawOpeningHours(ByVal gInstance As Graphics, ByVal iPixelScale As Double, ByVal iYAxisSize As Double, ByVal ibarHeight As Double)

        'STORE CURRENT DAYS SECONDS FROM MIDNIGHT
        Dim iEndTime As Long
        ' This is always 0, so the first band starts at the left axis.
        Dim iStartTime As Long = DistanceFromMidnight(Now.ToShortDateString + " 00:00:00")

        ' The band's end in seconds: 09:00 gives 32400.
        iEndTime = dSchoolOpenTime.TimeOfDay.TotalSeconds


        'GENERATES RECTF AREAS BETWEEN MIDNIGHT AND OPENING TIME AND CLOSING TIME AND MIDNIGHT
        Dim rectSelect As New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / iPixelScale), iAxisOffsetFromTopAndBottom, CDbl(iEndTime / iPixelScale) - CDbl(iStartTime / iPixelScale), ibarHeight)
        bGradientBrush = New LinearGradientBrush(rectSelect, nightShadeltColor, nightShadedrkColor, LinearGradientMode.Vertical)
        Me.DrawRoundRect(gInstance, Me.iRectangleArc, rectSelect.X, rectSelect.Y, rectSelect.X + rectSelect.Width, rectSelect.Y + rectSelect.Height, bGradientBrush, pAxiscolour)

        Dim sChartTitle As New SizeF

        sChartTitle = gInstance.MeasureString(sOpenClosedTitleText, fFontTitles)
        ' Text for the row titles.
        gInstance.DrawString(sOpenClosedTitleText, fFontTitles, bFontColour, rectSelect.X + (rectSelect.Width / 2) - (sChartTitle.Width / 2), CType(iAxisOffsetFromTopAndBottom / 2 - sChartTitle.Height / 2, Single))

        iStartTime = dSchoolCloseTime.TimeOfDay.TotalSeconds

        ' Always 86399, the last second of the day.
        iEndTime = DistanceFromMidnight(Now.ToShortDateString + " 23:59:59")

        rectSelect = New RectangleF(iAxisOffsetFromTopAndBottom + CDbl(iStartTime / iPixelScale), iAxisOffsetFromTopAndBottom, CDbl(iEndTime / iPixelScale) - CDbl(iStartTime / iPixelScale), ibarHeight)
        bGradientBrush = New LinearGradientBrush(rectSelect, nightShadeltColor, nightShadedrkColor, LinearGradientMode.Vertical)
        Me.DrawRoundRect(gInstance, Me.iRectangleArc, rectSelect.X, rectSelect.Y, rectSelect.X + rectSelect.Width, rectSelect.Y + rectSelect.Height, bGradientBrush, pAxiscolour)


        sChartTitle = gInstance.MeasureString(sOpenClosedTitleText, fFontTitles)
        ' Text for the row titles.
        gInstance.DrawString(sOpenClosedTitleText, fFontTitles, bFontColour, rectSelect.X + (rectSelect.Width / 2) - (sChartTitle.Width / 2), CType(iAxisOffsetFromTopAndBottom / 2 - (sChartTitle.Height / 2), Single))
    End Sub

    ''' <summary>
    ''' One equal-width slot per distinct key, with an extra first slot for the shading key when
    ''' opening hours are shown. For example, 695 px with 4 keys plus shading gives 5 slots of 139
    ''' px and boxes 131 px wide.
    ''' </summary>
    Private Sub DrawLegend(ByVal isDrawForExport As Boolean, ByVal sizeToDraw As Size)
        ' Draws the legend below the chart.
        Dim bLegendBitmap As New Bitmap(sizeToDraw.Width, sizeToDraw.Height)

        Dim gLegendGraphic As Graphics = Graphics.FromImage(bLegendBitmap)

        Dim pLegendRectangle As Rectangle = New Rectangle(0, 0, sizeToDraw.Width, sizeToDraw.Height)

        Dim dbStep As Double = 0
        Dim iVerticalLegendBuffer As Integer = 4
        Dim sKeyDescription As String
        Dim pLegendOutlinePen As Pen = Pens.White

        Dim iLegendKeyCount As Integer = m_lUniqueKeys.Count

        If showOpeningHours = True Then
            iLegendKeyCount += 1
        End If

        ' With no keys and no shading the count is 0. The division then gives infinity, but the
        ' loop below does not run.
        dbStep = sizeToDraw.Width / iLegendKeyCount

        Dim i As Integer = 0

        If showOpeningHours = True Then
            ' Index -1 stands for the shading key, and the real keys are shifted one slot to the
            ' right.
            i = -1
        End If

        Do Until i >= m_lUniqueKeys.Count
            Dim pRect As RectangleF
            Dim pRectLabel As RectangleF

            If showOpeningHours = True Then
                pRect.X = (dbStep * (i + 1)) + iVerticalLegendBuffer
            Else
                pRect.X = (dbStep * (i)) + iVerticalLegendBuffer
            End If

            pRect.Width = dbStep - (iVerticalLegendBuffer * 2)
            pRect.Y = iVerticalLegendBuffer
            pRect.Height = sizeToDraw.Height - (iVerticalLegendBuffer * 2)

            Dim bUseBrush As SolidBrush
            If i = -1 Then
                bUseBrush = New SolidBrush(nightShadeKeyColor)
            Else
                bUseBrush = New SolidBrush(m_lUniqueKeys(i).m_1stColour)
            End If

            Me.DrawRoundRect(gLegendGraphic, Me.iRectangleArc, pRect.X, pRect.Y, pRect.X + pRect.Width, pRect.Y + pRect.Height, bUseBrush, pAxiscolour)
            Dim szTextSize As SizeF

            If i = -1 Then
                sKeyDescription = nightRateName
            Else
                sKeyDescription = m_lUniqueKeys(i).m_keyname
            End If

            szTextSize = gLegendGraphic.MeasureString(sKeyDescription, fFont)

            ' dbStep - 8 is the box width, so this centres the label inside its box.
            pRectLabel.X = CSng(pRect.X + ((dbStep - 8) / 2 - szTextSize.Width / 2))
            pRectLabel.Y = CSng((sizeToDraw.Height / 2) - (szTextSize.Height / 2) + 1)
            pRectLabel.Width = szTextSize.Width + 2
            pRectLabel.Height = szTextSize.Height

            Me.DrawRoundRect(gLegendGraphic, Me.iRectangleArc, pRectLabel.X, pRectLabel.Y, pRectLabel.X + pRectLabel.Width, pRectLabel.Y + pRectLabel.Height, Brushes.White, pLegendOutlinePen)

            gLegendGraphic.DrawString(sKeyDescription, fFont, bFontColour, pRectLabel)

            i += 1
        Loop

        gLegendGraphic.Dispose()

        If isDrawForExport Then
            If m_LegendBitmap IsNot Nothing Then m_LegendBitmap.Dispose()
            m_LegendBitmap = bLegendBitmap
        Else
            Me.BitmapSurfaceToPicturebox(bLegendBitmap, PictureBox2.Image)
        End If


    End Sub

    ' This plot function draws the rounded bar which is selected for the chart to allow the user to 
    '   select one of the active bars.  Only called if the bar has various elements.
    Private Sub DrawRoundRect(ByVal g As Graphics, ByVal s As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal bUserBrush As Brush, ByVal pUserPen As Pen)
        ' Prepare a GraphicsPath using the original and modified control rectangles.
        Dim path As New GraphicsPath()

        'Checks if when drawing the rounded corner the x pixel position is greater than the maximum x position
        'then if it is reduce the size of the corner arch
        If x1 + s > x2 - s Then
            ' Each corner is an s px arc, and shapes narrower than two arcs would have them
            ' overlap, so a 1 px arc is used instead.
            s = 1

        End If
        ' The arguments are corner coordinates, not width and height. The right and bottom arcs
        ' sit 1 px inside x2 and y2 so the outline stays within them.
        path.AddArc(New RectangleF(CSng(x1), CSng(y1), s, s), 180, 90)
        path.AddArc(New RectangleF(CSng(x2 - s - 1), CSng(y1), s, s), 270, 90)
        path.AddArc(New RectangleF(CSng(x2 - s - 1), CSng(y2 - s - 1), s, s), 0, 90)
        path.AddArc(New RectangleF(CSng(x1), CSng(y2 - s - 1), s, s), 90, 90)
        path.CloseFigure()

        g.FillPath(bUserBrush, path)
        g.DrawPath(pUserPen, path)

    End Sub

    'Draw the bitmap to the display device. (user control display)
    Private Sub BitmapSurfaceToPicturebox(ByRef bmpUserBitmap As Bitmap, ByRef imgPicturebox As Image)
        ' The argument passed here is a PictureBox Image property; VB copies a ByRef property
        ' argument back on return, so this assignment is what replaces the displayed image.
        If imgPicturebox IsNot Nothing Then imgPicturebox.Dispose()
        imgPicturebox = bmpUserBitmap
    End Sub

    ''' <summary>
    ''' Returns seconds since midnight of the parsed value's own date, so the date part is dropped:
    ''' any date at 09:30:00 gives 34200. The result ranges from 0 to 86399.
    ''' </summary>
    Private Function DistanceFromMidnight(ByVal time As String) As Integer
        ' DateTime.Parse uses the current culture, so event strings must be in a format it
        ' accepts; a string it cannot read throws FormatException.
        Dim dTimeToProcess As DateTime = DateTime.Parse(time)
        Dim dBaseTime As DateTime

        ' Get a string for the start of events.
        dBaseTime = DateTime.Parse(dTimeToProcess.ToShortDateString + " 00:00:00")

        'Get the time difference
        Return CInt(DateDiff(DateInterval.Second, dBaseTime, dTimeToProcess))
    End Function

    Private Sub MultiBarChart_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' When we are resized, we get the form to redraw everything on the form.
        If m_DataRows.Count = 0 Then
        Else
            ' An empty chart is not redrawn on resize.
            DrawGraph()
        End If
    End Sub


    Private Sub MultiBarChart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public Sub SaveGraph(ByVal filename As String, ByVal saveWidth As Integer, ByVal saveHeight As Integer, ByVal imageType As Integer)


        Dim ImageToSave As Image

        ImageToSave = Me.getGraphImage(saveWidth, saveHeight)

        If ImageToSave Is Nothing Then
            Return
        End If


        ' Only 1, 2 and 3 save anything; other values write no file. JPEG and GIF are saved under
        ' the name exactly as given.
        Select Case imageType
            Case 1 ' JPEG

                ImageToSave.Save(filename, Imaging.ImageFormat.Jpeg)

            Case 2 ' BMP
                ' Only BMP gets an extension added. The test is case-sensitive, so a name ending
                ' in .BMP gets .bmp appended.
                If filename.Contains(".bmp") Then
                    ImageToSave.Save(filename, Imaging.ImageFormat.Bmp)
                Else
                    ImageToSave.Save(filename + ".bmp", Imaging.ImageFormat.Bmp)
                End If


            Case 3 ' GIF
                ImageToSave.Save(filename, Imaging.ImageFormat.Gif)
        End Select
        ImageToSave.Dispose()
    End Sub

    ''' <summary>
    ''' Renders at the requested size with paging off, then stacks the legend under the graph. The
    ''' result is the graph height plus the legend height, for example 970 + 65 for a requested
    ''' 1000.
    ''' </summary>
    Public Function getGraphImage(ByVal saveWidth As Integer, ByVal saveHeight As Integer) As Image
        'Returns the graph image with the legend included

        If DrawGraph(True, saveWidth, saveHeight) = False Then
            Return Nothing
        End If

        If m_GraphBitmap Is Nothing Or m_LegendBitmap Is Nothing Then
            Return Nothing
        End If

        'Create new bitmap image to containt the graph and legend
        Dim BothImageBitmap As New Bitmap(m_GraphBitmap.Width, m_GraphBitmap.Height + m_LegendBitmap.Height)
        Dim bothGraphics As Graphics = Graphics.FromImage(BothImageBitmap)
        bothGraphics.Clear(Color.White)

        bothGraphics.DrawImage(m_GraphBitmap, New Point(0, 0))

        Dim centeredLegendXPos As Integer = (BothImageBitmap.Width / 2) - (m_LegendBitmap.Width / 2)
        Dim bottomLegendYpos As Integer = BothImageBitmap.Height - m_LegendBitmap.Height
        Dim legendDispWidth As Integer = m_LegendBitmap.Width
        Dim legendDispheight As Integer = m_LegendBitmap.Height

        ' The legend normally matches the graph width. A wider one is scaled down, keeping its
        ' aspect ratio, and stays at the bottom.
        If m_LegendBitmap.Width > BothImageBitmap.Width Then
            'if legend bigger than graph width then resize
            centeredLegendXPos = 0
            legendDispWidth = BothImageBitmap.Width
            Dim widthscale As Single = CSng(BothImageBitmap.Width) / CSng(m_LegendBitmap.Width)
            legendDispheight = CInt(legendDispheight * widthscale)
            bottomLegendYpos = BothImageBitmap.Height - legendDispheight
        End If

        bothGraphics.DrawImage(m_LegendBitmap, centeredLegendXPos, bottomLegendYpos, legendDispWidth, legendDispheight)

        'Return the image
        bothGraphics.Dispose()
        bothGraphics = Nothing

        Return BothImageBitmap

    End Function

    Private Sub vsScroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles vsScroll.ValueChanged
        ' Sets the display to start drawing at the index selected by the vertical scroll bar.
        iDisplayIndex = vsScroll.Value

        DrawGraph()
    End Sub

    Private Sub cboTreeDateSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        vsScroll.Enabled = False
        'Reset the scroll bar and its index to 0
        iDisplayIndex = 0
        vsScroll.Value = 0

        ' Skips the redraw while UpdateChart is running, since UpdateChart draws once at its end.
        If bUpdatingChart Then
        Else
            DrawGraph()
        End If

    End Sub


    'HERE TO SCROLL USING MOUSE WHEEL

    ''' <summary>
    ''' This function scrolls the chart rows up or down with the mouse wheel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ActionMouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel


        Dim iTravelledDist As Integer = e.Delta 'delta value constant when mouse is rotated
        If iTravelledDist = 0 Then
            Return
        End If

        Dim iNewIndex As Integer = vsScroll.Value

        If iTravelledDist < 0 Then
            ' Only the sign of Delta matters: each wheel event moves one LargeChange (1 row), and
            ' a negative Delta moves down.
            iNewIndex = iNewIndex + vsScroll.LargeChange
        Else
            iNewIndex = iNewIndex - vsScroll.LargeChange

        End If

        ' Clamped to the scroll range because setting Value outside Minimum to Maximum throws.
        If iNewIndex >= vsScroll.Minimum Then
        Else
            iNewIndex = vsScroll.Minimum
        End If

        If iNewIndex <= vsScroll.Maximum Then
        Else
            iNewIndex = vsScroll.Maximum
        End If

        ' Setting Value raises ValueChanged, which redraws the page.
        vsScroll.Value = iNewIndex

    End Sub


#Region "clsData classes"

    Public Class clsDataRow

        Private m_RowIdentifier As String = ""                      'Contains a list of key actions

        Private m_DateOfEvents As String = ""                       'Contains the Single day to chart

        Private m_BarColour1 As Color = Color.Green                 'Contains the gradient colour code for the bar at the end of the gradient opposite to 2
        Private m_Barcolour2 As Color = Color.Red                   'Contains the gradient colour code for the bar at the end of the gradient opposite to 1

        ''' <summary>
        ''' One row can hold several events, and all of them are drawn on the same chart row.
        ''' </summary>
        Private m_Events As New List(Of clsEventTime2)()                'Stores Start and end dates for each class lesson
        'Holds class events in a single row data.
        Private m_KeyName As String = "" ' Created to store the Key name forms the data rows

        Public Property KeyName() As String
            Get
                Return m_KeyName
            End Get
            Set(ByVal Value As String)
                m_KeyName = Value
            End Set
        End Property

        Public Property DateOfEvents() As String
            Get
                Return m_DateOfEvents
            End Get
            Set(ByVal Value As String)
                m_DateOfEvents = Value
            End Set
        End Property

        Public Property BarColour1() As Color
            Get
                Return m_BarColour1
            End Get
            Set(ByVal Value As Color)
                m_BarColour1 = Value
            End Set
        End Property

        Public Property BarColour2() As Color
            Get
                Return m_Barcolour2
            End Get
            Set(ByVal Value As Color)
                m_Barcolour2 = Value
            End Set
        End Property

        'Makes m_events accessible by other classes.
        Public ReadOnly Property Events() As List(Of clsEventTime2)
            Get
                Return m_Events
            End Get

        End Property

        Public Property RowIdentifier() As String
            Get
                Return m_RowIdentifier

            End Get
            Set(ByVal Value As String)
                m_RowIdentifier = Value

                ' represents the data row.  If we have not specified a key name, use the row name!
                If m_KeyName.Length = 0 Then
                    ' KeyName follows the row identifier only while it is empty. Once it has text,
                    ' later RowIdentifier changes leave it, so set KeyName to keep a separate
                    ' legend label.
                    m_KeyName = m_RowIdentifier
                End If
            End Set
        End Property

        Public Sub AddEvent(ByVal p_StartTime As String, ByVal p_EndTime As String)
            'Create new event and add it to events list.
            Dim xEvent As New clsEventTime2
            ' Stored as strings and parsed at draw time; only the time of day is used.
            xEvent.DateTimeStampBegin = p_StartTime
            xEvent.DateTimeStampEnd = p_EndTime
            m_Events.Add(xEvent)
            xEvent = Nothing
        End Sub


        Public Class clsEventTime2              'Class that stores from/to info on an event.


            Public DateTimeStampBegin As String = ""
            Public DateTimeStampEnd As String = ""
        End Class
    End Class
    'Class object added to allow equality between two classes.
    'Key names can be compared to sort them in ascending order   
    Private Class clsKeyData
        Implements IEquatable(Of clsKeyData)
        Implements IComparable(Of clsKeyData)


        Public m_keyname As String = ""                      'Contains a list of key actions

        Public m_1stColour As Color = Color.Black                 'Contains the gradient colour code for the bar at the end of the gradient opposite to 2
        Public m_2ndColour As Color = Color.Red                   'Contains the gradient colour code for the bar at the end of the gradient opposite to 1

        Overloads Function Equals(ByVal other As clsKeyData) As Boolean Implements IEquatable(Of clsKeyData).Equals

            ' All three must match, and the name compare is case-sensitive.
            If m_keyname = other.m_keyname And m_1stColour = other.m_1stColour And m_2ndColour = other.m_2ndColour Then
                Return True
            End If


            Return False
        End Function

        Overloads Function CompareTo(ByVal obj As clsKeyData) As Integer Implements IComparable(Of clsKeyData).CompareTo

            If obj Is Nothing Then Return 1
            Dim Text As String = obj.m_keyname

            If Me.m_keyname = Text Then Return 0
            If Text Is Nothing Then Return Nothing
            Return Me.m_keyname.CompareTo(Text)


        End Function

    End Class
#End Region

End Class
