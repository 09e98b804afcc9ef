Imports System.Reflection
Imports Devices

''' <summary>
''' キーボード・マウス・ジョイスティックの入力を扱うクラス
''' </summary>
''' <remarks>
''' キーボードとマウスは <see cref="Initialize">Initialize</see> で渡された <see cref="System.Windows.Forms.Form">Windows フォーム</see> のイベントから読み取ります。<para />
''' ジョイスティックは <see cref="Devices.GameController">GameController</see> から読み取ります。
''' </remarks>
Friend Class clsInput
    Implements IDisposable

#Region "定数"
    ''' <summary>
    ''' ジョイスティックが見つかりません
    ''' </summary>
    Private Const mstrERR_INPUT_JOYSTICK As String = "ジョイスティックが見つかりません"
    ''' <summary>
    ''' パッドが押されていない角度
    ''' </summary>
    Private Const mintPAD_CENTER As Integer = -1
#End Region 'From 定数
#Region "変数"
    ''' <summary>
    ''' Windows フォームのキーと DirectInput のキーコードの対応
    ''' </summary>
    Private Shared mobjKeyDic As Dictionary(Of Keys, Helper.KeyCodes) = CreateKeyDic()
    ''' <summary>
    ''' 押されているキー
    ''' </summary>
    Private mobjPushKeyList As New List(Of Helper.KeyCodes)
    ''' <summary>
    ''' 押されているマウスボタン
    ''' </summary>
    Private mobjMouseButtons As MouseButtons = MouseButtons.None
    ''' <summary>
    ''' マウスホイールの移動量の合計
    ''' </summary>
    Private mintMouseWheel As Integer
    ''' <summary>
    ''' 入力を受け取る <see href="http://msdn.microsoft.com/ja-jp/library/system.windows.forms.form.aspx">Form</see>
    ''' </summary>
    Private WithEvents mobjForm As Form
