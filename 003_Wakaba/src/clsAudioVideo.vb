Imports System.IO
Imports System.Reflection
Imports Devices

''' <summary>
''' 効果音と BGM を扱うクラス
''' </summary>
''' <remarks>
''' 効果音は名前ごとの <see cref="Devices.SoundBuffer">SoundBuffer</see> で、BGM は 1 曲の <see cref="Devices.MidiPlayer">MidiPlayer</see> で再生します。<para />
''' インスタンス作成後は、 <see cref="Initialize">Initialize</see> メソッドを使用して、初期化してください。
''' </remarks>
Friend Class clsAudioVideo
    Implements IDisposable

#Region "定数"
    ''' <summary>
    ''' サウンドファイルが見つかりません
    ''' </summary>
    Private Const mstrERR_AUDIO_SOUNDFILE As String = "サウンドファイルが見つかりません"
    ''' <summary>
    ''' WAVE 形式のデータではありません
    ''' </summary>
    Private Const mstrERR_AUDIO_FORMAT As String = "WAVE 形式のデータではありません"
    ''' <summary>
    ''' サウンドが見つかりません
    ''' </summary>
    Private Const mstrERR_AUDIO_SOUND As String = "サウンドが見つかりません"
    ''' <summary>
    ''' メディアファイルが見つかりません
    ''' </summary>
    Private Const mstrERR_AUDIO_MEDIAFILE As String = "メディアファイルが見つかりません"
#End Region 'From 定数
#Region "変数"
    ''' <summary>
    ''' 音を出す <see href="http://msdn.microsoft.com/ja-jp/library/system.windows.forms.form.aspx">Form</see>
    ''' </summary>
    Private mobjForm As Form
    ''' <summary>
    ''' 効果音 (サウンド名がキー)
    ''' </summary>
    Private mobjSoundDic As New Dictionary(Of String, SoundBuffer)
    ''' <summary>
    ''' BGM
    ''' </summary>
    Private mobjMedia As MidiPlayer
    ''' <summary>
    ''' BGM の音量 (曲を替えても引き継ぎます)
    ''' </summary>
    Private mintMediaVolume As Integer = Helper.Volumes.Max
#End Region 'From 変数
#Region "プロパティ"
    ''' <summary>
    ''' BGM を再生中かどうか
    ''' </summary>
    Friend ReadOnly Property IsMediaPlaying() As Boolean
        Get
            ' Nothing before the first MediaPlay and again after Cleanup, so this reads False in
            ' both states instead of throwing.
            Return Not mobjMedia Is Nothing AndAlso mobjMedia.IsPlaying
        End Get
    End Property
