' Stand-in for NAudio's AudioFileReader (from the NAudio umbrella package, which cannot be restored
' for net48 here). Reads WAV files through NAudio.Core's WaveFileReader and hands them out as 32-bit
' float samples at the file's own rate and channel count: PCM 8/16/24/32-bit, IEEE float, mu-law and
' a-law.
Imports NAudio.Codecs

Namespace NAudio.Wave

    Public Class AudioFileReader
        Implements ISampleProvider, IDisposable

        Private ReadOnly _fileReader As WaveFileReader
        Private ReadOnly _samples As ISampleProvider

        Public Sub New(fileName As String)
            _fileReader = New WaveFileReader(fileName)
            Try
                _samples = StandardWaveData.From(_fileReader).ToSampleProvider()
            Catch
                _fileReader.Dispose()
                Throw
            End Try
        End Sub

        ''' <summary>IEEE float, with the file's sample rate and channel count.</summary>
        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _samples.WaveFormat
            End Get
        End Property

        Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Return _samples.Read(buffer, offset, count)
        End Function

        ''' <summary>Back to the first sample (used by the microphone stand-in to loop its file).</summary>
        Friend Sub Rewind()
            _fileReader.Position = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _fileReader.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The WAV data in a format NAudio.Core's sample converters take: an extensible header is reported
    ''' as its plain equivalent, and mu-law / a-law bytes are decoded to 16-bit PCM.
    ''' </summary>
    Friend NotInheritable Class StandardWaveData
        Implements IWaveProvider

        Private ReadOnly _source As IWaveProvider
        Private ReadOnly _encoding As WaveFormatEncoding
        Private _encoded As Byte() = New Byte(-1) {}

        Private Sub New(source As IWaveProvider, format As WaveFormat)
            _source = source
            _encoding = format.Encoding
            If _encoding = WaveFormatEncoding.MuLaw OrElse _encoding = WaveFormatEncoding.ALaw Then
                WaveFormat = New WaveFormat(format.SampleRate, 16, format.Channels)
            Else
                WaveFormat = format
            End If
        End Sub

        Public Shared Function From(source As IWaveProvider) As IWaveProvider
            Dim format = source.WaveFormat
            If format.Encoding = WaveFormatEncoding.Extensible Then format = PlainFormat(format)
            If format Is source.WaveFormat AndAlso format.Encoding <> WaveFormatEncoding.MuLaw AndAlso format.Encoding <> WaveFormatEncoding.ALaw Then
                Return source
            End If
            Return New StandardWaveData(source, format)
        End Function

        ''' <summary>
        ''' WAVE_FORMAT_EXTENSIBLE names the real encoding in the first two bytes of its sub-format GUID,
        ''' which follow the valid-bits and channel-mask fields of the extra data.
        ''' </summary>
        Private Shared Function PlainFormat(format As WaveFormat) As WaveFormat
            Dim extra = TryCast(format, WaveFormatExtraData)?.ExtraData
            If extra Is Nothing OrElse extra.Length < 8 Then Return format
            Select Case CType(BitConverter.ToUInt16(extra, 6), WaveFormatEncoding)
                Case WaveFormatEncoding.Pcm
                    Return New WaveFormat(format.SampleRate, format.BitsPerSample, format.Channels)
                Case WaveFormatEncoding.IeeeFloat
                    Return WaveFormat.CreateIeeeFloatWaveFormat(format.SampleRate, format.Channels)
                Case Else
                    Return format
            End Select
        End Function

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            If _encoding <> WaveFormatEncoding.MuLaw AndAlso _encoding <> WaveFormatEncoding.ALaw Then
                Return _source.Read(buffer, offset, count)
            End If
            ' One encoded byte becomes one 16-bit sample.
            Dim wanted = count \ 2
            If _encoded.Length < wanted Then _encoded = New Byte(wanted - 1) {}
            Dim got = _source.Read(_encoded, 0, wanted)
            For i = 0 To got - 1
                Dim sample As Short = If(_encoding = WaveFormatEncoding.MuLaw,
                    MuLawDecoder.MuLawToLinearSample(_encoded(i)),
                    ALawDecoder.ALawToLinearSample(_encoded(i)))
                buffer(offset + 2 * i) = CByte(sample And &HFF)
                buffer(offset + 2 * i + 1) = CByte((sample >> 8) And &HFF)
            Next
            Return got * 2
        End Function
    End Class

End Namespace
