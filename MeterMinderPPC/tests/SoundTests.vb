Imports System.IO

''' <summary>
''' Tests SoundClass.Play by pointing the COREDLL_LOG environment variable at a temp file. Each test
''' then compares the line logged there with the format of the wave it played. Sounds come from a
''' file path, a missing path and a stream.
''' </summary>
Public Class SoundTests

    Private ReadOnly logName As String = Path.GetTempFileName()

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test reads its own log file.
        Environment.SetEnvironmentVariable("COREDLL_LOG", logName)
    End Sub

    ''' <summary>A 16-bit mono wave at 22050 Hz holding the given number of data bytes.</summary>
    Private Shared Function Wave(dataLength As Integer) As Byte()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        ' The RIFF size of 36 plus the data length counts the 4-byte "WAVE" tag, the 24-byte fmt
        ' chunk and the 8-byte data header.
        writer.Write("RIFF".ToCharArray()) : writer.Write(36 + dataLength) : writer.Write("WAVEfmt ".ToCharArray())
        ' Format 1 is PCM. The byte rate of 44100 is 22050 samples times 1 channel times 2 bytes,
        ' and the block align on the next line is those 2 bytes.
        writer.Write(16) : writer.Write(CShort(1)) : writer.Write(CShort(1)) : writer.Write(22050) : writer.Write(44100)
        writer.Write(CShort(2)) : writer.Write(CShort(16)) : writer.Write("data".ToCharArray()) : writer.Write(dataLength)
        ' New Byte(dataLength - 1) holds dataLength zero bytes, so Wave(100) returns a 144-byte
        ' array.
        writer.Write(New Byte(dataLength - 1) {})
        Return stream.ToArray()
    End Function

    <Fact>
    Public Sub PlaysAWaveFile()
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllBytes(fileName, Wave(100))
        Call New SoundClass(fileName).Play()
        Assert.Equal("PlaySound " & fileName & ": 22050 Hz, 1 channels, 16 bits, 100 data bytes", File.ReadAllText(logName).Trim())
    End Sub

    <Fact>
    Public Sub AMissingFilePlaysTheFirstWaveInWindows()
        Call New SoundClass("/no/such/sound.wav").Play()
        Assert.StartsWith("PlaySound /Windows/", File.ReadAllText(logName))
    End Sub

    <Fact>
    Public Sub PlaysAWaveHeldInAStream()
        Call New SoundClass(New MemoryStream(Wave(8))).Play()
        Assert.Equal("PlaySound memory: 22050 Hz, 1 channels, 16 bits, 8 data bytes", File.ReadAllText(logName).Trim())
    End Sub

End Class
