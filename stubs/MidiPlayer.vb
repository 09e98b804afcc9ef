' Stand-in for a MIDI player. These machines have no MIDI synthesizer: the file is read with
' NAudio.Midi and its length worked out from ticks and tempo, then it plays silently by the clock.
' MIDI プレーヤーの代替品です。
Imports NAudio.Midi

''' <summary>
''' 時計で無音再生する MIDI プレーヤー
''' </summary>
Public Class MidiPlayer
    ''' <summary>
    ''' テンポの指定がない場合の 4 分音符の長さ (マイクロ秒)
    ''' </summary>
    Private Const mintDEFAULT_TEMPO As Integer = 500000

    Private mdblLength As Double
    ''' <summary>
    ''' 一時停止・停止した時点の再生位置 (秒)
    ''' </summary>
    Private mdblOffset As Double
    Private mobjClock As New Stopwatch
    Private mblnLooping As Boolean

    ''' <summary>
    ''' 音量
    ''' </summary>
    Public Property Volume As Integer

    ''' <summary>
    ''' MIDI ファイルを読み込み、曲の長さを求めます
    ''' </summary>
    Public Sub New(ByVal strFileName As String)
        Dim objFile As New MidiFile(strFileName, False)
        Dim objTempoList As New List(Of TempoEvent)
        Dim lngEnd As Long = 0
        For intTrack As Integer = 0 To objFile.Tracks - 1
            For Each objEvent As MidiEvent In objFile.Events(intTrack)
                lngEnd = Math.Max(lngEnd, objEvent.AbsoluteTime)
                If TypeOf objEvent Is TempoEvent Then objTempoList.Add(DirectCast(objEvent, TempoEvent))
            Next
        Next
        objTempoList.Sort(Function(a, b) a.AbsoluteTime.CompareTo(b.AbsoluteTime))

        ' テンポが変わるごとに区切って秒に直す
        Dim lngTick As Long = 0
        Dim intTempo As Integer = mintDEFAULT_TEMPO
        For Each objTempo As TempoEvent In objTempoList
            If objTempo.AbsoluteTime >= lngEnd Then Exit For
            mdblLength += TicksToSeconds(objTempo.AbsoluteTime - lngTick, intTempo, objFile.DeltaTicksPerQuarterNote)
            lngTick = objTempo.AbsoluteTime
            intTempo = objTempo.MicrosecondsPerQuarterNote
        Next
        mdblLength += TicksToSeconds(lngEnd - lngTick, intTempo, objFile.DeltaTicksPerQuarterNote)
    End Sub

    Private Shared Function TicksToSeconds(ByVal lngTicks As Long, ByVal intTempo As Integer, ByVal intTicksPerQuarter As Integer) As Double
        Return lngTicks * (intTempo / 1000000.0) / intTicksPerQuarter
    End Function

    ''' <summary>
    ''' 現在の位置から再生します
    ''' </summary>
    Public Sub Play(ByVal blnLooping As Boolean)
        mblnLooping = blnLooping
        mobjClock.Start()
    End Sub

    ''' <summary>
    ''' 位置を保ったまま一時停止します
    ''' </summary>
    Public Sub Pause()
        mdblOffset = Position
        mobjClock.Reset()
    End Sub

    ''' <summary>
    ''' 停止して先頭に戻ります
    ''' </summary>
    Public Sub [Stop]()
        mdblOffset = 0
        mobjClock.Reset()
    End Sub

    ''' <summary>
    ''' 再生中かどうか。ループしない曲は最後まで来ると停止します
    ''' </summary>
    Public ReadOnly Property IsPlaying As Boolean
        Get
            If mobjClock.IsRunning AndAlso Not mblnLooping AndAlso mdblOffset + mobjClock.Elapsed.TotalSeconds >= mdblLength Then
                [Stop]()
            End If
            Return mobjClock.IsRunning
        End Get
    End Property

    ''' <summary>
    ''' 再生位置 (秒)
    ''' </summary>
    Public ReadOnly Property Position As Double
        Get
            If Not IsPlaying Then Return mdblOffset
            Dim dblPosition As Double = mdblOffset + mobjClock.Elapsed.TotalSeconds
            If mblnLooping AndAlso mdblLength > 0 Then dblPosition = dblPosition Mod mdblLength
            Return dblPosition
        End Get
    End Property
End Class