#End Region 'From プロパティ
#Region "初期化"
    ''' <summary>
    ''' 音を出す Form を設定します
    ''' </summary>
    Friend Sub Initialize(ByRef objForm As Form)
        Try
            ' Only keeps the reference; none of the sound or BGM calls below require it to be set
            ' first.
            Me.mobjForm = objForm
        Catch exp As Exception
            ' Every method in this class uses this pattern: it writes the message and stack trace
            ' to debug output, then rethrows with a bare Throw so the caller still gets the
            ' original exception and stack.
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From 初期化
#Region "効果音"
    ''' <summary>
    ''' WAVE ファイルから効果音を作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドファイルが見つかりません</c> か <c>WAVE 形式のデータではありません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundCreate(ByVal strSoundName As String, ByVal strFileName As String)
        Try
            ' Checked up front so the caller gets a message naming the file instead of the
            ' FileStream exception. The message joins the method name, the fixed text and the file
            ' name with CRLF.
            If Not File.Exists(strFileName) Then
                Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_AUDIO_SOUNDFILE & vbCrLf & strFileName)
            End If
            ' The stream is closed when the stream overload returns, so the file is not held open
            ' after the sound is registered.
            Using objStream As New FileStream(strFileName, FileMode.Open, FileAccess.Read)
                SoundCreate(strSoundName, objStream)
            End Using
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' WAVE データのストリームから効果音を作成します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>WAVE 形式のデータではありません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundCreate(ByVal strSoundName As String, ByVal objStream As Stream)
        Try
            Dim objSound As SoundBuffer
            Try
                ' Only a FormatException is rewrapped, with the sound name added and the original
                ' kept as the inner exception. Any other failure passes through unchanged.
                objSound = New SoundBuffer(objStream)
            Catch exp As FormatException
                Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_AUDIO_FORMAT & vbCrLf & strSoundName, exp)
            End Try
            ' Adding a name that already exists throws ArgumentException, so replacing a sound
            ' needs SoundDelete first.
            mobjSoundDic.Add(strSoundName, objSound)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音を止めて削除します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundDelete(ByVal strSoundName As String)
        Try
            ' GetSound throws for an unknown name before anything changes. The buffer is disposed
            ' before its entry is dropped from the dictionary.
            GetSound(strSoundName).Dispose()
            mobjSoundDic.Remove(strSoundName)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' すべての効果音を止めて削除します
    ''' </summary>
    Friend Sub SoundDelete()
        Try
            ' The keys are copied to a list first because SoundDelete removes entries; enumerating
            ' Keys directly while removing would throw InvalidOperationException.
            For Each strSoundName As String In mobjSoundDic.Keys.ToList()
                SoundDelete(strSoundName)
            Next
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音を先頭から再生します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundPlay(ByVal strSoundName As String, ByVal blnLooping As Boolean)
        Try
            ' Every per-sound method goes through GetSound, so an unknown name fails with the same
            ' message. Playback is left to SoundBuffer.
            GetSound(strSoundName).Play(blnLooping)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音を止めます
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundStop(ByVal strSoundName As String)
        Try
            GetSound(strSoundName).Stop()
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音の音量 (0 ～ 10000) を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundVolume(ByVal strSoundName As String, ByVal intVolume As Integer)
        Try
            ' The value is passed straight to the buffer without a range check here.
            GetSound(strSoundName).Volume = intVolume
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音のパン (-10000 ～ 10000) を設定します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub SoundPan(ByVal strSoundName As String, ByVal intPan As Integer)
        Try
            GetSound(strSoundName).Pan = intPan
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 効果音の再生位置 (バイト)
    ''' </summary>
    ''' <exception cref="System.Exception"><c>サウンドが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function SoundPosition(ByVal strSoundName As String) As Integer
        Try
            Return GetSound(strSoundName).Position
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' 効果音を返します
    ''' </summary>
    Private Function GetSound(ByVal strSoundName As String) As SoundBuffer
        If Not mobjSoundDic.ContainsKey(strSoundName) Then
            ' MethodBase.GetCurrentMethod reports GetSound here, so the message names GetSound
            ' rather than the public method that was called.
            Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_AUDIO_SOUND & vbCrLf & strSoundName)
        End If
        Return mobjSoundDic(strSoundName)
    End Function
#End Region 'From 効果音
#Region "BGM"
    ''' <summary>
    ''' 再生中の曲を止め、MIDI ファイルを再生します
    ''' </summary>
    ''' <exception cref="System.Exception"><c>メディアファイルが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub MediaPlay(ByVal strFileName As String, ByVal blnLooping As Boolean)
        Try
            ' The file is checked before MediaStop, so a missing file leaves the current song
            ' playing.
            If Not File.Exists(strFileName) Then
                Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_AUDIO_MEDIAFILE & vbCrLf & strFileName)
            End If
            MediaStop()
            ' Each call replaces the previous player with a new MidiPlayer for the new file.
            mobjMedia = New MidiPlayer(strFileName)
            ' The stored volume is applied before Play, so a MediaVolume call made earlier, even
            ' with no song loaded, carries over. It starts at Helper.Volumes.Max.
            mobjMedia.Volume = mintMediaVolume
            mobjMedia.Play(blnLooping)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 位置を保ったまま曲を一時停止します
    ''' </summary>
    Friend Sub MediaPause()
        Try
            If Not mobjMedia Is Nothing Then
                ' Without a song this does nothing rather than throwing.
                mobjMedia.Pause()
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 曲を止めて先頭に戻します
    ''' </summary>
    Friend Sub MediaStop()
        Try
            If Not mobjMedia Is Nothing Then
                mobjMedia.Stop()
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 曲の音量 (0 ～ 10000) を設定します
    ''' </summary>
    Friend Sub MediaVolume(ByVal intVolume As Integer)
        Try
            ' The value is stored even when no player exists, so the next MediaPlay uses it.
            mintMediaVolume = intVolume
            If Not mobjMedia Is Nothing Then
                mobjMedia.Volume = intVolume
            End If
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 曲の再生位置 (秒)
    ''' </summary>
    Friend Function MediaPosition() As Double
        Try
            ' Returns 0 seconds when no song has been loaded.
            If mobjMedia Is Nothing Then
                Return 0
            End If
            Return mobjMedia.Position
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
#End Region 'From BGM
#Region "clean up"
    ''' <summary>
    '''  <see cref="Wakaba.clsAudioVideo"/> で確保した効果音と BGM の開放用メソッド
    ''' </summary>
    Private Sub Cleanup()
        Try
            ' Sounds are disposed and removed first; then the song is stopped and its reference
            ' dropped, so IsMediaPlaying reads False afterwards.
            SoundDelete()
            MediaStop()
            mobjMedia = Nothing
        Catch exp As Exception
            Debug.WriteLine(exp.Message & vbCrLf & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From clean up
#Region "デストラクタ"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs only on the first Dispose(True). The flag is set even when disposing is
        ' False, so a later Dispose(True) does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Cleanup()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize tells the runtime that no finalization is needed once the resources
        ' have been released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'From デストラクタ
End Class
