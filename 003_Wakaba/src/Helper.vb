''' <summary>
''' Bundles a window, a graphics layer, an audio/video layer and an input layer behind one object,
''' and forwards each public call to exactly one of them. New only builds the four subsystem
''' objects; Initialize then creates the Form and hands that same Form to each subsystem, so
''' Initialize has to run before the other members. Dispose tears the subsystems down first and the
''' Form last. Almost every forwarding method writes the exception message and stack trace to debug
''' output and rethrows it unchanged. The enums and structures nested at the end are the parameter
''' and return types of these forwarding calls.
''' </summary>
Public Class Helper
    Implements IDisposable

#Region "Member Variables"
    ''' <summary>
    ''' The Form shared by all four subsystems. It stays Nothing until an Initialize overload runs,
    ''' and Helper disposes it itself at the end of Cleanup.
    ''' </summary>
    Private mobjForm As Form
    ''' <summary>
    ''' These four are created in New, before any Form exists, so they hold no window until
    ''' Initialize passes mobjForm to each of them.
    ''' </summary>
    Private mobjWindow As clsWindow
    Private mobjGraphics As clsGraphics
    Private mobjAudio As clsAudioVideo
    Private mobjInput As clsInput
#End Region

#Region "New & Dispose"

    ''' <summary>
    ''' Builds the subsystems in a fixed order: window, graphics, audio, input. If any constructor
    ''' throws, the exception is logged and rethrown, and the caller gets no Helper instance.
    ''' </summary>
    Public Sub New()
        Try
            mobjWindow = New clsWindow
            mobjGraphics = New clsGraphics
            mobjAudio = New clsAudioVideo
            mobjInput = New clsInput
        Catch ex As Exception
            ' Debug.WriteLine is compiled only when the DEBUG constant is defined, so release
            ' builds skip the logging. A bare Throw keeps the original stack trace. Every wrapper
            ' in this class repeats this catch.
            Debug.WriteLine(ex.Message + vbCrLf + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Set to True only after Cleanup returns normally, so later Dispose calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False    ' dispose Áí@’è
    ''' <summary>
    ''' Releases the subsystems before the Form they were given in Initialize, so each subsystem's
    ''' own Dispose still runs while that Form exists. Each field is set to Nothing after disposal,
    ''' so a retried Cleanup skips whatever was already released.
    ''' </summary>
    Private Sub Cleanup()
        Try
            If Not mobjGraphics Is Nothing Then
                mobjGraphics.Dispose()
                mobjGraphics = Nothing
            End If
            If Not mobjAudio Is Nothing Then
                mobjAudio.Dispose()
                mobjAudio = Nothing
            End If
            If Not mobjInput Is Nothing Then
                mobjInput.Dispose()
                mobjInput = Nothing
            End If
            If Not mobjWindow Is Nothing Then
                mobjWindow.Dispose()
                mobjWindow = Nothing
            End If
            ' The Form goes last because all four subsystems were initialised against it.
            If Not mobjForm Is Nothing Then
                mobjForm.Dispose()
                mobjForm = Nothing
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message + vbCrLf + ex.StackTrace)
            Throw
        End Try

    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs whatever the value of disposing.
        If Not Me.disposedValue Then
            Cleanup()
        End If
        ' If Cleanup throws, execution never gets here, and the next Dispose call tries again. For
        ' example, if mobjAudio.Dispose fails, graphics is already Nothing, so the retry starts
        ' with audio.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic ‚Å’Ç‰Á‚³‚ê‚½ IDisposable Œ`®‚ÌƒR[ƒh‚Í
    ' ³‚µ‚‚İŠOŒ‡‚·‚é‚È‚Ç‚µ‚Ä‚­‚¾‚³‚¢BƒNƒŠ[ƒ“ƒAƒbƒvŒã‚ÌƒR[ƒhhƒŒ‚É“ü‚ê‚Ä‚­‚¾‚³‚¢B
    Public Sub Dispose() Implements IDisposable.Dispose
        ' “¯Œ Œ»ãã’E‚”j.
        Dispose(True)
        ' Tells the runtime that the object needs no finalizer pass, because cleanup has already
        ' been done.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

#Region "Initialize"

