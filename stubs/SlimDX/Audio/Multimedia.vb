' Stand-in for SlimDX's audio (Multimedia): the wave format, its tag and the speaker flags.
Namespace SlimDX.Multimedia

    ''' <summary>
    ''' Encoding of the samples.
    ''' </summary>
    Public Enum WaveFormatTag As Short
        Pcm = 1
    End Enum

    ''' <summary>
    ''' Speaker positions of an output, combined with Or.
    ''' </summary>
    <Flags>
    Public Enum Speakers As Integer
        FrontLeft = 1
        FrontRight = 2
    End Enum

    ''' <summary>
    ''' Layout of the sample data, as in a WAV file's "fmt " chunk.
    ''' </summary>
    Public Class WaveFormat
        Public Property FormatTag As WaveFormatTag
        Public Property Channels As Short
        Public Property SamplesPerSecond As Integer
        Public Property AverageBytesPerSecond As Integer
        Public Property BlockAlignment As Short
        Public Property BitsPerSample As Short
    End Class

End Namespace
