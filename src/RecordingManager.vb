' Records a call as one WAV file by capturing system playback (WASAPI loopback) and the first
' wave-in device together, turning each into mono 8 kHz float samples, and mixing them. Start
' builds the chain: capture events feed two buffers, the buffers feed a mixer, and a background
' loop reads the mixer and writes to the file at about real-time pace. StopRecording takes all
' per-recording objects out of the fields under _stateLock, then cancels the loop, stops both
' captures and closes the writer outside the lock. The same lock also guards each file write and
' the flush done when a capture stops.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Public Class RecordingManager
    Private ReadOnly _rootPath As String
    Private ReadOnly _stateLock As New Object()

    Private _loopbackCapture As WasapiLoopbackCapture
    Private _micCapture As WaveInEvent
    Private _loopbackBuffer As BufferedWaveProvider
    Private _micBuffer As BufferedWaveProvider
    Private _mixProvider As MixingSampleProvider
    Private _writer As WaveFileWriter
    Private _currentFile As String
    Private _mixCts As CancellationTokenSource
    Private _mixTask As Task

    Public Sub New(rootPath As String)
        _rootPath = rootPath
    End Sub

    Public ReadOnly Property CurrentFilePath As String
        Get
            Return _currentFile
        End Get
    End Property

    Public Function Start(callIdentifier As String) As String
        ' Any recording still running is closed first, so only one set of captures, loop and
        ' writer is live at a time; the returned path of that earlier file is discarded.
        StopRecording()
        Dim folder = Path.Combine(_rootPath, DateTime.UtcNow.ToString("yyyy-MM-dd"))
        Directory.CreateDirectory(folder)

        Dim baseName = If(String.IsNullOrWhiteSpace(callIdentifier), "call", callIdentifier)
        ' The name uses UTC time to the second. For example, a blank identifier at 14:30:05 gives
        ' "call_143005.wav" in that day's folder.
        Dim fileName = $"{baseName}_{DateTime.UtcNow:HHmmss}.wav"
        _currentFile = Path.Combine(folder, fileName)

        _loopbackCapture = New WasapiLoopbackCapture()

        _micCapture = New WaveInEvent() With {
            .DeviceNumber = 0,
            .WaveFormat = New WaveFormat(8000, 16, 1),
            .BufferMilliseconds = 20
        }

        ' Overflow discards extra audio rather than failing AddSamples when the mix loop falls
        ' behind.
        _loopbackBuffer = New BufferedWaveProvider(_loopbackCapture.WaveFormat) With {.DiscardOnBufferOverflow = True}
        _micBuffer = New BufferedWaveProvider(_micCapture.WaveFormat) With {.DiscardOnBufferOverflow = True}

        AddHandler _loopbackCapture.DataAvailable, AddressOf OnLoopbackDataAvailable
        AddHandler _loopbackCapture.RecordingStopped, AddressOf OnRecordingStopped
        AddHandler _micCapture.DataAvailable, AddressOf OnMicDataAvailable
        AddHandler _micCapture.RecordingStopped, AddressOf OnRecordingStopped

        ' The mixer only accepts inputs in its own format, so each source below is reduced to one
        ' channel and resampled to 8000 Hz float first.
        Dim targetFormat = WaveFormat.CreateIeeeFloatWaveFormat(8000, 1)
        Dim loopbackSampleProvider = _loopbackBuffer.ToSampleProvider()
        If loopbackSampleProvider.WaveFormat.Channels > 1 Then
            loopbackSampleProvider = New StereoToMonoSampleProvider(loopbackSampleProvider)
        End If
        loopbackSampleProvider = New WdlResamplingSampleProvider(loopbackSampleProvider, 8000)

        Dim micSampleProvider = _micBuffer.ToSampleProvider()
        If micSampleProvider.WaveFormat.Channels > 1 Then
            micSampleProvider = New StereoToMonoSampleProvider(micSampleProvider)
        End If
        micSampleProvider = New WdlResamplingSampleProvider(micSampleProvider, 8000)

        _mixProvider = New MixingSampleProvider(targetFormat)
        _mixProvider.AddMixerInput(loopbackSampleProvider)
        _mixProvider.AddMixerInput(micSampleProvider)

        _writer = New WaveFileWriter(_currentFile, targetFormat)
        _mixCts = New CancellationTokenSource()
        ' The loop starts before the captures, so until data arrives it only finds nothing or
        ' silence to mix.
        _mixTask = Task.Run(Sub() MixLoop(_mixCts.Token))

        ' Capture starts last, after the buffers, handlers and writer exist, so the first
        ' DataAvailable always has a buffer to fill.
        _loopbackCapture.StartRecording()
        _micCapture.StartRecording()

        Return _currentFile
    End Function

    Public Function StopRecording() As String
        Dim result As String = Nothing
        Dim cts As CancellationTokenSource = Nothing
        Dim task As Task = Nothing
        Dim loopbackCapture As WasapiLoopbackCapture = Nothing
        Dim micCapture As WaveInEvent = Nothing
        Dim writerRef As WaveFileWriter = Nothing

        ' The fields are swapped out under the lock and torn down afterwards, because MixLoop
        ' takes the same lock to write and would stall if the lock were held while waiting for it.
        SyncLock _stateLock
            result = _currentFile
            cts = _mixCts
            task = _mixTask
            loopbackCapture = _loopbackCapture
            micCapture = _micCapture
            writerRef = _writer

            _mixCts = Nothing
            _mixTask = Nothing
            _loopbackCapture = Nothing
            _micCapture = Nothing
            _loopbackBuffer = Nothing
            _micBuffer = Nothing
            _mixProvider = Nothing
            _writer = Nothing
        End SyncLock

        If cts IsNot Nothing Then
            Try
                cts.Cancel()
            Catch
            End Try
            cts.Dispose()
        End If
        If task IsNot Nothing Then
            Try
                ' The wait is capped at 500 ms, and any exception from the loop is swallowed so
                ' shutdown continues.
                task.Wait(500)
            Catch
            End Try
        End If

        StopAndDisposeLoopbackCapture(loopbackCapture)
        StopAndDisposeMicCapture(micCapture)

        ' Disposing the writer completes the WAV file, so this must come after the loop has
        ' stopped writing.
        If Not writerRef Is Nothing Then
            Try
                writerRef.Flush()
            Catch
            End Try
            writerRef.Dispose()
        End If

        ' Returns the path of the recording just closed, or Nothing if none was running.
        Return result
    End Function

    Private Sub StopAndDisposeLoopbackCapture(capture As WasapiLoopbackCapture)
        If capture Is Nothing Then Return

        Dim stopSignal = New ManualResetEventSlim(False)

        Dim handler As EventHandler(Of StoppedEventArgs) =
            Sub(sender, e) stopSignal.Set()

        Try
            AddHandler capture.RecordingStopped, handler
        Catch
        End Try

        ' This manager's own handlers are removed before stopping, so late data or stop events
        ' from this device no longer reach shared fields that a newer recording may already be
        ' using.
        Try
            RemoveHandler capture.DataAvailable, AddressOf OnLoopbackDataAvailable
        Catch
        End Try

        Try
            RemoveHandler capture.RecordingStopped, AddressOf OnRecordingStopped
        Catch
        End Try

        Try
            ' If stopping throws, the signal is set at once so the wait below does not run its
            ' full timeout.
            capture.StopRecording()
        Catch
            stopSignal.Set()
        End Try

        stopSignal.Wait(750)
        Thread.Sleep(50)

        Try
            RemoveHandler capture.RecordingStopped, handler
        Catch
        End Try

        ' The device is disposed only if it reported stopping within 750 ms. Otherwise it is left
        ' undisposed.
        If stopSignal.IsSet Then
            Try
                capture.Dispose()
            Catch ex As Exception
                Debug.WriteLine($"Loopback capture dispose failed: {ex.Message}")
            End Try
        End If

        stopSignal.Dispose()
    End Sub

    Private Sub StopAndDisposeMicCapture(capture As WaveInEvent)
        If capture Is Nothing Then Return

        Dim stopSignal = New ManualResetEventSlim(False)

        Dim handler As EventHandler(Of StoppedEventArgs) =
            Sub(sender, e) stopSignal.Set()

        Try
            AddHandler capture.RecordingStopped, handler
        Catch
        End Try

        Try
            RemoveHandler capture.DataAvailable, AddressOf OnMicDataAvailable
        Catch
        End Try

        Try
            RemoveHandler capture.RecordingStopped, AddressOf OnRecordingStopped
        Catch
        End Try

        Try
            capture.StopRecording()
        Catch
            stopSignal.Set()
        End Try

        stopSignal.Wait(750)
        Thread.Sleep(50)

        Try
            RemoveHandler capture.RecordingStopped, handler
        Catch
        End Try

        If stopSignal.IsSet Then
            Try
                capture.Dispose()
            Catch ex As Exception
                Debug.WriteLine($"Mic capture dispose failed: {ex.Message}")
            End Try
        End If

        stopSignal.Dispose()
    End Sub

    Private Sub OnLoopbackDataAvailable(sender As Object, e As WaveInEventArgs)
        ' The null check drops callbacks that arrive after StopRecording has cleared the buffer.
        _loopbackBuffer?.AddSamples(e.Buffer, 0, e.BytesRecorded)
    End Sub

    Private Sub OnMicDataAvailable(sender As Object, e As WaveInEventArgs)
        _micBuffer?.AddSamples(e.Buffer, 0, e.BytesRecorded)
    End Sub

    ''' <summary>
    ''' Flushes under the state lock, which the mix loop's writes also take, so a capture that stops
    ''' by itself never flushes in the middle of a write.
    ''' </summary>
    Private Sub OnRecordingStopped(sender As Object, e As StoppedEventArgs)
        SyncLock _stateLock
            If _writer IsNot Nothing Then _writer.Flush()
        End SyncLock
    End Sub

    Private Sub MixLoop(token As CancellationToken)
        ' 800 samples at 8000 Hz mono is 100 ms of audio per read.
        Dim buffer(799) As Single
        Dim watch = Stopwatch.StartNew()
        Dim writtenTicks As Long = 0
        ' This recording's mixer and writer, kept after StopRecording clears the fields, so the
        ' loop's last pass still reads and writes its chunk.
        Dim mixProvider = _mixProvider
        Dim writer = _writer

        While Not token.IsCancellationRequested
            Dim samplesRead = mixProvider.Read(buffer, 0, buffer.Length)
            If samplesRead > 0 Then
                SyncLock _stateLock
                    writer.WriteSamples(buffer, 0, samplesRead)
                End SyncLock
                ' The written audio is tracked in ticks. For example, 800 samples add 800 *
                ' 10,000,000 \ 8000 = 1,000,000 ticks (100 ms); if the stopwatch shows 40 ms
                ' elapsed, the loop sleeps the 60 ms difference so output does not run ahead of
                ' real time.
                writtenTicks += (samplesRead * TimeSpan.TicksPerSecond \ 8000)

                Dim actualTimeTicks = watch.Elapsed.Ticks
                Dim delay = writtenTicks - actualTimeTicks
                If delay > 0 Then
                    Thread.Sleep(TimeSpan.FromTicks(delay))
                End If
            Else
                ' When the mixer returns nothing, a short 10 ms sleep keeps the loop from
                ' spinning.
                Thread.Sleep(10)
            End If
        End While
    End Sub
End Class