#Region "Initialize‚Ì‚È‚ñ‚©"
    ''' <summary>
    ''' Default setup: a 640 by 480 window, ScreenColor.High and SpriteSize.Max1024. It is the same
    ''' as calling the width/height overload with those values.
    ''' </summary>
    Public Sub Initialize()
        'Form‚ðì¬
        Try
            ' A new Form is created on each call. All three overloads configure the subsystems in
            ' the same order: window, graphics, input, audio.
            mobjForm = New Form
            mobjWindow.Initialize(mobjForm, 640, 480)
            mobjGraphics.Initialize(mobjForm, ScreenColor.High, SpriteSize.Max1024, 640, 480)
            mobjInput.Initialize(mobjForm)
            mobjAudio.Initialize(mobjForm)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same as the default overload, but the caller gives the size in pixels. Width and Height go
    ''' to both the window and the graphics layer, so the two stay the same size.
    ''' </summary>
    Public Sub Initialize(ByVal Width As Integer, ByVal Height As Integer, ByVal ScreenColor As ScreenColor, ByVal SpriteSize As SpriteSize)
        'Form‚ðì¬
        Try
            mobjForm = New Form
            mobjWindow.Initialize(mobjForm, Width, Height)
            mobjGraphics.Initialize(mobjForm, ScreenColor, SpriteSize, Width, Height)
            mobjInput.Initialize(mobjForm)
            mobjAudio.Initialize(mobjForm)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The size is chosen from the ScreenSize enum rather than given in pixels. The window and
    ''' graphics layers each receive that enum value and work out their own dimensions.
    ''' </summary>
    Public Sub Initialize(ByVal ScreenSize As ScreenSize, ByVal ScreenColor As ScreenColor, ByVal SpriteSize As SpriteSize)
        'Form‚ðì¬
        Try
            mobjForm = New Form
            mobjWindow.Initialize(mobjForm, ScreenSize)
            mobjGraphics.Initialize(mobjForm, ScreenColor, SpriteSize, ScreenSize)
            mobjInput.Initialize(mobjForm)
            mobjAudio.Initialize(mobjForm)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub
#End Region

#End Region

