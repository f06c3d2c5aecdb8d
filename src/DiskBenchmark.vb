' Benchmarks the disk item in Target in three passes, which Run calls in a fixed order: timed
' single-byte random reads build a normalized latency Histogram and set accessCount; 32 threads
' then repeat that many random reads to derive Throughput; finally, timed sequential 4 KiB runs at
' evenly spaced offsets fill ReadSpeedsByOffset. The Friend fields are shared with callers that
' poll them while the benchmark runs, so updates happen under SyncRoot or under a lock on the list
' itself. Reset clears all of these results between runs.
Imports System.Threading
Imports System.Windows.Forms

Module DiskBenchmark
    Friend Target As AppServices.DiskItem = Nothing
    Friend Progress As Double = 0.0
    Friend WorkDone As Double = 0.0
    Friend SyncRoot As New Object
    Friend ReadSpeedsByOffset As New SortedList(Of Double, Double)
    Friend Histogram As New SortedList(Of Double, Double)
    Friend Throughput As Double = 0.0
    Private accessCount As Integer = 20032
    ''' <summary>
    ''' Slot i holds the stream used only by worker thread i, so the threads do not share one
    ''' reader.
    ''' </summary>
    Private ThreadItems(31) As AppServices.DiskItem

    Friend Sub Run()
        ' Order matters: MeasureAccessTimes sets accessCount, which MeasureParallelReads splits
        ' across its 32 threads and divides by for Throughput.
        MeasureAccessTimes()
        MeasureParallelReads()
        MeasureReadSpeeds()
    End Sub

    Private Sub MeasureParallelReads()
        Bootstrap.GetClockFrequency()
        Dim Threads(31) As Thread

        For i As Int32 = 0 To 31
            Threads(i) = New Thread(AddressOf ThreadedRandomReads)
            Try
                ' Each worker gets its own opened clone of Target. If any open fails, the streams
                ' already opened are disposed and no thread is started.
                ThreadItems(i) = StreamOpener.Open(Target.Clone())
            Catch ex As Exception
                For j As Int32 = 0 To i - 1
                    ThreadItems(j).Dispose()
                Next
                MessageBox.Show(StringTable.GetString(-1594171100), StringTable.GetString(-1594171112), MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return
            End Try
        Next

        Try
            Dim d1 As Double = Bootstrap.GetTicks()
            For i As Int32 = 0 To 31
                Threads(i).Start(i)
            Next
            For i As Int32 = 0 To 31
                Threads(i).Join()
            Next
            Dim d2 As Double = Bootstrap.GetTicks()
            ' The count of reads divided by the wall time for all threads together gives reads per
            ' unit time across the 32 threads.
            Throughput = accessCount / (d2 - d1) * 1000.0
        Catch exAbort As ThreadAbortException
            For i As Int32 = 0 To 31
                ' When this thread is aborted, the workers are aborted before the exception is
                ' rethrown. Finally then disposes every per-thread stream.
                Threads(i).Abort()
            Next
            Throw
        Finally
            For i As Int32 = 0 To 31
                ThreadItems(i).Dispose()
            Next
        End Try
    End Sub

    Private Sub ThreadedRandomReads(ByVal ThreadNumber As Integer)
        ' Read a fixed amount of data; we can compute throughput because we're
        ' tracking elapsed times.
        For i As Int32 = 1 To accessCount \ 32
            ' Each read picks a fresh random offset within the whole length of Target.
            Dim offset = OffsetConverter.RandomOffset(Target.GetLength())
            ThreadItems(ThreadNumber).Read(offset, 1, Nothing)
            SyncLock SyncRoot
                ' Each thread does accessCount \ 32 steps, and accessCount is a multiple of 32, so
                ' WorkDone sums to 1.0 over all threads.
                WorkDone += 1.0 / accessCount
            End SyncLock
        Next
    End Sub


    Friend Sub Reset()
        SyncLock ReadSpeedsByOffset
            ReadSpeedsByOffset.Clear()
        End SyncLock
        SyncLock Histogram
            Histogram.Clear()
        End SyncLock

        SyncLock SyncRoot
            Progress = 0.0
            WorkDone = 0.0
            Throughput = 0.0
        End SyncLock
    End Sub

    Private Sub MeasureAccessTimes()
        Bootstrap.GetClockFrequency()
        Dim readTimes As New List(Of Double)
        ' Restored on every run, because the previous run rounded it down to the reads it actually
        ' did.
        accessCount = 20032
        Dim numAccesses As Int32 = 0
        Dim dStart As Double = Bootstrap.GetTicks()
        For i As Int32 = 0 To accessCount - 1
            numAccesses += 1

            Dim offset = OffsetConverter.RandomOffset(Target.GetLength())
            Dim dStartRead As Double = Bootstrap.GetTicks()
            Target.Read(offset, 1, Nothing)
            Dim dEndRead As Double = Bootstrap.GetTicks()
            readTimes.Add(dEndRead - dStartRead)
            SyncLock SyncRoot
                ' Progress is the larger of the fraction of reads done and the fraction of the
                ' time cap used. For example, 5000 of 20032 reads after 30000 ticks gives
                ' max(0.25, 0.5) = 0.5.
                Progress = Math.Max(CDbl(i) / accessCount, (dEndRead - dStart) / (60 * 1000))
            End SyncLock
            ' Stops early once the elapsed ticks pass 60*1000, so a slow disk ends with fewer than
            ' 20032 samples.
            If (dEndRead - dStart) > (60 * 1000) Then
                Exit For
            End If
        Next
        Trace.Assert(readTimes.Count > 0, StringTable.GetString(-1594171017))

        ' Rounds the completed reads down to a multiple of 32 so each of the 32 threads gets an
        ' equal share. For example, 1000 reads becomes 31*32 = 992.
        accessCount = numAccesses \ 32
        accessCount = accessCount * 32

        ' Now filter out outliers.
        Dim dAvg As Double = 0.0
        For Each d As Double In readTimes
            dAvg += d
        Next
        dAvg /= readTimes.Count
        Dim StdDev = 0.0
        For Each e In readTimes
            StdDev += (e - dAvg) ^ 2
        Next
        StdDev = Math.Sqrt(StdDev / readTimes.Count)
        ' Drops samples more than three standard deviations from the mean. The filter is skipped
        ' when every sample is identical.
        If StdDev > 0.0 Then
            Dim FilteredReadTimes As New List(Of Double)

            For Each readTime In readTimes
                If Math.Abs(readTime - dAvg) <= 3 * StdDev Then
                    FilteredReadTimes.Add(readTime)
                End If
            Next
            DebugLog.LogFormatted(StringTable.GetString(-1594171014), readTimes.Count - FilteredReadTimes.Count, StdDev, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            readTimes = FilteredReadTimes
        End If

        Trace.Assert(readTimes.Count > 0, StringTable.GetString(-1594171071))

        ' Scan for limits and average.
        Dim dMin, dMax As Double
        dMin = readTimes(0)
        dMax = readTimes(0)
        ' The average is computed again here because outlier filtering may have removed samples.
        dAvg = 0.0
        For Each d As Double In readTimes
            dMax = Math.Max(d, dMax)
            dMin = Math.Min(d, dMin)
            dAvg += d
        Next
        dAvg /= readTimes.Count
        ' The full range dMax - dMin, so the 20 bins cover exactly dMin to dMax.
        Dim dRange As Double = dMax - dMin

        DebugLog.LogFormatted(StringTable.GetString(-1594171212), dMin, dMax, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Allocate an array to track the distribution in time.
        Const StepCount As Int32 = 20
        Dim latencyDistributions(StepCount - 1) As Int32
        Dim latencyFractions(StepCount - 1) As Double
        Dim maxLatency As Int32 = 0
        Dim dStep As Double = dRange / StepCount
        Trace.Assert(dStep > 0.000001, StringTable.GetString(-1594171245))

        For Each d As Double In readTimes
            Dim dOffset As Double = (d - dMin) / dStep
            Dim iOffset As Int32 = Math.Floor(dOffset)
            ' The slowest sample lands exactly at bin 20, so it is clamped into the last bin. For
            ' example, with dMin=2 and dMax=12, dStep=0.5; d=12 gives 20 and goes to bin 19, while
            ' d=4.3 gives 4.6 and goes to bin 4.
            If iOffset = StepCount Then iOffset = StepCount - 1
            latencyDistributions(iOffset) += 1
            maxLatency = Math.Max(maxLatency, latencyDistributions(iOffset))
        Next

        ' Ok, now that we know the rough distribution of access times,
        ' normalize it from [0 ...1] by dividing by the maximal latency count.
        SyncLock Histogram
            For i As Int32 = 0 To StepCount - 1
                latencyFractions(i) = CDbl(latencyDistributions(i)) / CDbl(maxLatency)
                ' Keys each bin by its centre time. For example, bin 4 above is keyed at
                ' 2+0.5*4+0.25 = 4.25.
                Dim dVal As Double = dMin + dStep * i + dStep / 2
                DebugLog.LogFormatted(StringTable.GetString(-1594171238), dVal, latencyFractions(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Histogram.Add(dVal, latencyFractions(i))
            Next
        End SyncLock
    End Sub

    Private Sub MeasureReadSpeeds()
        ' Uses 10 pages of 4 KiB per sample for each whole GiB of length, with a minimum of 10.
        ' For example, 5 GiB gives 50 and 0.5 GiB gives 10.
        Dim testSpan As Int64 = Math.Max(10L, 10L * (Target.GetLength() \ &H40000000L))
        ' Spaces the starts of the samples so that about 1000 runs of testSpan pages fit across
        ' the whole length.
        Dim stepSpan As Int64 = (Target.GetLength() - 1000 * (1 + testSpan * &H1000)) \ 999   ' Do 1000 steps

        Dim iOffset As Int64 = 0
        Const dReadSize As Double = 2.0

        Bootstrap.GetClockFrequency()

        While (iOffset + testSpan * &H1000 + 1) < Target.GetLength()
            Dim iLast As Int64 = iOffset
            If iOffset > 0 Then
                ' Reads the byte just before the run outside the timed region, so the timed loop
                ' begins from an adjacent position.
                Target.Read(iOffset - 1, 1, Nothing)
            End If
            Dim d1 As Double = Bootstrap.GetTicks()
            For i As Int64 = 0 To testSpan - 1
                Target.Read(iOffset, &H1000, Nothing)
                iOffset += &H1000
            Next
            Dim d2 As Double = Bootstrap.GetTicks()
            Dim dBandwidth As Double = (dReadSize / (d2 - d1) * 1000 * testSpan)

            SyncLock ReadSpeedsByOffset
                ' Keyed by the run's start offset divided by 2048. The list is sorted by that key.
                ReadSpeedsByOffset.Add(iLast / 2048, dBandwidth)
            End SyncLock

            iOffset += stepSpan
        End While

        ' Logs each offset key and its measured speed in sorted offset order.
        For Each val As KeyValuePair(Of Double, Double) In ReadSpeedsByOffset
            DebugLog.WriteEntry(StringTable.GetString(-1594167630) & val.Key.ToString(StringTable.GetString(-1594168037)) & StringTable.GetString(-1594167630) & val.Value.ToString(StringTable.GetString(-1594164105)))
        Next
    End Sub
End Module
