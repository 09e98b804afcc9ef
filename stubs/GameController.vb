' Stand-in for a game controller (joystick). These machines have none and Windows' joystick
' interface is not to be had, so this only holds the state that a caller gives it.
' ゲームコントローラーの代替品です。取り付けられたコントローラーの状態を保持するだけです。

''' <summary>
''' JoyID ごとのゲームコントローラーの状態
''' </summary>
Public Class GameController
    ''' <summary>
    ''' 取り付けられたコントローラー
    ''' </summary>
    Private Shared mobjControllerDic As New Dictionary(Of Byte, GameController)

    ''' <summary>
    ''' スティックの X 座標
    ''' </summary>
    Public Property StickX As Integer
    ''' <summary>
    ''' スティックの Y 座標
    ''' </summary>
    Public Property StickY As Integer
    ''' <summary>
    ''' パッド (POV) の角度 (度、上が 0 で時計回り)。-1 は押されていない
    ''' </summary>
    Public Property PadAngle As Integer = -1
    ''' <summary>
    ''' ボタンの状態 (0 は離されている)
    ''' </summary>
    Public ReadOnly Property Buttons As Byte() = New Byte(31) {}

    ''' <summary>
    ''' コントローラーを取り付けます
    ''' </summary>
    Public Shared Function Attach(ByVal bytJoyID As Byte) As GameController
        Dim objController As New GameController
        mobjControllerDic(bytJoyID) = objController
        Return objController
    End Function

    ''' <summary>
    ''' 取り付けられたコントローラーを返します。なければ Nothing
    ''' </summary>
    Public Shared Function Find(ByVal bytJoyID As Byte) As GameController
        Dim objController As GameController = Nothing
        mobjControllerDic.TryGetValue(bytJoyID, objController)
        Return objController
    End Function
End Class