#Region "Graphics"

    ''' <summary>
    ''' The properties here have no Try block. Any exception from the graphics layer therefore
    ''' reaches the caller without being logged, and so does a NullReferenceException after Dispose.
    ''' </summary>
    Public Property ScreenFpsCount() As Integer
        Get
            Return mobjGraphics.ScreenFpsCount
        End Get
        Set(ByVal Value As Integer)
            mobjGraphics.ScreenFpsCount = Value
        End Set
    End Property

    Public Property ScreenFpsSkipCount() As Integer
        Get
            Return mobjGraphics.ScreenFpsSkipCount
        End Get
        Set(ByVal Value As Integer)
            mobjGraphics.ScreenFpsSkipCount = Value
        End Set
    End Property

    ''' <summary>
    ''' The order is mirrored between the two modes. For Full, the window switches before the
    ''' graphics layer. For Window, the graphics layer switches first and the window is restored
    ''' afterwards. Any other integer cast to ScreenMode reaches only the graphics layer.
    ''' </summary>
    Public Sub ScreenChange(ByVal ScreenMode As ScreenMode)
        Try
            ' The parameter has the same name as its enum type. VB reads ScreenMode.Full as the
            ' enum member, not as a member of the parameter, so this compares the argument with
            ' the constant.
            If ScreenMode = ScreenMode.Full Then mobjWindow.ChangeFull()
            mobjGraphics.ScreenChange(ScreenMode)
            If ScreenMode = ScreenMode.Window Then mobjWindow.ChangeWindow()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub ScreenRefresh(ByVal Sync60fps As Boolean)
        Try
            mobjGraphics.ScreenRefresh(Sync60fps)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Four SpriteCreate overloads register a named sprite: a blank one of a given size, one from
    ''' an image file, one from a Bitmap, or one cut from a rectangle of an existing sprite.
    ''' </summary>
    Public Sub SpriteCreate(ByVal SpriteName As String, ByVal SpriteWidth As Integer, ByVal SpriteHeight As Integer)
        Try
            mobjGraphics.SpriteCreate(SpriteName, SpriteWidth, SpriteHeight)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' TransparentColor picks which colour the graphics layer treats as see-through in the loaded
    ''' image.
    ''' </summary>
    Public Sub SpriteCreate(ByVal SpriteName As String, ByVal FileName As String, ByVal TransparentColor As TransparentColor)
        Try
            mobjGraphics.SpriteCreate(SpriteName, FileName, TransparentColor)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteCreate(ByVal SpriteName As String, ByVal Bitmap As System.Drawing.Bitmap, ByVal TransparentColor As TransparentColor)
        Try
            mobjGraphics.SpriteCreate(SpriteName, Bitmap, TransparentColor)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' RefSpriteName must name a sprite that already exists. X, Y, Width and Height select the
    ''' region in that sprite's pixel coordinates.
    ''' </summary>
    Public Sub SpriteCreate(ByVal SpriteName As String, ByVal RefSpriteName As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Try
            mobjGraphics.SpriteCreate(SpriteName, RefSpriteName, X, Y, Width, Height)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteDestroy(ByVal SpriteName As String)
        Try
            mobjGraphics.SpriteDestroy(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The parameterless overload calls the graphics layer's parameterless SpriteDestroy and names
    ''' no sprite.
    ''' </summary>
    Public Sub SpriteDestroy()
        Try
            mobjGraphics.SpriteDestroy()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Drawing priority and position are set in one call. SpriteInformation reports Priority, X and
    ''' Y back.
    ''' </summary>
    Public Sub SpritePosition(ByVal SpriteName As String, ByVal Priority As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            mobjGraphics.SpritePosition(SpriteName, Priority, X, Y)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteShow(ByVal SpriteName As String)
        Try
            mobjGraphics.SpriteShow(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteHide(ByVal SpriteName As String)
        Try
            mobjGraphics.SpriteHide(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteRotation(ByVal SpriteName As String, ByVal Angle As Single)
        Try
            mobjGraphics.SpriteRotation(SpriteName, Angle)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Single overload, this angle is a Short, so only whole-number angles fit. A
    ''' fractional value has to be converted first, and under Option Strict Off VB rounds it without
    ''' warning.
    ''' </summary>
    Public Sub SpriteRotation(ByVal SpriteName As String, ByVal Angle As Short, ByVal CenterX As Integer, ByVal CenterY As Integer)
        Try
            mobjGraphics.SpriteRotation(SpriteName, Angle, CenterX, CenterY)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteScale(ByVal SpriteName As String, ByVal Scale As Single)
        Try
            mobjGraphics.SpriteScale(SpriteName, Scale)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteColor(ByVal SpriteName As String, ByVal Color As System.Drawing.Color)
        Try
            mobjGraphics.SpriteColor(SpriteName, Color)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteReverse(ByVal SpriteName As String, ByVal Reverse As Reverse)
        Try
            mobjGraphics.SpriteReverse(SpriteName, Reverse)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The amount is a Byte, so it is limited to 0 through 255, the same type as
    ''' SpriteInfo.Transparent.
    ''' </summary>
    Public Sub SpriteTransparent(ByVal SpriteName As String, ByVal Transparent As Byte)
        Try
            mobjGraphics.SpriteTransparent(SpriteName, Transparent)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The destination coordinates are Short (from -32768 to 32767) while the source coordinates
    ''' are Integer. A destination beyond that range causes an overflow exception at the call site.
    ''' </summary>
    Public Sub SpriteCopy(ByVal DestSpriteName As String, ByVal DestX As Short, ByVal DestY As Short, ByVal SrcSpriteName As String, ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Try
            mobjGraphics.SpriteCopy(DestSpriteName, DestX, DestY, SrcSpriteName, SrcX, SrcY, Width, Height)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteFillColor(ByVal SpriteName As String, ByVal Color As System.Drawing.Color)
        Try
            mobjGraphics.SpriteFillColor(SpriteName, Color)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Four SpriteFillColor overloads cover the whole sprite or a rectangle, each with or without
    ''' an explicit Color. Without one, the graphics layer decides the fill colour.
    ''' </summary>
    Public Sub SpriteFillColor(ByVal SpriteName As String)
        Try
            mobjGraphics.SpriteFillColor(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteFillColor(ByVal SpriteName As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Color As Color)
        Try
            mobjGraphics.SpriteFillColor(SpriteName, X, Y, Width, Height, Color)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteFillColor(ByVal SpriteName As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Try
            mobjGraphics.SpriteFillColor(SpriteName, X, Y, Width, Height)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The text colour is a Brush, not a Color, so a gradient or texture brush can be passed as
    ''' well as a solid one.
    ''' </summary>
    Public Sub SpriteText(ByVal SpriteName As String, ByVal Message As String, ByVal X As Integer, ByVal Y As Integer, ByVal FontName As String, ByVal FontSize As Single, ByVal FontStyle As FontStyle, ByVal FontColor As Brush)
        Try
            mobjGraphics.SpriteText(SpriteName, Message, X, Y, FontName, FontSize, FontStyle, FontColor)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a named rectangular hit area to a sprite. SpriteHitRemove with only a sprite name calls
    ''' the graphics layer's overload without an area name, and the two-argument overload targets
    ''' one named area.
    ''' </summary>
    Public Sub SpriteHitAdd(ByVal SpriteName As String, ByVal AreaName As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Try
            mobjGraphics.SpriteHitAdd(SpriteName, AreaName, X, Y, Width, Height)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteHitRemove(ByVal SpriteName As String)
        Try
            mobjGraphics.SpriteHitRemove(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SpriteHitRemove(ByVal SpriteName As String, ByVal AreaName As String)
        Try
            mobjGraphics.SpriteHitRemove(SpriteName, AreaName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Function SpriteHitList(ByVal SpriteName As String) As List(Of HitName)
        Dim Temp As New List(Of HitName)
        Try
            ' The empty list made above is always replaced, either by this result or by the
            ' rethrown exception. The caller gets exactly what SpriteHitGet returns.
            Temp = mobjGraphics.SpriteHitGet(SpriteName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return Temp
    End Function

    ''' <summary>
    ''' Returns the Bitmap that the graphics layer hands out for this sprite, or the exception if
    ''' the call fails. Nothing is returned only if the graphics layer itself returns Nothing.
    ''' </summary>
    Public Function SpriteLock(ByVal SpriteName As String) As Bitmap
        Dim Temp As Bitmap = Nothing
        Try
            Temp = mobjGraphics.SpriteLock(SpriteName)

        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return Temp
    End Function

    ''' <summary>
    ''' BitMap is passed ByRef, so any value the graphics layer assigns to it, including Nothing,
    ''' replaces the caller's variable.
    ''' </summary>
    Public Sub SpriteUnlock(ByVal SpriteName As String, ByRef BitMap As Bitmap)
        Try
            mobjGraphics.SpriteUnlock(SpriteName, BitMap)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' SpriteInfo is a Structure, so the caller gets a copy. Changing its fields does not move or
    ''' change the sprite; use the Sprite* methods for that.
    ''' </summary>
    Public Function SpriteInformation(ByVal SpriteName As String) As SpriteInfo
        Dim TempInfo As New SpriteInfo
        Try
            TempInfo = mobjGraphics.SpriteInformation(SpriteName)

        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return TempInfo
    End Function

    Public Sub ScreenShot(ByVal FileName As String)
        Try
            mobjGraphics.ScreenShot(FileName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub
#End Region

#Region "Window"
    ''' <summary>
    ''' Reads and writes the window layer's closing flag directly, without the logging wrapper.
    ''' </summary>
    Public Property WindowClosing() As Boolean
        Get
            Return mobjWindow.WindowIsClosing
        End Get
        Set(ByVal Value As Boolean)
            mobjWindow.WindowIsClosing = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing before Initialize and after Dispose, because only those two points set
    ''' mobjForm.
    ''' </summary>
    Public Function WindowForm() As Form
        Try
            Return mobjForm
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try

    End Function

    Public Sub WindowIcon(ByVal FileName As String)
        Try
            mobjWindow.WindowIcon(FileName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub WindowIcon(ByVal Icon As Icon)
        Try
            mobjWindow.WindowIcon(Icon)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub WindowText(ByVal Text As String)
        Try
            mobjWindow.WindowText(Text)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub WindowShow()
        Try
            mobjWindow.WindowShow()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub WindowHide()
        Try
            mobjWindow.WindowHide()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

#End Region

#Region "AudioVideo"

#Region "Sound"
    ''' <summary>
    ''' Read-only and without a Try block. It reports the audio layer's IsMediaPlaying flag.
    ''' </summary>
    Public ReadOnly Property MediaPlaying() As Boolean
        Get
            Return mobjAudio.IsMediaPlaying
        End Get
    End Property

    Public Sub SoundCreate(ByVal SoundName As String, ByVal FileName As String)
        Try
            mobjAudio.SoundCreate(SoundName, FileName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SoundCreate(ByVal SoundName As String, ByVal SoundStream As System.IO.Stream)
        Try
            mobjAudio.SoundCreate(SoundName, SoundStream)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to SoundDelete. The parameterless overload below calls SoundDelete without a name.
    ''' </summary>
    Public Sub SoundDestroy(ByVal SoundName As String)
        Try
            mobjAudio.SoundDelete(SoundName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SoundDestroy()
        Try
            mobjAudio.SoundDelete()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SoundPlay(ByVal SoundName As String, ByVal Looping As Boolean)
        Try
            mobjAudio.SoundPlay(SoundName, Looping)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub SoundStop(ByVal SoundName As String)
        Try
            mobjAudio.SoundStop(SoundName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The value is passed through unchecked. The Volumes enum gives 0 to 10000 as named bounds,
    ''' for example CInt(Volumes.Max) = 10000.
    ''' </summary>
    Public Sub SoundVolume(ByVal SoundName As String, ByVal Volume As Integer)
        Try
            mobjAudio.SoundVolume(SoundName, Volume)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 only if the audio layer returns 0. On failure the exception is rethrown, so the
    ''' initial 0 is never returned.
    ''' </summary>
    Public Function SoundPosition(ByVal SoundName As String) As Integer
        Dim Position As Integer = 0
        Try
            Position = mobjAudio.SoundPosition(SoundName)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return Position
    End Function

    ''' <summary>
    ''' The value is passed through unchecked. Pans names -10000 for left, 0 for centre and 10000
    ''' for right.
    ''' </summary>
    Public Sub SoundPan(ByVal SoundName As String, ByVal Pan As Integer)
        Try
            mobjAudio.SoundPan(SoundName, Pan)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub
#End Region

#Region "BGM"
    ''' <summary>
    ''' Background media is started by file name each time, unlike sounds, which are first
    ''' registered with SoundCreate and then played by name.
    ''' </summary>
    Public Sub MediaPlay(ByVal FileName As String, ByVal Looping As Boolean)
        Try
            mobjAudio.MediaPlay(FileName, Looping)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub


    Public Sub MediaPause()
        Try
            mobjAudio.MediaPause()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub MediaStop()
        Try
            mobjAudio.MediaStop()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Sub MediaVolume(ByVal Volume As Integer)
        Try
            mobjAudio.MediaVolume(Volume)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' MediaPosition is a Double while SoundPosition is an Integer, so the two positions cannot be
    ''' compared without a conversion.
    ''' </summary>
    Public Function MediaPosition() As Double
        Dim Position As Double = 0.0
        Try
            Position = mobjAudio.MediaPosition()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return Position
    End Function

#End Region

#End Region

#Region "Input"
    ''' <summary>
    ''' The three click properties are read-only and come straight from the input layer, with no Try
    ''' block.
    ''' </summary>
    Public ReadOnly Property MouseClickLeft() As Boolean
        Get
            Return mobjInput.MouseClickLeft
        End Get
    End Property

    Public ReadOnly Property MouseClickWheel() As Boolean
        Get
            Return mobjInput.MouseClickWheel
        End Get
    End Property

    Public ReadOnly Property MouseClickRight() As Boolean
        Get
            Return mobjInput.MouseClickRight
        End Get
    End Property

    ''' <summary>
    ''' MouseX, MouseY and MouseWheel can also be set; the new value is written into the input
    ''' layer's own fields.
    ''' </summary>
    Public Property MouseX() As Integer
        Get
            Return mobjInput.MouseX
        End Get
        Set(ByVal Value As Integer)
            mobjInput.MouseX = Value
        End Set
    End Property

    Public Property MouseY() As Integer
        Get
            Return mobjInput.MouseY
        End Get
        Set(ByVal Value As Integer)
            mobjInput.MouseY = Value
        End Set
    End Property

    Public Property MouseWheel() As Integer
        Get
            Return mobjInput.MouseWheel
        End Get
        Set(ByVal Value As Integer)
            mobjInput.MouseWheel = Value
        End Set
    End Property


    ''' <summary>
    ''' Asks the input layer whether one key code is down. Because KeyCodes has shared values, two
    ''' differently named members with the same number give the same answer.
    ''' </summary>
    Public Function KeyPush(ByVal KeyCode As KeyCodes) As Boolean
        Dim IsPush As Boolean = False
        Try
            IsPush = mobjInput.KeyGetPush(KeyCode)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return IsPush
    End Function


    ''' <summary>
    ''' Returns the input layer's list of codes. ArrayList items are Object, so each must be cast,
    ''' for example CType(item, KeyCodes), before it is compared with KeyCodes.
    ''' </summary>
    Public Function KeyPush() As ArrayList
        Dim KeyList As ArrayList = Nothing
        Try
            KeyList = mobjInput.KeyGetCode()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return KeyList
    End Function


    ''' <summary>
    ''' JoyID is a Byte, so device IDs from 0 to 255 can be passed. Any range check is left to the
    ''' input layer.
    ''' </summary>
    Public Function JoyAxisX(ByVal JoyID As Byte) As Integer
        Dim AxisX As Integer = 0
        Try
            AxisX = mobjInput.JoyGetStickX(JoyID)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return AxisX
    End Function

    Public Function JoyAxisY(ByVal JoyID As Byte) As Integer
        Dim AxisY As Integer = 0
        Try
            AxisY = mobjInput.JoyGetStickY(JoyID)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return AxisY
    End Function

    ''' <summary>
    ''' Returns the input layer's pad value as a plain Integer.
    ''' </summary>
    Public Function JoyPadDirection(ByVal JoyID As Byte) As Integer
        Dim PadDirection As Integer = 0
        Try
            PadDirection = mobjInput.JoyGetPad(JoyID)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return PadDirection
    End Function

    ''' <summary>
    ''' The button number goes through as given. The parameter name is spelled as shown, so
    ''' named-argument calls must use ButtonNubmer.
    ''' </summary>
    Public Function JoyPushButton(ByVal JoyID As Byte, ByVal ButtonNubmer As Byte) As Boolean
        Dim ButtonPush As Boolean = False
        Try
            ButtonPush = mobjInput.JoyGetButton(JoyID, ButtonNubmer)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return ButtonPush
    End Function

    ''' <summary>
    ''' The per-device overload returns the input layer's byte array, one element per reported
    ''' button.
    ''' </summary>
    Public Function JoyPushButton(ByVal JoyID As Byte) As Byte()
        Dim ButtonPush As Byte() = Nothing
        Try
            ButtonPush = mobjInput.JoyGetButton(JoyID)
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
        Return ButtonPush
    End Function
#End Region

#Region "Mouse"
    ''' <summary>
    ''' These call the WinForms Cursor class directly, not the input layer, so they affect the
    ''' cursor across the whole application. Hide and Show calls are counted, so two Hide calls need
    ''' two Show calls before the cursor appears again.
    ''' </summary>
    Public Sub MouseShow()
        Try
            Cursor.Show()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub
    Public Sub MouseHide()
        Try
            Cursor.Hide()
        Catch ex As Exception
            Debug.WriteLine(ex.Message + ex.StackTrace)
            Throw
        End Try
    End Sub
#End Region

#Region "Enum & Structure"
    ''' <summary>
    ''' Numbered clockwise from Up = 1 in eight steps, with Center = 0. For values 1 to 8, (value -
    ''' 1) * 45 gives degrees clockwise from up: Right = 3 gives 90 and LeftUp = 8 gives 315.
    ''' </summary>
    Public Enum Direction As Integer
        Center = 0
        Up = 1
        RightUp = 2
        Right = 3
        RightDown = 4
        Down = 5
        LeftDown = 6
        Left = 7
        LeftUp = 8
    End Enum

    ''' <summary>
    ''' One entry returned by SpriteHitList, pairing a sprite name with one of its hit area names.
    ''' </summary>
    Public Structure HitName
        Public SpriteName As String
        Public AreaName As String
    End Structure

    ''' <summary>
    ''' Several names share a value: CodeNext and CodePageDown are both 209, CodeUpArrow and CodeUp
    ''' both 200, and CodeBackSpace and CodeBack both 14. Such members compare equal, and ToString
    ''' on the value gives only one of the names.
    ''' </summary>
    Public Enum KeyCodes As Integer
        CodeSleep = 223
        CodeNext = 209
        CodeStop = 149
        CodeConvert = 121
        CodeDecimal = 83
        CodeX = 45
        CodeY = 21
        CodeEscape = 1
        CodeCircumflex = 144
        CodePageDown = 209
        CodeDownArrow = 208
        CodeRightArrow = 205
        CodeLeftArrow = 203
        CodePageUp = 201
        CodeUpArrow = 200
        CodeRightAlt = 184
        CodeNumPadSlash = 181
        CodeNumPadPeriod = 83
        CodeNumPadPlus = 78
        CodeNumPadMinus = 74
        CodeCapsLock = 58
        CodeLeftAlt = 56
        CodeNumPadStar = 55
        CodeBackSpace = 14
        CodeMediaSelect = 237
        CodeMail = 236
        CodeMyComputer = 235
        CodeWebBack = 234
        CodeWebForward = 233
        CodeWebStop = 232
        CodeWebRefresh = 231
        CodeWebFavorites = 230
        CodeWebSearch = 229
        CodeWake = 227
        CodePower = 222
        CodeApps = 221
        CodeRightWindows = 220
        CodeLeftWindows = 219
        CodeDown = 208
        CodeEnd = 207
        CodePrior = 201
        CodeUp = 200
        CodeHome = 199
        CodeRightMenu = 184
        CodeSysRq = 183
        CodeDivide = 181
        CodeNumPadComma = 179
        CodeWebHome = 178
        CodeVolumeUp = 176
        CodeVolumeDown = 174
        CodeMediaStop = 164
        CodePlayPause = 162
        CodeCalculator = 161
        CodeMute = 160
        CodeRightControl = 157
        CodeNumPadEnter = 156
        CodeNextTrack = 153
        CodeUnlabeled = 151
        CodeAX = 150
        CodeKanji = 148
        CodeUnderline = 147
        CodeColon = 146
        CodeAt = 145
        CodePrevTrack = 144
        CodeNumPadEquals = 141
        CodeAbntC2 = 126
        CodeYen = 125
        CodeNoConvert = 123
        CodeAbntC1 = 115
        CodeKana = 112
        CodeF15 = 102
        CodeF14 = 101
        CodeF13 = 100
        CodeF12 = 88
        CodeF11 = 87
        CodeOEM102 = 86
        CodeNumPad0 = 82
        CodeNumPad3 = 81
        CodeNumPad2 = 80
        CodeNumPad1 = 79
        CodeNumPad6 = 77
        CodeNumPad5 = 76
        CodeNumPad4 = 75
        CodeSubtract = 74
        CodeNumPad9 = 73
        CodeNumPad8 = 72
        CodeNumPad7 = 71
        CodeScroll = 70
        CodeNumlock = 69
        CodeF10 = 68
        CodeF9 = 67
        CodeF8 = 66
        CodeF7 = 65
        CodeF6 = 64
        CodeF5 = 63
        CodeF4 = 62
        CodeF3 = 61
        CodeF2 = 60
        CodeF1 = 59
        CodeCapital = 58
        CodeSpace = 57
        CodeLeftMenu = 56
        CodeMultiply = 55
        CodeRightShift = 54
        CodeSlash = 53
        CodePeriod = 52
        CodeComma = 51
        CodeM = 50
        CodeN = 49
        CodeB = 48
        CodeV = 47
        CodeC = 46
        CodeZ = 44
        CodeBackSlash = 43
        CodeLeftShift = 42
        CodeGrave = 41
        CodeApostrophe = 40
        CodeSemiColon = 39
        CodeL = 38
        CodeK = 37
        CodeJ = 36
        CodeH = 35
        CodeG = 34
        CodeF = 33
        CodeD = 32
        CodeS = 31
        CodeA = 30
        CodeLeftControl = 29
        CodeReturn = 28
        CodeRightBracket = 27
        CodeLeftBracket = 26
        CodeP = 25
        CodeO = 24
        CodeI = 23
        CodeU = 22
        CodeT = 20
        CodeR = 19
        CodeE = 18
        CodeW = 17
        CodeTab = 15
        CodeBack = 14
        CodeEquals = 13
        CodeMinus = 12
        CodeD0 = 11
        CodeD9 = 10
        CodeD8 = 9
        CodeD7 = 8
        CodeD6 = 7
        CodeD5 = 6
        CodeD4 = 5
        CodeD3 = 4
        CodeD2 = 3
        CodeD1 = 2
        CodeInsert = 210
        CodeRight = 205
        CodeLeft = 203
        CodePause = 197
        CodeAdd = 78
        CodeDelete = 211
        CodeQ = 16
    End Enum

    ''' <summary>
    ''' Named bounds and midpoint for SoundPan. The parameter itself is a plain Integer.
    ''' </summary>
    Public Enum Pans As Integer
        Left = -10000
        Center = 0
        Right = 10000
    End Enum

    ''' <summary>
    ''' The values 0, 1 and 2 are distinct, not bit flags. No single named value flips both ways at
    ''' once.
    ''' </summary>
    Public Enum Reverse As Integer
        None = 0
        Horizon = 1
        Vertical = 2
    End Enum

    Public Enum ScreenColor As Integer
        High = 0
        Full = 1
    End Enum

    ''' <summary>
    ''' ScreenChange tests only these two values.
    ''' </summary>
    Public Enum ScreenMode As Integer
        Window = 0
        Full = 1
    End Enum

    ''' <summary>
    ''' Sequential values passed to both the window and graphics layers by the ScreenSize Initialize
    ''' overload.
    ''' </summary>
    Public Enum ScreenSize As Integer
        VGA = 0
        SVGA = 1
        XGA = 2
        SXGA = 3
        ''' <summary>
        ''' The leading underscore is needed because a VB identifier cannot start with a digit.
        ''' </summary>
        _720p = 4
        WXGA768 = 5
        WXGA800 = 6
        WXGA_PLUS = 7
        SXGA_PLUS = 8
        WSXGA_PLUS = 9
        UXGA = 10
        FULL_HD = 11
        WUXGA = 12
    End Enum

    ''' <summary>
    ''' The value type returned by SpriteInformation, holding one sprite's state as the graphics
    ''' layer reports it.
    ''' </summary>
    Public Structure SpriteInfo
        Public Name As String
        Public IsShow As Boolean
        Public Priority As Integer
        Public Width As Integer
        Public Height As Integer
        Public X As Integer
        Public Y As Integer
        Public Scale As Single
        Public Angle As Single
        Public Transparent As Byte
        Public IsReference As Boolean
    End Structure

    ''' <summary>
    ''' Chosen once in Initialize and passed on to the graphics layer.
    ''' </summary>
    Public Enum SpriteSize As Integer
        Max1024 = 0
        Max2048 = 1
        Max4096 = 2
    End Enum

    ''' <summary>
    ''' Passed to the file and Bitmap SpriteCreate overloads. None is 8, between Blue and Magenta,
    ''' so a numeric range of these values does not separate the named colours from None.
    ''' </summary>
    Public Enum TransparentColor As Integer
        PictureTopLeft = 0
        PictureTopRight = 1
        PictureBottomLeft = 2
        PictureBottomRight = 3
        Black = 4
        Red = 5
        Green = 6
        Blue = 7
        None = 8
        Magenta = 9
        White = 10
        Gray = 11
    End Enum

    ''' <summary>
    ''' Named bounds for SoundVolume and MediaVolume. Both take a plain Integer and do no range
    ''' check here.
    ''' </summary>
    Public Enum Volumes As Integer
        Min = 0
        Max = 10000
    End Enum
#End Region

End Class