#End Region 'From 変数
#Region "初期化"
    ''' <summary>
    ''' Form のキーボードとマウスの入力を受け取り始めます
    ''' </summary>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub Initialize(ByRef objForm As Form)
        ' Storing the form in the WithEvents field attaches the Handles methods below to that
        ' form, and replacing it moves them to the new form. KeyPreview = True lets the form raise
        ' KeyDown and KeyUp before a focused child control handles the key. Without it, keys typed
        ' while a control has focus would never reach mobjPushKeyList.
        Try
            Me.mobjForm = objForm
            Me.mobjForm.KeyPreview = True
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' 対応表を作ります
    ''' </summary>
    ''' <remarks>同じ名前 (Code を除く) のキーを対応させ、名前の違うキーを加えます</remarks>
    Private Shared Function CreateKeyDic() As Dictionary(Of Keys, Helper.KeyCodes)
        ' Runs once, when the shared field mobjKeyDic is initialized. Each Keys name is matched to
        ' a KeyCodes name with "Code" in front, ignoring case: for example, Keys.A becomes
        ' "CodeA". The indexer is used rather than Add, so a name that appears twice overwrites
        ' the earlier entry instead of throwing.
        Dim objKeyDic As New Dictionary(Of Keys, Helper.KeyCodes)
        Dim objCode As Helper.KeyCodes
        For Each objKey As Keys In [Enum].GetValues(GetType(Keys))
            If [Enum].TryParse("Code" & objKey.ToString(), True, objCode) Then
                objKeyDic(objKey) = objCode
            End If
        Next
        ' The explicit entries below override any name match. Keys.Return and Keys.Enter share one
        ' value, so this pins the code whichever name ToString gave. The generic ShiftKey,
        ' ControlKey and Menu values are what KeyDown reports as KeyCode, so either Shift key
        ' records CodeLeftShift.
        objKeyDic(Keys.Return) = Helper.KeyCodes.CodeReturn
        objKeyDic(Keys.ShiftKey) = Helper.KeyCodes.CodeLeftShift
        objKeyDic(Keys.LShiftKey) = Helper.KeyCodes.CodeLeftShift
        objKeyDic(Keys.RShiftKey) = Helper.KeyCodes.CodeRightShift
        objKeyDic(Keys.ControlKey) = Helper.KeyCodes.CodeLeftControl
        objKeyDic(Keys.LControlKey) = Helper.KeyCodes.CodeLeftControl
        objKeyDic(Keys.RControlKey) = Helper.KeyCodes.CodeRightControl
        objKeyDic(Keys.Menu) = Helper.KeyCodes.CodeLeftAlt
        objKeyDic(Keys.LMenu) = Helper.KeyCodes.CodeLeftAlt
        objKeyDic(Keys.RMenu) = Helper.KeyCodes.CodeRightAlt
        objKeyDic(Keys.OemMinus) = Helper.KeyCodes.CodeMinus
        objKeyDic(Keys.Oemplus) = Helper.KeyCodes.CodeEquals
        objKeyDic(Keys.OemOpenBrackets) = Helper.KeyCodes.CodeLeftBracket
        objKeyDic(Keys.OemCloseBrackets) = Helper.KeyCodes.CodeRightBracket
        objKeyDic(Keys.OemSemicolon) = Helper.KeyCodes.CodeSemiColon
        objKeyDic(Keys.OemQuotes) = Helper.KeyCodes.CodeApostrophe
        objKeyDic(Keys.Oemtilde) = Helper.KeyCodes.CodeGrave
        objKeyDic(Keys.OemPipe) = Helper.KeyCodes.CodeBackSlash
        objKeyDic(Keys.OemBackslash) = Helper.KeyCodes.CodeOEM102
        objKeyDic(Keys.Oemcomma) = Helper.KeyCodes.CodeComma
        objKeyDic(Keys.OemPeriod) = Helper.KeyCodes.CodePeriod
        objKeyDic(Keys.OemQuestion) = Helper.KeyCodes.CodeSlash
        Return objKeyDic
    End Function
#End Region 'From 初期化
#Region "キーボード"
    ''' <summary>
    ''' キーが押されているかどうか
    ''' </summary>
    Friend Function KeyGetPush(ByVal objKeyCode As Helper.KeyCodes) As Boolean
        Try
            ' Reads the list that the KeyDown and KeyUp handlers maintain, so it reflects the last
            ' form events, not a live poll of the keyboard.
            Return mobjPushKeyList.Contains(objKeyCode)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' 押されているキーのキーコードの一覧
    ''' </summary>
    Friend Function KeyGetCode() As ArrayList
        Try
            ' A copy is returned, so the caller can keep or change it without touching the
            ' internal list, and later key events don't alter it.
            Return New ArrayList(mobjPushKeyList)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
#End Region 'From キーボード
#Region "マウス"
    ''' <summary>
    ''' 左ボタンが押されているかどうか
    ''' </summary>
    Friend ReadOnly Property MouseClickLeft() As Boolean
        Get
            ' The field is a set of flags because several buttons can be held at once, so each
            ' property tests only its own bit.
            Return (mobjMouseButtons And MouseButtons.Left) <> 0
        End Get
    End Property
    ''' <summary>
    ''' 右ボタンが押されているかどうか
    ''' </summary>
    Friend ReadOnly Property MouseClickRight() As Boolean
        Get
            Return (mobjMouseButtons And MouseButtons.Right) <> 0
        End Get
    End Property
    ''' <summary>
    ''' ホイール (中ボタン) が押されているかどうか
    ''' </summary>
    Friend ReadOnly Property MouseClickWheel() As Boolean
        Get
            Return (mobjMouseButtons And MouseButtons.Middle) <> 0
        End Get
    End Property
    ''' <summary>
    ''' ウィンドウの描画領域でのマウスの X 座標。設定するとマウスが移動します
    ''' </summary>
    Friend Property MouseX() As Integer
        Get
            ' The screen cursor position is converted to client coordinates, so values can be
            ' negative or past the client size when the cursor is outside. Initialize must have
            ' run first, because a Nothing form raises NullReferenceException.
            Return Me.mobjForm.PointToClient(Cursor.Position).X
        End Get
        Set(ByVal value As Integer)
            ' The current Y is read back through MouseY so only X changes, then the point is
            ' converted to screen coordinates. For example, with the client origin at screen (100,
            ' 50) and the cursor at client Y 20, setting 10 moves the cursor to (110, 70).
            Cursor.Position = Me.mobjForm.PointToScreen(New Point(value, MouseY))
        End Set
    End Property
    ''' <summary>
    ''' ウィンドウの描画領域でのマウスの Y 座標。設定するとマウスが移動します
    ''' </summary>
    Friend Property MouseY() As Integer
        Get
            Return Me.mobjForm.PointToClient(Cursor.Position).Y
        End Get
        Set(ByVal value As Integer)
            ' Mirror of the MouseX setter: the current X is kept and only Y moves.
            Cursor.Position = Me.mobjForm.PointToScreen(New Point(MouseX, value))
        End Set
    End Property
    ''' <summary>
    ''' ホイールの移動量の合計。設定すると合計を置き換えます
    ''' </summary>
    Friend Property MouseWheel() As Integer
        Get
            ' The sum only grows or shrinks through wheel events and is never reset here, so a
            ' caller sets it to 0 after reading to consume the movement.
            Return mintMouseWheel
        End Get
        Set(ByVal value As Integer)
            mintMouseWheel = value
        End Set
    End Property
#End Region 'From マウス
#Region "ジョイスティック"
    ''' <summary>
    ''' スティックの X 座標
    ''' </summary>
    ''' <exception cref="System.Exception"><c>ジョイスティックが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function JoyGetStickX(ByVal bytJoyID As Byte) As Integer
        Try
            ' The controller is looked up again on every call, so unplugging it makes the next
            ' call throw the "not found" exception.
            Return GetController(bytJoyID).StickX
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' スティックの Y 座標
    ''' </summary>
    ''' <exception cref="System.Exception"><c>ジョイスティックが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function JoyGetStickY(ByVal bytJoyID As Byte) As Integer
        Try
            Return GetController(bytJoyID).StickY
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' パッドの方向 (<see cref="Helper.Direction">Helper.Direction</see> の値)
    ''' </summary>
    ''' <remarks>0 は中央、1 の上から時計回りに 45 度ごと 8 の左上まで</remarks>
    ''' <exception cref="System.Exception"><c>ジョイスティックが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function JoyGetPad(ByVal bytJoyID As Byte) As Integer
        Try
            ' PadAngle is in degrees clockwise from up, and mintPAD_CENTER means nothing is
            ' pressed. Otherwise the angle is shifted by 22.5 and wrapped at 360 so that each
            ' 45-degree sector is centred on its direction. For example, 350 gives 12.5 / 45,
            ' which floors to 0 and yields Up. An angle of 100 gives 122.5 / 45, which floors to 2
            ' and yields Up + 2, the right direction in the remarks' numbering.
            Dim intAngle As Integer = GetController(bytJoyID).PadAngle
            If intAngle = mintPAD_CENTER Then
                Return Helper.Direction.Center
            End If
            '各方向の前後 22.5 度をその方向とする
            Return CInt(Math.Floor(((intAngle + 22.5) Mod 360) / 45)) + Helper.Direction.Up
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' ボタンが押されているかどうか
    ''' </summary>
    ''' <exception cref="System.Exception"><c>ジョイスティックが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function JoyGetButton(ByVal bytJoyID As Byte, ByVal bytButtonNumber As Byte) As Boolean
        Try
            ' Any nonzero byte counts as pressed. A button number past the end of the array raises
            ' IndexOutOfRangeException.
            Return GetController(bytJoyID).Buttons(bytButtonNumber) <> 0
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' すべてのボタンの状態
    ''' </summary>
    ''' <exception cref="System.Exception"><c>ジョイスティックが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Function JoyGetButton(ByVal bytJoyID As Byte) As Byte()
        Try
            ' Clone gives the caller its own array, so changes to it don't reach the controller's
            ' state.
            Return CType(GetController(bytJoyID).Buttons.Clone(), Byte())
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' 取り付けられたコントローラーを返します
    ''' </summary>
    Private Function GetController(ByVal bytJoyID As Byte) As GameController
        ' A missing controller becomes an exception whose message holds this method's name, the
        ' error text and the ID on separate lines. That is why the callers' docs promise the
        ' message contains the text.
        Dim objController As GameController = GameController.Find(bytJoyID)
        If objController Is Nothing Then
            Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_INPUT_JOYSTICK & vbCrLf & bytJoyID)
        End If
        Return objController
    End Function
#End Region 'From ジョイスティック
#Region "Windows フォームイベント"
    ''' <summary>
    ''' 押されたキーを記録します
    ''' </summary>
    Private Sub mobjForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles mobjForm.KeyDown
        Dim objCode As Helper.KeyCodes
        ' Holding a key raises KeyDown repeatedly through auto-repeat. The Contains check keeps
        ' each code listed at most once, so the single Remove in KeyUp is enough to clear it. Keys
        ' missing from the dictionary are ignored.
        If mobjKeyDic.TryGetValue(e.KeyCode, objCode) AndAlso Not mobjPushKeyList.Contains(objCode) Then
            mobjPushKeyList.Add(objCode)
        End If
    End Sub
    ''' <summary>
    ''' 離されたキーを消します
    ''' </summary>
    Private Sub mobjForm_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles mobjForm.KeyUp
        Dim objCode As Helper.KeyCodes
        If mobjKeyDic.TryGetValue(e.KeyCode, objCode) Then
            mobjPushKeyList.Remove(objCode)
        End If
    End Sub
    ''' <summary>
    ''' 押されたマウスボタンを記録します
    ''' </summary>
    Private Sub mobjForm_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mobjForm.MouseDown
        ' OR adds the pressed button to the flags. For example, holding Left and then pressing
        ' Right gives Left Or Right.
        mobjMouseButtons = mobjMouseButtons Or e.Button
    End Sub
    ''' <summary>
    ''' 離されたマウスボタンを消します
    ''' </summary>
    Private Sub mobjForm_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mobjForm.MouseUp
        ' And Not clears only the released button's bit and leaves the others held.
        mobjMouseButtons = mobjMouseButtons And Not e.Button
    End Sub
    ''' <summary>
    ''' ホイールの移動量を足します
    ''' </summary>
    Private Sub mobjForm_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mobjForm.MouseWheel
        ' Delta is positive when the wheel turns away from the user, so the sum is signed.
        mintMouseWheel += e.Delta
    End Sub
#End Region 'From Windows フォームイベント
#Region "clean up"
    ''' <summary>
    ''' Form のイベントの受け取りをやめます
    ''' </summary>
    Private Sub Cleanup()
        Try
            ' Setting the WithEvents field to Nothing detaches all the event handlers, and
            ' clearing the list drops keys that would otherwise stay pressed.
            Me.mobjForm = Nothing
            Me.mobjPushKeyList.Clear()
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
        ' Cleanup runs only on an explicit Dispose, but the flag is set in both cases, so a second
        ' Dispose does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Cleanup()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector not to run finalization for this object, since cleanup is
        ' already done.
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'From デストラクタ
End Class
