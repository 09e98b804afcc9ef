' Holds the drawing state of one sprite: name, visibility, priority, size, position, rotation
' centre, scale, angle, transparency, tint color, a dictionary of named hit rectangles, and an
' IsReference flag with a set of Ref values. Every property except LapColor simply reads or writes
' its private field with no checks, so callers must keep the values consistent. LapColor is the
' only computed property, and its alpha always comes from Transparent. Disposal follows the
' standard IDisposable pattern, guarded by a flag.
Imports System.Collections.Generic
Imports System.Drawing
Friend Class SpriteInfo
    Implements IDisposable
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ''' <summary>
    ''' A named rectangle given as a position and a size. Values of this type are stored in
    ''' HitAreaDic under a string key. Nothing here makes that key match strAreaName.
    ''' </summary>
    Friend Structure HitAreaStruct
        Dim strAreaName As String
        Dim intX As Integer
        Dim intY As Integer
        Dim intWidth As Integer
        Dim intHeight As Integer
    End Structure

    Private mstrName As String = String.Empty
    ''' <summary>
    ''' Each instance gets its own empty dictionary. The HitAreaDic getter returns this same object,
    ''' so callers add and remove hit areas on it directly. The setter replaces it outright.
    ''' </summary>
    Private mobjHitAreaDic As New Dictionary(Of String, HitAreaStruct)
    Private mblnIsShow As Boolean = False
    Private mintPriority As Integer = 0
    Private mintWidth As Integer = 0
    Private mintHeight As Integer = 0
    Private mintX As Integer = 0
    Private mintY As Integer = 0
    Private mintRotationCenterX As Integer = 0
    Private mintRotationCenterY As Integer = 0
    Private msngScale As Single = 1
    Private msngAngle As Single = 0
    Private mbytTransparent As Byte = 255
    ''' <summary>
    ''' Field initializers run in declaration order, so mbytTransparent is already 255 here. The
    ''' starting tint is therefore opaque white.
    ''' </summary>
    Private mobjColor As Color = Color.FromArgb(mbytTransparent, 255, 255, 255)
    Private mblnIsReference As Boolean = False
    Private mstrRefName As String = String.Empty
    Private mintRefX As Integer = 0
    Private mintRefY As Integer = 0
    Private mintRefWidth As Integer = 0
    Private mintRefHeight As Integer = 0

    Friend Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    Friend Property IsShow() As Boolean
        Get
            Return mblnIsShow
        End Get
        Set(ByVal value As Boolean)
            mblnIsShow = value
        End Set
    End Property

    Friend Property HitAreaDic() As Dictionary(Of String, HitAreaStruct)
        Get
            Return mobjHitAreaDic
        End Get
        Set(ByVal value As Dictionary(Of String, HitAreaStruct))
            mobjHitAreaDic = value
        End Set
    End Property
    ''' <summary>
    ''' Only stored here. No ordering or drawing by priority happens in this class.
    ''' </summary>
    Friend Property Priority() As Integer
        Get
            Return mintPriority
        End Get
        Set(ByVal value As Integer)
            mintPriority = value
        End Set
    End Property

    Friend Property Width() As Integer
        Get
            Return mintWidth
        End Get
        Set(ByVal value As Integer)
            mintWidth = value
        End Set
    End Property

    Friend Property Height() As Integer
        Get
            Return mintHeight
        End Get
        Set(ByVal value As Integer)
            mintHeight = value
        End Set
    End Property

    Friend Property X() As Integer
        Get
            Return mintX
        End Get
        Set(ByVal value As Integer)
            mintX = value
        End Set
    End Property

    Friend Property Y() As Integer
        Get
            Return mintY
        End Get
        Set(ByVal value As Integer)
            mintY = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separate from X and Y, with no transform worked out here. It is plain data for whatever
    ''' code draws the sprite.
    ''' </summary>
    Friend Property RotationCenterX() As Integer
        Get
            Return mintRotationCenterX
        End Get
        Set(ByVal value As Integer)
            mintRotationCenterX = value
        End Set
    End Property

    Friend Property RotationCenterY() As Integer
        Get
            Return mintRotationCenterY
        End Get
        Set(ByVal value As Integer)
            mintRotationCenterY = value
        End Set
    End Property

    Friend Property Scale() As Single
        Get
            Return msngScale
        End Get
        Set(ByVal value As Single)
            msngScale = value
        End Set
    End Property

    Friend Property Angle() As Single
        Get
            Return msngAngle
        End Get
        Set(ByVal value As Single)
            msngAngle = value
        End Set
    End Property

    ''' <summary>
    ''' As a Byte it is limited to 0 to 255. It is the single source of alpha for LapColor.
    ''' </summary>
    Friend Property Transparent() As Byte
        Get
            Return mbytTransparent
        End Get
        Set(ByVal value As Byte)
            mbytTransparent = value
        End Set
    End Property

    Friend Property LapColor() As Color
        Get
            ' The alpha is rebuilt from the current Transparent on every read. For example, with
            ' Transparent 128 and LapColor set to red (255,0,0), a read returns (128,255,0,0).
            ' After Transparent is changed to 64, the same read returns (64,255,0,0).
            Return Color.FromArgb(mbytTransparent, mobjColor)
        End Get
        Set(ByVal value As Color)
            ' Only the R, G and B of the incoming color are kept, and any alpha it carries is
            ' discarded.
            mobjColor = Color.FromArgb(mbytTransparent, value.R, value.G, value.B)
        End Set
    End Property

    ''' <summary>
    ''' This flag and the RefName, RefX, RefY, RefWidth and RefHeight values are stored
    ''' independently. Nothing in this class links them or checks them against each other.
    ''' </summary>
    Friend Property IsReference() As Boolean
        Get
            Return mblnIsReference
        End Get
        Set(ByVal value As Boolean)
            mblnIsReference = value
        End Set
    End Property

    Friend Property RefName() As String
        Get
            Return mstrRefName
        End Get
        Set(ByVal value As String)
            mstrRefName = value
        End Set
    End Property

    Friend Property RefX() As Integer
        Get
            Return mintRefX
        End Get
        Set(ByVal value As Integer)
            mintRefX = value
        End Set
    End Property

    Friend Property RefY() As Integer
        Get
            Return mintRefY
        End Get
        Set(ByVal value As Integer)
            mintRefY = value
        End Set
    End Property

    Friend Property RefWidth() As Integer
        Get
            Return mintRefWidth
        End Get
        Set(ByVal value As Integer)
            mintRefWidth = value
        End Set
    End Property

    Friend Property RefHeight() As Integer
        Get
            Return mintRefHeight
        End Get
        Set(ByVal value As Integer)
            mintRefHeight = value
        End Set
    End Property

#Region " IDisposable Support "
    Private Sub Cleanup()
    End Sub
    ''' <summary>
    ''' Cleanup runs only on the first call with disposing True. disposedValue is set to True on
    ''' every path, so later calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Cleanup()
            End If
        End If
        disposedValue = True
    End Sub

    Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object once Dispose has finished.
        System.GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
