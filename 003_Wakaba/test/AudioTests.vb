Imports System.IO

Public Class AudioTests
    ''' <summary>Silent 8000 Hz 16-bit mono WAV: 16000 bytes a second.</summary>
    Private Shared Function WavFile(ByVal intDataBytes As Integer) As String
        ' The data section is all zero bytes, so its length alone sets the duration: 16000 bytes
        ' is 1 s and 3200 bytes is 0.2 s.
        Dim strFile As String = Path.GetTempFileName()
        Using objWriter As New BinaryWriter(File.Create(strFile))
            objWriter.Write("RIFF".ToCharArray())
            ' This size field depends on intDataBytes, so the header stays consistent for any data
            ' length.
            objWriter.Write(36 + intDataBytes)
            objWriter.Write("WAVEfmt ".ToCharArray())
            objWriter.Write(New Integer() {16, &H10001, 8000, 16000, &H100002}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
            objWriter.Write("data".ToCharArray())
            objWriter.Write(intDataBytes)
            ' The array bound is intDataBytes - 1, which gives exactly intDataBytes zero bytes,
            ' that is, silence.
            objWriter.Write(New Byte(intDataBytes - 1) {})
        End Using
        Return strFile
    End Function

    ''' <summary>480 ticks a beat: two beats at 0.2 s, then a tempo change and two beats at 0.1 s, 0.6 s in all.</summary>
    Private Shared Function MidiFile() As String
        Dim strFile As String = Path.GetTempFileName()
        Dim bytTrack() As Byte = {0, &HFF, &H51, 3, &H3, &HD, &H40, &H87, &H40, &HFF, &H51, 3, &H1, &H86, &HA0, &H87, &H40, &HFF, &H2F, 0}
        ' The track length is written as a single CByte, so a track of 256 bytes or more would
        ' raise OverflowException.
        File.WriteAllBytes(strFile, New Byte() {&H4D, &H54, &H68, &H64, 0, 0, 0, 6, 0, 0, 0, 1, 1, &HE0, &H4D, &H54, &H72, &H6B, 0, 0, 0, CByte(bytTrack.Length)}.Concat(bytTrack).ToArray())
        Return strFile
    End Function

    <Fact>
    Public Sub SoundPositionAdvancesWhilePlayedAndIsZeroWhenStopped()
        Using w As New Helper
            w.SoundCreate("pon", WavFile(16000))
            w.SoundVolume("pon", Helper.Volumes.Max)
            w.SoundPan("pon", Helper.Pans.Left)
            w.SoundPlay("pon", False)
            Threading.Thread.Sleep(100)
            ' 100 ms at 16000 bytes a second is about 1600 bytes. The wide range allows for
            ' start-up and timer delay, and stopping must reset the position to 0.
            Assert.InRange(w.SoundPosition("pon"), 800, 15000)
            w.SoundStop("pon")
            Assert.Equal(0, w.SoundPosition("pon"))
        End Using
    End Sub

    <Fact>
    Public Sub SoundGoesRoundWhenLoopedAndEndsOtherwise()
        Using w As New Helper
            w.SoundCreate("loop", WavFile(3200))
            w.SoundCreate("once", WavFile(3200))
            w.SoundPlay("loop", True)
            w.SoundPlay("once", False)
            Threading.Thread.Sleep(300)
            ' Each sound lasts 0.2 s, so after 0.3 s the looped one has wrapped to about 1600
            ' while the other has ended and reports 0. Once destroyed, the name is unknown and any
            ' query throws.
            Assert.InRange(w.SoundPosition("loop"), 1, 3199)
            Assert.Equal(0, w.SoundPosition("once"))
            w.SoundDestroy("once")
            Assert.ThrowsAny(Of Exception)(Function() w.SoundPosition("once"))
        End Using
    End Sub

    <Fact>
    Public Sub MusicPlaysOutAtItsLengthUnlessLooped()
        Using w As New Helper
            w.MediaPlay(MidiFile(), False)
            ' The music lasts 0.6 s, so it is still playing at 0.35 s and has finished by 0.75 s.
            Threading.Thread.Sleep(350)
            Assert.True(w.MediaPlaying)
            Threading.Thread.Sleep(400)
            Assert.False(w.MediaPlaying)
            w.MediaPlay(MidiFile(), True)
            Threading.Thread.Sleep(750)
            Assert.True(w.MediaPlaying)
            ' Looped, 0.75 s is 0.15 s into the second pass, which lies inside 0.1 to 0.4.
            Assert.InRange(w.MediaPosition(), 0.1, 0.4)
            w.MediaStop()
            Assert.False(w.MediaPlaying)
            Assert.Equal(0.0, w.MediaPosition())
        End Using
    End Sub

    <Fact>
    Public Sub PauseKeepsThePosition()
        Using w As New Helper
            w.MediaPlay(MidiFile(), True)
            ' Paused at about 0.2 s, the position must then stay exactly the same across the next
            ' 200 ms.
            Threading.Thread.Sleep(200)
            w.MediaPause()
            Dim dblPosition As Double = w.MediaPosition()
            Threading.Thread.Sleep(200)
            Assert.False(w.MediaPlaying)
            Assert.InRange(dblPosition, 0.15, 0.5)
            Assert.Equal(dblPosition, w.MediaPosition())
        End Using
    End Sub

    <Fact>
    Public Sub MediaPlayReplacesTheMusic()
        Using w As New Helper
            w.MediaPlay(MidiFile(), True)
            Threading.Thread.Sleep(300)
            ' A second MediaPlay restarts from the beginning, so the position falls back near 0
            ' even though the first play had run 0.3 s.
            w.MediaPlay(MidiFile(), True)
            Assert.True(w.MediaPlaying)
            Assert.InRange(w.MediaPosition(), 0.0, 0.1)
        End Using
    End Sub

    <Fact>
    Public Sub MissingFilesBadDataAndUnknownNamesRaise()
        Using w As New Helper
            ' Only a substring of each message is checked. One hundred zero bytes carry no valid
            ' header, so they must be rejected as not WAVE.
            Assert.Contains("サウンドファイルが見つかりません", Assert.ThrowsAny(Of Exception)(Sub() w.SoundCreate("a", "none.wav")).Message)
            Assert.Contains("WAVE 形式", Assert.ThrowsAny(Of Exception)(Sub() w.SoundCreate("b", New MemoryStream(New Byte(99) {}))).Message)
            Assert.Contains("サウンドが見つかりません", Assert.ThrowsAny(Of Exception)(Sub() w.SoundPlay("c", False)).Message)
            Assert.Contains("メディアファイルが見つかりません", Assert.ThrowsAny(Of Exception)(Sub() w.MediaPlay("none.mid", True)).Message)
        End Using
    End Sub
End Class
