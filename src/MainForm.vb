' Runs a disk benchmark from a Windows Forms window and renders its results as one chart bitmap.
' Devices from the registry scan and from per-drive probes fill the Start drop-down, and each
' item's index is also its index into _devices. Starting a run sets DiskBenchmark.Target, launches
' DiskBenchmark.Run on a worker thread and pumps messages until the thread ends. Meanwhile a timer
' redraws the chart from copies of the shared histogram and speed lists, taken under their locks.
' DrawChart is the single renderer: the window, clipboard copies and print pages all call it with
' different target bitmaps and sizes.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports AppServices

Friend NotInheritable Class MainForm

    ''' <summary>
    ''' Kept index-parallel with BtnStart.DropDownItems, so the clicked item's position selects the
    ''' device; a Nothing entry fills the slot of the header item that has no handler.
    ''' </summary>
    Private _devices As New List(Of DiskItem)
    Private _fontName As String = My.Resources.ChartFontFamily
    Private _framePen As New Pen(Color.FromArgb(100, 100, 100), 1)
    Private _gridPen As New Pen(Color.FromArgb(210, 210, 210), 1)
    Private _speedPen As New Pen(Color.FromArgb(0, 0, 100), 1)
    Private _histogramPen As New Pen(Color.FromArgb(0, 100, 0), 1)
    Private _markerPen As New Pen(Color.Red, 1)
    Private _backgroundBrush As New SolidBrush(Color.White)
    ''' <summary>
    ''' Each fitted font has a matching base font; FitFont starts from the base and shrinks, so the
    ''' fitted font can grow back after a resize.
    ''' </summary>
    Private _labelFont As New Font(_fontName, 15, GraphicsUnit.Pixel)
    Private _labelBaseFont As New Font(_fontName, 15, GraphicsUnit.Pixel)
    Private _messageFont As New Font(My.Resources.ChartFontFamily, 25, GraphicsUnit.Pixel)
    Private _statusFont As New Font(My.Resources.ChartFontFamily, 25, GraphicsUnit.Pixel)
    Private _peakPen As New Pen(Color.Red, 1)
    Private _infoFont As New Font(_fontName, 50, GraphicsUnit.Pixel)
    Private _infoBaseFont As New Font(_fontName, 50, GraphicsUnit.Pixel)
    Private _textBrush As New SolidBrush(Color.Black)
    Private _blackPen As New Pen(Color.Black, 1)
    ''' <summary>
    ''' Typographic measuring omits GDI+ padding; the code mixes it with default measuring where it
    ''' wants tight heights but padded widths.
    ''' </summary>
    Private _typographicFormat As New StringFormat(StringFormat.GenericTypographic)
    Private _origin As New PointF With {.X = 0, .Y = 0}
    ''' <summary>
    ''' Together with _chartGraphics and _graphicsTarget this records which bitmap the cached
    ''' Graphics draws into; DrawChart compares against _graphicsTarget to decide whether to rebuild
    ''' both.
    ''' </summary>
    Private _chartBitmap As Bitmap = Nothing
    Private _chartGraphics As Graphics = Nothing
    Private _graphicsTarget As Bitmap
    ''' <summary>
    ''' Set from the UI thread by Stop or form closing and polled by the wait loop in
    ''' BtnStart_Click, which aborts the worker and clears it.
    ''' </summary>
    Private _stopRequested As Boolean = False

    Public Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Pairs a capability bit with the label drawn for it in the info box; a label is greyed when
    ''' the target's Capabilities lacks that bit.
    ''' </summary>
    Private NotInheritable Class CapabilityEntry
        Friend _capability As DiskCapabilities
        Friend _label As String = Nothing
        Friend _color As Color = Color.Black
    End Class

    ''' <summary>
    ''' Also handles every device item in the Start drop-down; it finds the sender's index to choose
    ''' the device, so the item order must match _devices.
    ''' </summary>
    Private Sub BtnStart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnStart.Click
        For k As Integer = 0 To BtnStart.DropDownItems.Count - 1
            If sender.Equals(BtnStart.DropDownItems(k)) Then
                DiskBenchmark.Target = _devices(k)
                ' Reset runs before the worker starts, so the refresh timer never shows results
                ' left from the previous device.
                DiskBenchmark.Reset()

                ' The timer is enabled before the thread starts so redraws begin as soon as the
                ' worker produces data.
                TimerRefresh.Enabled = True
                Dim worker As New Thread(AddressOf DiskBenchmark.Run)
                worker.Start()
                _stopRequested = False
                BtnStop.Enabled = True
                BtnStart.Enabled = False
                BtnClipboard.Enabled = False
                BtnPrint.Enabled = False
                ' The drop-down that raised this click still holds the mouse under Mono; released
                ' so that Stop can be clicked during the wait.
                BtnStart.DropDown.Capture = False

                ' Nested message loop: DoEvents keeps the form responsive, so Stop, the refresh
                ' timer and form closing still run while this handler waits, checking every 50 ms.
                Do
                    SetupHelper.DoEvents()
                    Thread.Sleep(50)

                    If _stopRequested Then
                        worker.Abort()
                        _stopRequested = False
                    End If
                Loop Until (worker.ThreadState And (System.Threading.ThreadState.Aborted Or System.Threading.ThreadState.Stopped)) <> 0

                TimerRefresh.Enabled = False
                ' A last redraw after the timer stops, so the displayed chart includes the final
                ' samples.
                DrawChart(_chartBitmap, MainChart.Height, MainChart.Width)
                MainChart.Image = New Bitmap(_chartBitmap)

                BtnStop.Enabled = False
                BtnStart.Enabled = True
                BtnClipboard.Enabled = True
                BtnPrint.Enabled = True

                MessageBox.Show(My.Resources.StrHasStopped, My.Resources.Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the device list and drop-down from scratch, so it can be called again without
    ''' leaving duplicate entries.
    ''' </summary>
    Private Sub LoadDevices()
        _devices = New List(Of DiskItem)
        DiskRegistry.Scan(True)
        AppState.HideStatus()

        ' Registry disks come first, so their drop-down positions are 0 to count minus 1 in both
        ' lists.
        For Each record As DiskRecord In DiskRegistry.Disks
            _devices.Add(record)
        Next

        BtnStart.DropDownItems.Clear()
        For k As Integer = 0 To _devices.Count - 1
            BtnStart.DropDownItems.Add( _
                 _devices(k).Title & ","c & SetupHelper.FormatSize(_devices(k).Capacity) & ")", _
                 Nothing, AddressOf BtnStart_Click)
        Next

        AppState.ShowStatus(My.Resources.FindFreeFall, False, False)
        Try
            Dim probes As New List(Of DiskProbe)
            ' Tries every drive letter from C to Z; a letter whose DiskProbe constructor throws is
            ' silently skipped, so only constructible probes are listed.
            For k As Integer = Asc("C") To Asc("Z")
                Dim driveLetter As String = Chr(k)
                Try
                    Dim probe As New DiskProbe(driveLetter)
                    Trace.Assert(Not (probe.Handle Is Nothing))
                    probes.Add(probe)
                Catch
                End Try
            Next k

            ' The header and probe section appear only when at least one probe succeeded.
            If probes.Count > 0 Then
                ' Placeholder so the header item below keeps the same index in both lists; the
                ' header has no click handler, so this entry is never chosen as a target.
                _devices.Add(Nothing)
                BtnStart.DropDownItems.Add(My.Resources.FreeFallDevice, Nothing, Nothing)

                For k As Integer = 0 To probes.Count - 1
                    _devices.Add(probes(k))
                    BtnStart.DropDownItems.Add( _
                         probes(k).Title & ","c & SetupHelper.FormatSize(probes(k).Capacity) & ")", _
                         Nothing, AddressOf BtnStart_Click)
                Next

            End If
        Finally
            ' Runs even if probing throws, so the status message shown before the loop never stays
            ' on screen.
            AppState.HideStatus()
        End Try
    End Sub

    ''' <summary>
    ''' Reads a text file into a sorted list keyed by the scaled second comma field (index 1) with
    ''' the third field (index 2) as value; each string converts to Double implicitly. Blank lines
    ''' are skipped. A line with fewer than three fields throws IndexOutOfRangeException, and a
    ''' repeated scaled key makes SortedList.Add throw ArgumentException.
    ''' </summary>
    Private Sub ReadHistogramFile(ByVal fileName As String, _
        ByRef result As SortedList(Of Double, Double), _
        ByVal scale As Double)

        '/// return sorted list (key = column 1 scaled, value = column 2)
        result = New SortedList(Of Double, Double)

        For Each line As String In File.ReadAllLines(fileName)
            line = line.Trim

            If line.Length = 0 Then
                Continue For
            End If

            Dim parts() As String
            Dim key, value As Double
            parts = Split(line, ",")
            key = parts(1)
            value = parts(2)

            result.Add(scale * key, value)
        Next
    End Sub

    ''' <summary>
    ''' Renders the whole chart into bmp, which is ByRef because it may be replaced by a new 24-bit
    ''' bitmap of the requested size. Layout: read speed over disk position fills the top two
    ''' thirds; the bottom third holds the access-time histogram on the left and the device info box
    ''' on the right. Zero width or height draws nothing and leaves bmp untouched.
    ''' </summary>
    Private Sub DrawChart(ByRef bmp As Bitmap, ByVal chartHeight As Single, _
        ByVal chartWidth As Single)

        If chartHeight = 0 Then Return
        If chartWidth = 0 Then Return

        Dim recreate As Boolean = False

        ' The cached Graphics is reused only when bmp is the bitmap it was created on and still
        ' matches format and size. Any other bitmap, such as the clipboard image or a print page,
        ' forces a rebuild. The rebuild disposes the passed bitmap and the old Graphics, then
        ' replaces both.
        If bmp Is Nothing Or _chartGraphics Is Nothing Then
            recreate = True
        Else
            If bmp.PixelFormat <> Imaging.PixelFormat.Format24bppRgb Then recreate = True
            If bmp.Width <> chartWidth Then recreate = True
            If bmp.Height <> chartHeight Then recreate = True
            If bmp IsNot _graphicsTarget Then recreate = True
        End If

        If recreate Then
            If _chartGraphics IsNot Nothing Then _chartGraphics.Dispose()
            If bmp IsNot Nothing Then bmp.Dispose()
            bmp = New Bitmap(chartWidth, chartHeight, _
                Imaging.PixelFormat.Format24bppRgb)
            _chartGraphics = Graphics.FromImage(bmp)
            _graphicsTarget = bmp
        End If

        _chartGraphics.FillRectangle(_backgroundBrush, 0, 0, chartWidth, chartHeight) ' clear screen & fill interior

        Dim textSize As SizeF

        ' With no target chosen, only the centred no-data message is drawn.
        If DiskBenchmark.Target Is Nothing Then
            '/// no chart to draw
            textSize = _chartGraphics.MeasureString( _
                 My.Resources.StrNoData, _messageFont, _origin, _typographicFormat)
            Dim textX As Single = (chartWidth - textSize.Width) / 2
            Dim textY As Single = (chartHeight - textSize.Height) / 2

            ' centre aligned
            _chartGraphics.DrawString( _
                My.Resources.StrNoData, _
                _messageFont, Brushes.DarkBlue, _
                textX, textY)

            Return
        End If

        Dim histogram As SortedList(Of Double, Double) = Nothing
        Dim readSpeeds As SortedList(Of Double, Double) = Nothing
        Dim accessRate As Double = 0

        ' Copies are taken under each list's lock so the worker can keep adding while drawing
        ' works on stable snapshots.
        SyncLock DiskBenchmark.Histogram
            histogram = New SortedList(Of Double, Double)(DiskBenchmark.Histogram)
        End SyncLock

        SyncLock DiskBenchmark.ReadSpeedsByOffset
            readSpeeds = New SortedList(Of Double, Double)(DiskBenchmark.ReadSpeedsByOffset)
        End SyncLock

        ' 20 buckets mark a complete histogram. The rate is total count divided by the
        ' count-weighted sum of bucket times, times 1000. Example: all weight 1 in the 10 ms
        ' bucket gives 1/10*1000 = 100 accesses per second.
        If histogram.Count = 20 Then
            Dim totalTime As Double = 0
            Dim totalCount As Double = 0

            For k As Integer = 0 To histogram.Count - 1
                totalTime += histogram.Keys(k) * histogram.Values(k)
                totalCount += histogram.Values(k)
            Next

            If totalCount > 0 And totalTime > 0 Then
                accessRate = totalCount / totalTime * 1000 ' numbers per second
            End If
        End If

        ' Reset to solid because the histogram section later switches this shared pen to dashed,
        ' and the pen outlives each call.
        With _markerPen
            .DashStyle = DashStyle.Solid
        End With

        Dim positionAxisLabel As String = My.Resources.AxisPosition
        Dim maxOffset As Single = 0
        For Each entry As KeyValuePair(Of Double, Double) In readSpeeds
            maxOffset = Math.Max(maxOffset, entry.Key)
        Next

        ' The axis range comes from the target rather than from the samples, so the x scale stays
        ' fixed while data fills in. Example: a Length of 409600 gives 200.
        maxOffset = DiskBenchmark.Target.Length / 2048

        ' Large ranges are shown in units 1024 times bigger, with keys and axis maximum divided
        ' alike. Example: a Length of 104857600 gives 51200, above 20000, so the axis runs to 50
        ' under the other label.
        If maxOffset > 20000 Then
            positionAxisLabel = My.Resources.AxisPositionK
            Dim scaled As New SortedList(Of Double, Double)

            For Each entry As KeyValuePair(Of Double, Double) In readSpeeds
                scaled.Add(entry.Key / 1024, entry.Value)
            Next

            maxOffset = maxOffset / 1024
            readSpeeds = scaled
        End If

        ' Text sizes scale from a 475 by 380 reference chart. At exactly that size textHeight is
        ' 15 and textWidth is 20, and all margins below are multiples of these.
        Dim textHeight As Single = 15 * chartHeight / 380
        Dim textWidth As Single = 20 * chartWidth / 475

        Dim plotHeight As Single = chartHeight * 0.66 - 1 * textHeight
        Dim plotWidth As Single = chartWidth - 2 * textWidth

        Dim histHeight As Single = chartHeight * 0.33 - 1.8 * textHeight
        Dim histWidth As Single = chartWidth * 0.33 - 2 * textWidth

        Dim infoHeight As Single = histHeight
        Dim infoWidth As Single = chartWidth * 0.66 - 2 * textWidth

        Dim histLeft As Single = textWidth
        Dim histBase As Single = chartHeight - 1.3 * textHeight
        Dim plotLeft As Single = textWidth
        Dim plotBase As Single = 0.5 * textHeight + plotHeight
        Dim infoLeft As Single = chartWidth * 0.33 + textWidth
        Dim infoBottom As Single = chartHeight - 0.3 * textHeight

        ' Info box frame, right two thirds of the bottom band; its bottom edge sits 0.3 text
        ' heights above the chart bottom.
        _chartGraphics.DrawRectangle(_framePen, infoLeft, infoBottom - infoHeight, infoWidth, infoHeight)

        '/// drive layout
        '///

        Dim margin As Single = 3
        ' Five rows of equal height: device text, speed text and capacity text from the top, then
        ' two rows of capability labels at the bottom.
        Dim rowCount As Single = 5

        Dim modelText As String = String.Empty
        If DiskBenchmark.Target.Model <> String.Empty Then
            modelText = My.Resources.LabelModel & DiskBenchmark.Target.Model
        End If

        Dim serialText As String = String.Empty
        If DiskBenchmark.Target.SerialNumber <> String.Empty Then
            serialText = My.Resources.LabelSerialNo & DiskBenchmark.Target.SerialNumber
        End If

        Dim infoText As String = String.Format(My.Resources.InfoStringsContent, DiskBenchmark.Target.DevicePath, serialText, modelText)
        infoText = infoText.Trim

        Dim speedText As String = String.Format( _
            My.Resources.AccessRatesString, _
            accessRate, DiskBenchmark.Throughput)

        ' Until both throughput and access rate are known, the speed row shows a progress message
        ' instead; WorkDone is read under SyncRoot and shown as a percentage once above zero.
        If DiskBenchmark.Throughput = 0 Or accessRate = 0 Then
            speedText = My.Resources.ParallelReadsText

            SyncLock DiskBenchmark.SyncRoot
                If DiskBenchmark.WorkDone > 0 Then

                    ' show percentage
                    speedText = String.Format(My.Resources.ParallelReadsPercentage, DiskBenchmark.WorkDone * 100)
                End If
            End SyncLock
        End If

        Dim capacityText As String = String.Format(My.Resources.HeadsLBAstring, DiskBenchmark.Target.Heads, DiskBenchmark.Target.SectorCount)

        Dim topCapabilities As New List(Of CapabilityEntry)
        With topCapabilities
            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.Lba48, _
                     ._label = My.Resources.HeadCapLba48 _
                 })
            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.SMART, _
                     ._label = My.Resources.HeadCapSMART _
                 })
            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.TRIM, _
                     ._label = My.Resources.HeadCapTRIM _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.HostProtectedArea, _
                     ._label = My.Resources.HeadCapHPA _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.AcousticManagement, _
                     ._label = My.Resources.HeadCapAM _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.AdvancedPowerManagement, _
                     ._label = My.Resources.HeadCapPM _
                 })
        End With

        Dim bottomCapabilities As New List(Of CapabilityEntry)
        With bottomCapabilities
            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.TCQ, _
                     ._label = My.Resources.HeadCapTCQ _
                 })
            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.NCQ, _
                     ._label = My.Resources.HeadCapNCQ _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.FreeFallControl, _
                     ._label = My.Resources.HeadCapFFC _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.DeviceConfigurationOverlay, _
                     ._label = My.Resources.HeadCapDCO _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.PowerOnInStandby, _
                     ._label = My.Resources.HeadCapPIS _
                 })

            .Add(New CapabilityEntry With { _
                     ._capability = DiskCapabilities.TrustedComputing, _
                     ._label = My.Resources.HeadCapTC _
                 })
        End With

        ' The two lists fill one column each, top row and bottom row, so they must have equal
        ' length.
        Trace.Assert(topCapabilities.Count = bottomCapabilities.Count)
        ' Splits the inner width into equal cells with a margin at both ends and between cells.
        ' Example: infoWidth 300, margin 3, six entries gives (300 - 6 - 15) / 6 = 46.5.
        Dim cellWidth As Single = (infoWidth - 2 * margin - (topCapabilities.Count - 1) * margin) / topCapabilities.Count

        Dim labels(2 * topCapabilities.Count - 1) As String
        For k As Integer = 0 To topCapabilities.Count - 1
            labels(2 * k) = topCapabilities(k)._label
            labels(2 * k + 1) = bottomCapabilities(k)._label
        Next

        Dim rowHeight As Single = (infoHeight - (rowCount + 1) * margin) / rowCount
        ' The first call starts from the base font. The next three start from the font just
        ' fitted, so the font can only shrink and the final size fits the labels and all three
        ' text rows.
        FitFont(_chartGraphics, _infoFont, _infoBaseFont, labels, cellWidth, rowHeight)
        FitFont(_chartGraphics, _infoFont, _infoFont, New String() {infoText}, infoWidth - 2 * margin, rowHeight)
        FitFont(_chartGraphics, _infoFont, _infoFont, New String() {speedText}, infoWidth - 2 * margin, rowHeight)
        FitFont(_chartGraphics, _infoFont, _infoFont, New String() {capacityText}, infoWidth - 2 * margin, rowHeight)

        For k As Integer = 0 To topCapabilities.Count - 1
            ' Both labels in a column are centred in the cell: the top label's bottom edge sits
            ' one row above the box bottom, the bottom label's one margin above it.
            Dim cellLeft As Single = infoLeft + margin + k * (cellWidth + margin)
            Dim cellTop As Single = infoBottom - margin - rowHeight

            Dim savedColor As Color = _textBrush.Color

            ' A flag whose bit is clear is drawn grey rather than hidden. The saved colour is put
            ' back after each row so each label starts black.
            If (DiskBenchmark.Target.Capabilities And topCapabilities(k)._capability) = 0 Then _textBrush.Color = Color.FromArgb(180, 180, 180) ' don't show unsupported
            textSize = _chartGraphics.MeasureString(topCapabilities(k)._label, _infoFont, _origin, _typographicFormat)
            _chartGraphics.DrawString(topCapabilities(k)._label, _infoFont, _textBrush, cellLeft + (cellWidth - textSize.Width) / 2, cellTop - textSize.Height)
            _textBrush.Color = savedColor
            If (DiskBenchmark.Target.Capabilities And bottomCapabilities(k)._capability) = 0 Then _textBrush.Color = Color.FromArgb(180, 180, 180) ' don't show unsupported
            textSize = _chartGraphics.MeasureString(bottomCapabilities(k)._label, _infoFont, _origin, _typographicFormat)
            _chartGraphics.DrawString(bottomCapabilities(k)._label, _infoFont, _textBrush, cellLeft + (cellWidth - textSize.Width) / 2, cellTop - textSize.Height + rowHeight)
            _textBrush.Color = savedColor
        Next

        ' The three text rows stack from the top of the box, each one row height plus one margin
        ' lower than the last.
        _chartGraphics.DrawString(infoText, _infoFont, _textBrush, infoLeft + margin, infoBottom + margin - infoHeight)
        _chartGraphics.DrawString(speedText, _infoFont, _textBrush, infoLeft + margin, infoBottom + 2 * margin - infoHeight + rowHeight)
        _chartGraphics.DrawString(capacityText, _infoFont, _textBrush, infoLeft + margin, infoBottom + 3 * margin - infoHeight + 2 * rowHeight)

        ' Separates the three text rows from the two capability rows.
        _chartGraphics.DrawLine(_framePen, infoLeft, infoBottom - 2 * rowHeight - 2 * margin, infoLeft + infoWidth, infoBottom - 2 * rowHeight - 2 * margin)

        ' vertical axis
        _chartGraphics.DrawLine(_framePen, plotLeft, plotBase, plotLeft, plotBase - plotHeight)

        ' horizontal axis
        _chartGraphics.DrawLine(_framePen, plotLeft, plotBase, plotLeft + plotWidth, plotBase)

        ' histogram baseline
        _chartGraphics.DrawLine(_framePen, histLeft, histBase, histLeft + histWidth, histBase)

        Dim maxSpeed As Single = 0
        For Each entry As KeyValuePair(Of Double, Double) In readSpeeds
            maxSpeed = Math.Max(maxSpeed, entry.Value)
        Next

        Dim gridLabels As New SortedList(Of Single, String)

        Dim scaleMax As Single
        Dim scaleStep As Single

        ' Picks a y-axis maximum with 20% headroom and a round grid step. Example: 12.3 gives
        ' ceil(14.76) = 15 with step 2. 85 gives 102, step ceil(10.2) = 11, and the maximum rounds
        ' up to 110. With no samples maxSpeed is 0, which selects 0 to 1, so yScale never divides
        ' by zero.
        scaleMax = maxSpeed * 1.2
        scaleStep = 0

        If maxSpeed < 1 Then
            scaleMax = 1
            scaleStep = 0.1
        ElseIf maxSpeed < 20 Then
            scaleMax = CSng(Math.Ceiling(scaleMax))
            scaleStep = 2
        Else
            scaleStep = CSng(Math.Ceiling(scaleMax / 10))
            scaleMax = CSng(Math.Ceiling(scaleMax / scaleStep) * scaleStep)
        End If

        maxSpeed = scaleMax

        Dim yScale As Single = plotHeight / maxSpeed '/// screen y coordinate conversion
        If readSpeeds.Count > 0 Then
            gridLabels.Clear()
            ' Grid lines run from one step up to the maximum; each label is keyed by its screen y,
            ' which decreases as the value grows.
            Dim gridValue As Single = scaleStep
            While gridValue <= maxSpeed
                _chartGraphics.DrawLine(_gridPen, plotLeft + 1, plotBase - yScale * gridValue, plotLeft + plotWidth, plotBase - yScale * gridValue) ' horizontal lines

                gridLabels.Add(plotBase - yScale * gridValue, gridValue.ToString(My.Resources.OneDecimalF))
                gridValue += scaleStep
            End While

            ' Labels must fit in the left gutter and in half a grid step vertically, so
            ' neighbouring labels cannot overlap.
            FitFont(_chartGraphics, _labelFont, _labelBaseFont, gridLabels.Values, _
                textWidth - 5, yScale * scaleStep / 2)

            For Each gridLabel As KeyValuePair(Of Single, String) In gridLabels
                ' right aligned
                textSize = _chartGraphics.MeasureString(gridLabel.Value, _labelFont, _origin, _typographicFormat)
                ' Height from the tight measurement centres the label on its line; the width from
                ' the padded measurement right-aligns it 2 px left of the axis.
                Dim labelY As Single = gridLabel.Key - textSize.Height / 2 - 1 '# vertical center
                textSize = _chartGraphics.MeasureString(gridLabel.Value, _labelFont)
                Dim labelX As Single = textWidth - textSize.Width - 2
                _chartGraphics.DrawString(gridLabel.Value, _labelFont, _textBrush, labelX, labelY)
            Next

        End If

        textSize = _chartGraphics.MeasureString(My.Resources.AxisReadSpeed, _labelFont)
        _chartGraphics.DrawString(My.Resources.AxisReadSpeed, _labelFont, _textBrush, textWidth, _
            textHeight - textSize.Height - 1)


        ' Tick steps by range. Example: 200 falls under 400, so the step is 25 and ticks run 25 to
        ' 200. 1500 gives 200 * ceil(1.5) = 400, and the axis is rounded up to 1600.
        Dim tickStep As Single = 1
        If maxOffset < 50 Then
            tickStep = 5
        ElseIf maxOffset < 100 Then
            tickStep = 10
        ElseIf maxOffset < 200 Then
            tickStep = 20
        ElseIf maxOffset < 400 Then
            tickStep = 25
        ElseIf maxOffset < 500 Then
            tickStep = 50
        ElseIf maxOffset < 1000 Then
            tickStep = 200
        Else
            tickStep = 200 * Math.Ceiling(maxOffset / 1000)
        End If

        maxOffset = Math.Ceiling(maxOffset / tickStep) * tickStep

        ' draw background gridlines
        Dim xScale As Single = plotWidth / maxOffset

        gridLabels.Clear()
        Dim tick As Single = tickStep
        While tick <= maxOffset
            _chartGraphics.DrawLine(_gridPen, plotLeft + tick * xScale, plotBase, plotLeft + tick * xScale, plotBase - plotHeight)
            gridLabels.Add(plotLeft + xScale * tick, tick.ToString(My.Resources.OneDecimalF))
            tick += tickStep
        End While

        ' Each label may use half the gap between ticks, and one text height less 2 px below the
        ' axis.
        FitFont(_chartGraphics, _labelFont, _labelBaseFont, gridLabels.Values, xScale * tickStep / 2, _
            textHeight - 2)

        For Each tickLabel As KeyValuePair(Of Single, String) In gridLabels
            ' centred
            textSize = _chartGraphics.MeasureString(tickLabel.Value, _labelFont, _origin, _typographicFormat)
            Dim tickTop As Single = plotBase + 1
            Dim tickLeft As Single = tickLabel.Key - textSize.Width / 2
            _chartGraphics.DrawString(tickLabel.Value, _labelFont, _textBrush, tickLeft, tickTop)
        Next

        textSize = _chartGraphics.MeasureString(positionAxisLabel, _labelFont)
        _chartGraphics.DrawString(positionAxisLabel, _labelFont, _textBrush, plotLeft + plotWidth, plotBase - textSize.Height - 1)


        ' Joins consecutive samples in key order; the list is sorted by offset, so the line runs
        ' left to right.
        For k As Integer = 0 To readSpeeds.Count - 2
            Dim x1 As Single = plotLeft + readSpeeds.Keys(k) * xScale
            Dim x2 As Single = plotLeft + readSpeeds.Keys(k + 1) * xScale

            Dim y1 As Single = plotBase - readSpeeds.Values(k) * yScale
            Dim y2 As Single = plotBase - readSpeeds.Values(k + 1) * yScale

            _chartGraphics.DrawLine(_speedPen, x1, y1, x2, y2)
            _chartGraphics.DrawLine(_speedPen, x2, y2, x1, y1)
        Next k

        ' draw image

        Dim iconWidth As Integer = 190 * chartWidth / 600
        ' Scaled from a 600 by 500 reference and capped at 190 by 100, then reduced to keep a 1.9
        ' to 1 ratio. Example for 475 by 380: 150 by 76; 150 / 1.9 exceeds 76, so the width
        ' becomes 144.
        Dim iconHeight As Integer = 100 * chartHeight / 500

        iconWidth = Math.Min(iconWidth, 190)
        iconHeight = Math.Min(iconHeight, 100)

        If iconHeight * 1.9 > iconWidth Then iconHeight = iconWidth / 1.9
        If iconWidth / 1.9 > iconHeight Then iconWidth = iconHeight * 1.9
        _chartGraphics.DrawImage(ImageList1.Images(0), _
            plotLeft, plotBase - iconHeight, iconWidth, iconHeight)

        If readSpeeds.Count > 0 Then
            ' The maximum starts at zero, while the minimum starts at the first sample so a real
            ' value always replaces it.
            Dim maxKey As Single = 0
            Dim maxValue As Single = 0
            Dim minKey As Single = readSpeeds.Keys(0)
            Dim minValue As Single = readSpeeds.Values(0)

            For Each entry As KeyValuePair(Of Double, Double) In readSpeeds
                If entry.Value > maxValue Then
                    maxValue = entry.Value
                    maxKey = entry.Key
                End If

                If entry.Value < minValue Then
                    minValue = entry.Value
                    minKey = entry.Key
                End If
            Next

            Dim markerKeys() As Single = {minKey, maxKey}
            Dim markerValues() As Single = {minValue, maxValue}

            Dim markerTexts() As String = { _
                My.Resources.MinimumSpeed & minValue.ToString(My.Resources.OneDecimalF) & My.Resources.RightBracket, _
                My.Resources.MaximumSpeed & maxValue.ToString(My.Resources.OneDecimalF) & My.Resources.RightBracket}
            Dim markerHalf As Single = plotWidth / 100

            ' Index 0 marks the slowest sample, index 1 the fastest. Each gets a short line of 1%
            ' of the plot width on each side of the point.
            For k As Integer = LBound(markerKeys, 1) To UBound(markerKeys, 1)
                Dim centerX As Single = plotLeft + plotWidth / 2
                Dim markX As Single = plotLeft + markerKeys(k) * xScale
                Dim markY As Single = plotBase - markerValues(k) * yScale

                _chartGraphics.DrawLine(_markerPen, markX - markerHalf, markY, markX + markerHalf, markY)
                textSize = _chartGraphics.MeasureString(markerTexts(k), _labelFont, _origin, _typographicFormat)

                ' Left of centre the text begins at the marker's left end; otherwise it ends at
                ' the right end, keeping text toward the middle.
                If markX < centerX Then
                    markX -= markerHalf
                Else
                    markX = markX + markerHalf - textSize.Width
                End If

                ' The minimum label hangs below its marker and the maximum sits above it; both are
                ' then clamped 2 px inside the plot.
                If k = 0 Then
                    markY += 2
                Else
                    markY = markY - 2 - textSize.Height
                End If
                markX = Math.Max(markX, plotLeft + 2)
                markX = Math.Min(markX, plotLeft + plotWidth - textSize.Width - 2)

                _chartGraphics.DrawString(markerTexts(k), _labelFont, _textBrush, markX, markY)
            Next
        End If


        ' A partial histogram is replaced by a centred progress message. Progress is read under
        ' SyncRoot, and this ends the drawing.
        If histogram.Count <> 20 Then
            Dim statusText As String = My.Resources.AccessTimesText
            SyncLock DiskBenchmark.SyncRoot
                If DiskBenchmark.Progress > 0 Then

                    ' show percentage
                    statusText = String.Format(My.Resources.AccessTimesPercentage, DiskBenchmark.Progress * 100)
                End If
            End SyncLock

            FitFont(_chartGraphics, _statusFont, _messageFont, New String() {statusText}, histWidth, histHeight)

            textSize = _chartGraphics.MeasureString(statusText, _statusFont, _origin, _typographicFormat)
            _chartGraphics.DrawString(statusText, _statusFont, Brushes.DarkBlue, _
                (histWidth - textSize.Width) / 2 + histLeft, _
                histBase - histHeight / 2 - textSize.Height / 2)

            Return
        End If

        ' Bar heights are bucket values times 80% of the histogram height, so a value of 1 reaches
        ' 0.8 of the area.
        Dim barScale As Single = histHeight * 0.8

        Dim barWidth As Single = (histWidth - 2) / 20 '/// 20 timing slices
        Dim minTime As Single = histogram.Keys(0)
        Dim maxTime As Single = histogram.Keys(0)
        Dim timeSum As Single = 0
        Dim countSum As Single = 0
        Dim meanTime As Single

        ' Bars form a stepped outline: each bucket draws its top, and a vertical edge only on
        ' sides where it is taller than its neighbour. Example: values 0.2 then 0.5 draw one edge,
        ' from the 0.5 top down to the 0.2 top, at their shared border. The ends count a missing
        ' neighbour as 0, dropping to the baseline.
        For k As Integer = 0 To histogram.Count - 1
            Dim barLeft As Single = histLeft + barWidth * k + 1
            Dim barTop As Single = histBase - barScale * histogram.Values(k)
            _chartGraphics.DrawLine(_histogramPen, barLeft, barTop, barLeft + barWidth, barTop)

            Dim previousValue As Single = 0
            If k > 0 Then previousValue = histogram.Values(k - 1)
            If histogram.Values(k) > previousValue Then
                _chartGraphics.DrawLine(_histogramPen, barLeft, barTop, barLeft, histBase - barScale * previousValue)
            End If

            Dim nextValue As Single = 0
            If k < histogram.Count - 1 Then nextValue = histogram.Values(k + 1)
            If histogram.Values(k) > nextValue Then
                _chartGraphics.DrawLine(_histogramPen, barLeft + barWidth, barTop, barLeft + barWidth, histBase - barScale * nextValue)
            End If

            minTime = Math.Min(minTime, histogram.Keys(k))
            maxTime = Math.Max(maxTime, histogram.Keys(k))

            timeSum += histogram.Keys(k) * histogram.Values(k)
            countSum += histogram.Values(k)
        Next k

        ' Count-weighted mean of bucket times, the same weighting used for the access rate above.
        meanTime = timeSum / countSum

        ' Maps times from minTime to maxTime onto the span between the first and last bar centres,
        ' so minimum and maximum markers sit mid-bar.
        Dim keyScale As Single = (histWidth - barWidth - 2) / (maxTime - minTime)
        Dim markerXs() As Single = New Single(2) {}
        Dim markerYs() As Single = New Single(2) {}

        ' Slot 1 is the mean and reaches the full bar-scale height; slots 0 and 2 are the first
        ' and last buckets and stop 7 px above those bars.
        markerXs(1) = histLeft + 1 + (meanTime - minTime) * keyScale + barWidth / 2
        markerYs(1) = histBase - 0.8 * histHeight

        markerXs(0) = histLeft + 1 + (minTime - minTime) * keyScale + barWidth / 2
        markerYs(0) = histBase - histogram.Values(0) * barScale - 7

        markerXs(2) = histLeft + 1 + (maxTime - minTime) * keyScale + barWidth / 2
        markerYs(2) = histBase - histogram.Values(histogram.Count - 1) * barScale - 7

        ' Labels follow the marker slots: minimum, mean, maximum.
        Dim tickLabels As String() = _
            {minTime.ToString(My.Resources.OneDecimalF), meanTime.ToString(My.Resources.OneDecimalF), maxTime.ToString(My.Resources.OneDecimalF)}
        FitFont(_chartGraphics, _labelFont, _labelBaseFont, tickLabels, histWidth / 5, textHeight - 3)

        _markerPen.DashStyle = Drawing2D.DashStyle.Dash

        For k As Integer = LBound(markerXs) To UBound(markerXs)
            _markerPen.DashCap = Drawing2D.DashCap.Round
            _markerPen.DashPattern = New Single() {5, 5}

            ' Only the mean marker uses the dashed pen; the first and last buckets use the solid
            ' peak pen.
            _chartGraphics.DrawLine(IIf(k = 1, _markerPen, _peakPen), markerXs(k), histBase + 7, markerXs(k), markerYs(k))
            ' Measured before the unit is appended, so the number alone is centred on the marker.
            textSize = _chartGraphics.MeasureString(tickLabels(k), _labelFont)
            tickLabels(k) &= My.Resources.MillisecondsUnit
            _chartGraphics.DrawString(tickLabels(k), _labelFont, _textBrush, markerXs(k) - textSize.Width / 2, histBase + 3)
        Next k

        Dim verticalFormat As New StringFormat(StringFormatFlags.DirectionVertical)
        textSize = _chartGraphics.MeasureString(My.Resources.AxisReadSpeed, _labelFont, New PointF, verticalFormat)
        ' The axis caption is drawn vertically along the mean marker, ending 3 px above the
        ' baseline.
        _chartGraphics.DrawString(My.Resources.AxisReadSpeed, _labelFont, _textBrush, markerXs(1), histBase - 3 - textSize.Height, verticalFormat)

        ' Finds the tallest bucket; on equal values the earliest is kept because the test is
        ' strictly greater.
        Dim peakKey As Single = 0
        Dim peakValue As Single = 0
        For Each entry As KeyValuePair(Of Double, Double) In histogram
            If entry.Value > peakValue Then
                peakValue = entry.Value
                peakKey = entry.Key
            End If
        Next

        Dim peakText As String = peakKey.ToString(My.Resources.OneDecimalF)

        ' Converts the peak's time and value to screen x and y with the same mapping as the
        ' markers, then draws a 14 px tick centred on the bar top.
        peakKey = (peakKey - minTime) * keyScale + histLeft + 1 + barWidth / 2
        peakValue = histBase - peakValue * barScale
        _chartGraphics.DrawLine(_peakPen, peakKey, peakValue - 7, peakKey, peakValue + 7)

        textSize = _chartGraphics.MeasureString(peakText, _labelFont)
        _chartGraphics.DrawString(peakText & My.Resources.MillisecondsUnit, _labelFont, _textBrush, peakKey - textSize.Width / 2, peakValue - 1 - 3 - textSize.Height)
    End Sub

    ''' <summary>
    ''' Reports the largest height and largest width over all texts in one font, as FitFont's fit
    ''' test. Height comes from the typographic measurement, width from the padded one.
    ''' </summary>
    Private Sub MeasureMax(ByVal g As Graphics, _
        ByVal textFont As Font, ByVal texts As IList(Of String), _
        ByRef maxHeight As Single, _
        ByRef maxWidth As Single)

        ' calculate the maximum width and maximum height values

        maxHeight = 0
        maxWidth = 0

        For Each entry As String In texts
            Dim measured As SizeF = g.MeasureString(entry, textFont, _origin, _typographicFormat) '/// include spacing/kerning
            maxHeight = Math.Max(maxHeight, measured.Height)

            measured = g.MeasureString(entry, textFont) '/// exclude spacing/kerning
            maxWidth = Math.Max(maxWidth, measured.Width)
        Next
    End Sub

    ''' <summary>
    ''' Starts from baseFont and lowers the size one pixel at a time until every text fits both
    ''' limits, or the size drops to 5 or less. The result goes back through fittedFont. Each
    ''' intermediate font is disposed, but baseFont never is, since callers keep using it.
    ''' </summary>
    Private Sub FitFont(ByVal g As Graphics, _
        ByRef fittedFont As Font, ByVal baseFont As Font, _
        ByVal texts As IList(Of String), _
        ByVal maxWidth As Single, ByVal maxHeight As Single)
        '/// shrink the font until the texts fit

        Dim textHeight As Single = 0
        Dim textWidth As Single = 0

        fittedFont = baseFont
        MeasureMax(g, fittedFont, texts, textHeight, textWidth)
        While (textHeight > maxHeight Or textWidth > maxWidth) AndAlso fittedFont.Size > 5
            Dim largerFont As Font = fittedFont
            fittedFont = New Font(fittedFont.Name, fittedFont.Size - 1, fittedFont.Style, GraphicsUnit.Pixel)
            If largerFont IsNot baseFont Then largerFont.Dispose()
            MeasureMax(g, fittedFont, texts, textHeight, textWidth)
        End While
    End Sub

    ''' <summary>
    ''' Redraws during a run; the PictureBox gets a copy because DrawChart may dispose and replace
    ''' _chartBitmap on a later call.
    ''' </summary>
    Private Sub TimerRefresh_Tick(ByVal sender As Object, ByVal e As EventArgs) _
        Handles TimerRefresh.Tick
        DrawChart(_chartBitmap, MainChart.Height, MainChart.Width)
        MainChart.Image = New Bitmap(_chartBitmap)
    End Sub

    ''' <summary>
    ''' Only sets the flag; the wait loop in BtnStart_Click does the abort.
    ''' </summary>
    Private Sub BtnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnStop.Click
        _stopRequested = True
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, _
        ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' During a run, closing requests an abort through the same flag the Stop button uses.
        If BtnStop.Enabled Then
            _stopRequested = True
        End If
    End Sub

    ''' <summary>
    ''' The form stays disabled until TimerLoad fires, so device scanning happens after the window
    ''' is shown; the first chart is drawn before any device is loaded.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = My.Resources.StrTitle & _
            AppInfo.BuildNumber.ToString & My.Resources.StrTitleEnd
        AppHost.Instance().ErrorReportWindow().Icon = Me.Icon
        TimerLoad.Enabled = True
        Me.Enabled = False

        DrawChart(_chartBitmap, MainChart.Height, MainChart.Width)
        MainChart.Image = New Bitmap(_chartBitmap)
    End Sub

    Private Sub TimerLoad_Tick(ByVal sender As Object, _
        ByVal e As EventArgs) Handles TimerLoad.Tick

        ' Disabled first so the one-shot setup runs only once even though it is timer driven.
        TimerLoad.Enabled = False
        AppHost.Instance().SplashWindow().Hide()
        LoadDevices()
        Me.Enabled = True
        Me.BringToFront()
    End Sub

    Private Sub CurrentResolutionMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CurrentResolutionMenuItem.Click
        CopyToClipboard(MainChart.Width, MainChart.Height)
    End Sub

    Private Sub CopyToClipboard(ByVal imageWidth As Integer, _
        ByVal imageHeight As Integer)
        ' The new bitmap is never the cached graphics target, so DrawChart disposes it and swaps
        ' in its own. The ByRef parameter updates image, which is the bitmap that reaches the
        ' clipboard.
        Dim image As New Bitmap(imageWidth, imageHeight, Drawing.Imaging.PixelFormat.Format24bppRgb)
        DrawChart(image, imageHeight, imageWidth)
        Clipboard.SetImage(image)
    End Sub

    Private Sub Width475PixelsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Width475PixelsMenuItem.Click
        ' The fixed sizes all keep the 5 to 4 ratio of the 475 by 380 layout reference.
        CopyToClipboard(475, 380)
    End Sub

    Private Sub Width600PixelsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Width600PixelsMenuItem.Click
        CopyToClipboard(600, 480)
    End Sub

    Private Sub Width900PixelsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Width900PixelsMenuItem.Click
        CopyToClipboard(900, 720)
    End Sub

    Private Sub Width1600PixelsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Width1600PixelsMenuItem.Click
        CopyToClipboard(1600, 1280)
    End Sub

    Private Sub PrintDocument_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' drawing an image/bitmap seems to be easier than handling the text placement

        Trace.Assert(e.PageSettings.Margins.Right = 150)
        Trace.Assert(e.PageSettings.Margins.Bottom = 100)
        ' The chart fills 80% of each page dimension and is offset by 10%, leaving equal borders
        ' on all sides.
        Dim pageHeight As Single = e.PageBounds.Height * 0.8
        Dim pageWidth As Single = e.PageBounds.Width * 0.8

        ' Passing Nothing makes DrawChart create a bitmap of the page size.
        Dim page As Bitmap = Nothing
        DrawChart(page, pageHeight, pageWidth)

        e.Graphics.DrawImage(page, CSng(e.PageBounds.Width * 0.1), CSng(e.PageBounds.Height * 0.1))
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        Try

            Using previewDialog As New PrintPreviewDialog
                Using document As New PrintDocument
                    ' These margins are the values PrintDocument_PrintPage asserts.
                    document.DefaultPageSettings.Landscape = True
                    document.DefaultPageSettings.Margins.Left = 150
                    document.DefaultPageSettings.Margins.Right = 150
                    document.DefaultPageSettings.Margins.Top = 100
                    document.DefaultPageSettings.Margins.Bottom = 100

                    previewDialog.Document = document

                    ' Wired here because the handler has no Handles clause; the Using block
                    ' disposes the document afterwards.
                    AddHandler document.PrintPage, AddressOf PrintDocument_PrintPage

                    ' Cancelling the preview skips printing; the Using blocks still dispose both
                    ' objects.
                    If previewDialog.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If

                    document.Print()

                End Using
            End Using
        Catch ex As Printing.InvalidPrinterException

            MessageBox.Show(Me, _
                My.Resources.InvalidPrinterExceptionText & _
                    ex.Message, _
                My.Resources.InvalidPrinterExceptionCaption, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

        End Try

    End Sub

    Private Sub MainForm_Resize(ByVal sender As Object, _
        ByVal e As EventArgs) Handles Me.Resize
        ' Redraw at the new size; a size change forces DrawChart to rebuild its bitmap.
        DrawChart(_chartBitmap, MainChart.Height, MainChart.Width)
        MainChart.Image = New Bitmap(_chartBitmap)
    End Sub

    Private Sub BtnHome_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnHome.Click
        SetupHelper.OpenAddress(Me, My.Resources.HomePage)
    End Sub

End Class
