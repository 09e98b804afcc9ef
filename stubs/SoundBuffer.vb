' Stand-in for a sound card's sound buffer. These machines have no sound card and DirectSound is
' not to be had: playing is handed to System.Media.SoundPlayer, volume and pan are only kept, and
' the play position is worked out from the time played and the WAV's byte rate.
' サウンドバッファの代替品です。
Imports System.IO
Imports System.Media
Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' WAV データから作るサウンドバッファ
''' </summary>
Public Class SoundBuffer
    Implements IDisposable

    Private mobjPlayer As SoundPlayer
    ''' <summary>
    ''' 1 秒あたりのバイト数
    ''' </summary>
    Private mintByteRate As Integer
    ''' <summary>
    ''' 波形データのバイト数
    ''' </summary>
    Private mlngLength As Long
    Private mobjClock As New Stopwatch
    Private mblnLooping As Boolean
    ''' <summary>
    ''' 鳴り終わりで SoundPlayer を止める時計 (音の出ない機械の Mono では、止めるまで回り続けます)
    ''' </summary>
    Private mobjPlayedOut As New Timer(Sub() mobjPlayer.Stop())

    ''' <summary>
    ''' 音量 (0 ～ 10000)
    ''' </summary>
    Public Property Volume As Integer = 10000
    ''' <summary>
    ''' パン (-10000 ～ 10000)
    ''' </summary>
    Public Property Pan As Integer = 0

    ''' <summary>
    ''' WAV データを読み込みます
    ''' </summary>
    ''' <exception cref="System.FormatException">WAV データではない場合に発生します</exception>
    Public Sub New(ByVal objStream As Stream)
        Dim objData As New MemoryStream
        objStream.CopyTo(objData)
        objData.Position = 0
        Using objReader As New WaveFileReader(objData)
            mintByteRate = objReader.WaveFormat.AverageBytesPerSecond
            mlngLength = objReader.Length
        End Using
        objData.Position = 0
        mobjPlayer = New SoundPlayer(objData)
    End Sub

    ''' <summary>
    ''' 先頭から再生します
    ''' </summary>
    Public Sub Play(ByVal blnLooping As Boolean)
        mblnLooping = blnLooping
        If blnLooping Then
            mobjPlayer.PlayLooping()
        Else
            mobjPlayer.Play()
        End If
        mobjClock.Restart()
        mobjPlayedOut.Change(If(blnLooping, Timeout.Infinite, CLng(mlngLength * 1000 / mintByteRate)), Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' 停止します
    ''' </summary>
    Public Sub [Stop]()
        mobjPlayer.Stop()
        mobjClock.Reset()
    End Sub

    ''' <summary>
    ''' 再生位置 (バイト)。停止中と再生し終えた後は 0
    ''' </summary>
    Public ReadOnly Property Position As Integer
        Get
            Dim lngPosition As Long = CLng(mobjClock.Elapsed.TotalSeconds * mintByteRate)
            If mlngLength = 0 Then
                Return 0
            ElseIf mblnLooping Then
                Return CInt(lngPosition Mod mlngLength)
            ElseIf lngPosition >= mlngLength Then
                Return 0
            End If
            Return CInt(lngPosition)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mobjPlayedOut.Dispose()
        mobjPlayer.Stop()
        mobjPlayer.Dispose()
    End Sub
End Class
