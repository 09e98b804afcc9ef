Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

''' <summary>
''' ウィンドウの操作を扱うクラス
''' </summary>
''' <remarks>
''' このクラスは <see cref="System.Windows.Forms.Form">Windows フォーム</see> のラッパークラスです。<para />
''' インスタンス作成後は、 <see cref="Initialize">Initialize</see> メソッドを使用して、初期化してください。<para />
''' このクラスに含まれるメソッドを使用して初期化した場合、デフォルトで基本的な設定を行います。<para />
''' コード内で <see cref="System.Windows.Forms.Control">Windows フォームコントロール</see> の挿入・置換を行わない場合、クラス内の最低限の機能は正常に動作します。<para />
''' 追加した <see cref="System.Windows.Forms.Control">Windows フォームコントロール</see> を使用する場合は、
''' <see href="http://www.google.co.jp/">Microsoft Windows フォームアプリケーションに関して詳しく知る<para /></see>
''' </remarks>
Friend Class clsWindow
    Implements IDisposable

#Region "定数"
    ''' <summary>
    ''' アイコンファイルが見つかりません
    ''' </summary>
    Private Const mstrERR_WINDOW_ICONFILE As String = "アイコンファイルが見つかりません"
    ''' <summary>
    ''' 対応しない解像度です
    ''' </summary>
    Private Const mstrERR_WINDOW_RESOLUTION As String = "対応しない解像度です"
#End Region 'From 定数
#Region "変数"
    ''' <summary>
    ''' ウィンドウの左座標
    ''' </summary>
    Private mintLeft As Integer
    ''' <summary>
    ''' ウィンドウの上座標
    ''' </summary>
    Private mintTop As Integer
    ''' <summary>
    ''' 閉じられるメソッドが発生したかどうか
    ''' </summary>
    ''' <remarks>
    ''' このプロパティは、 <see cref="mobjForm_Closing">ウィンドウの閉じるメソッド</see> にて操作されます。<para />
    ''' このプロパティをもとに <see href="http://www.google.co.jp/">ゲームループ</see> でウィンドウが閉じられたことを検知できます。<para />
    ''' </remarks>
    Private mblnIsClosing As Boolean
    ''' <summary>
    ''' <see href="http://msdn.microsoft.com/ja-jp/library/system.windows.forms.form.aspx">Form</see>
    ''' </summary>
    ''' <remarks>
    ''' このオブジェクトは <see cref="Initialize">Initializeメソッド</see> にて初期化してください
    ''' </remarks>
    Private WithEvents mobjForm As Form
#End Region 'From 変数
#Region "プロパティ"
    ''' <summary>
    ''' ウィンドウが閉じられる動作が発生したかどうか
    ''' </summary>
    Public Property WindowIsClosing() As Boolean
        Get
            Return Me.mblnIsClosing
        End Get
        Set(ByVal value As Boolean)
            ' Setting this back to False lets the game loop dismiss a close request it has
            ' decided to ignore.
            Me.mblnIsClosing = value
        End Set
    End Property
#End Region 'From プロパティ
#Region "基本操作"
    ''' <summary>
    ''' Form と画面サイズの両方を設定します
    ''' </summary>
    ''' <remarks>
    ''' <paramref name="intWidth">,<paramref name="intHeight">で指定された値で <paramref name="objForm">オブジェクト</paramref> の大きさを変更し、Show メソッドを実行するだけです
    ''' </remarks>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub Initialize(ByRef objForm As Form, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Try
            ' Clearing the flag ensures that a newly attached form does not start with a close
            ' request left over from an earlier one.
            Me.mblnIsClosing = False
            Me.mobjForm = objForm
            ' ClientSize is the drawable area without the border and title bar. For example,
            ' 640 by 480 gives a 640 by 480 drawing surface and a larger outer window.
            Me.mobjForm.ClientSize = New Size(intWidth, intHeight)
            ' SetForm must run before Show. StartPosition only takes effect when the form is
            ' first shown, so calling it on a form that is already visible does not re-centre
            ' it.
            SetForm()
            Me.mobjForm.Show()
        Catch exp As Exception
            ' The exception is only logged to the debug output. The bare Throw then rethrows
            ' it with its original stack trace, so the caller still has to handle it.
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Form と画面サイズの両方を設定します
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します<para /><c>対応しない解像度です</c> を含むメッセージで発生します</exception>
    Friend Sub Initialize(ByRef objForm As Form, ByVal objScreenSize As Helper.ScreenSize)
        Try
            Me.mblnIsClosing = False
            Me.mobjForm = objForm
            ' Each case sets the client area in pixels, not the outer window size. For
            ' example, _720p gives 1280 by 720.
            Select Case objScreenSize
                Case Helper.ScreenSize.VGA
                    Me.mobjForm.ClientSize = New Size(640, 480)
                Case Helper.ScreenSize.SVGA
                    Me.mobjForm.ClientSize = New Size(800, 600)
                Case Helper.ScreenSize.XGA
                    Me.mobjForm.ClientSize = New Size(1024, 768)
                Case Helper.ScreenSize.SXGA
                    Me.mobjForm.ClientSize = New Size(1280, 1024)
                Case Helper.ScreenSize._720p
                    Me.mobjForm.ClientSize = New Size(1280, 720)
                Case Helper.ScreenSize.WXGA768
                    Me.mobjForm.ClientSize = New Size(1280, 768)
                Case Helper.ScreenSize.WXGA800
                    Me.mobjForm.ClientSize = New Size(1280, 800)
                Case Helper.ScreenSize.WXGA_PLUS
                    Me.mobjForm.ClientSize = New Size(1440, 900)
                Case Helper.ScreenSize.SXGA_PLUS
                    Me.mobjForm.ClientSize = New Size(1400, 1050)
                Case Helper.ScreenSize.WSXGA_PLUS
                    Me.mobjForm.ClientSize = New Size(1680, 1050)
                Case Helper.ScreenSize.UXGA
                    Me.mobjForm.ClientSize = New Size(1600, 1200)
                Case Helper.ScreenSize.FULL_HD
                    Me.mobjForm.ClientSize = New Size(1920, 1080)
                Case Helper.ScreenSize.WUXGA
                    Me.mobjForm.ClientSize = New Size(1920, 1200)
                Case Else
                    ' Any ScreenSize value not listed above ends up here. The message is the
                    ' method name, a line break, then the resolution error text.
                    Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_WINDOW_RESOLUTION)
            End Select
            SetForm()
            Me.mobjForm.Show()
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' ウィンドウにアイコンを設定します
    ''' </summary>
    ''' <param name="strFileName">アイコンのファイル名</param>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します<para /><c>アイコンファイルが見つかりません</c> を含むメッセージで発生します</exception>
    Friend Sub WindowIcon(ByVal strFileName As String)
        Try
            ' The existence check lets the error message include the file name. A file that
            ' exists but is not a valid icon can still make the Icon constructor throw.
            If Not File.Exists(strFileName) Then
                Throw New Exception(MethodBase.GetCurrentMethod().Name & vbCrLf & mstrERR_WINDOW_ICONFILE & vbCrLf & strFileName)
            End If
            Me.mobjForm.Icon = New Icon(strFileName)
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' ウィンドウにアイコンを設定します
    ''' </summary>
    ''' <param name="objIcon">設定する <see cref="System.Drawing.Icon">Icon</see></param>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub WindowIcon(ByVal objIcon As Icon)
        Try
            Me.mobjForm.Icon = objIcon
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' ウィンドウのタイトルバーやタスクバーに表示される文字列を設定します
    ''' </summary>
    ''' <param name="strText">タイトルバー、タスクバーに表示する文字列</param>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub WindowText(ByVal strText As String)
        Try
            Me.mobjForm.Text = strText
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' ウィンドウを表示します
    ''' </summary>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub WindowShow()
        Try
            Me.mobjForm.Show()
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' ウィンドウを非表示にします
    ''' </summary>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub WindowHide()
        Try
            Me.mobjForm.Hide()
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' DirectX のフルスクリーンからウィンドウに戻す際のエラー回避
    ''' </summary>
    ''' <remarks>
    ''' <see href="http://www.google.co.jp/"></see>
    ''' </remarks>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub ChangeWindow()
        Try
            ' Restores the position saved by ChangeFull. If ChangeFull was never called, both
            ' values are 0 and the window moves to the top-left corner of the screen.
            Me.mobjForm.Left = mintLeft
            Me.mobjForm.Top = mintTop
            Me.mobjForm.ControlBox = True
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' DirectX のフルスクリーン用の Form に変更する
    ''' </summary>
    ''' <remarks>
    ''' ウィンドウの位置を保存し、コントロールボックスを無効化します
    ''' </remarks>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Friend Sub ChangeFull()
        Try
            ' The position must be saved before going full screen so that ChangeWindow can put
            ' the window back where it was.
            Me.mintLeft = Me.mobjForm.Left
            Me.mintTop = Me.mobjForm.Top
            ' Hiding the control box also removes the close button, so the user cannot raise a
            ' close request while in full-screen mode.
            Me.mobjForm.ControlBox = False
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Form に各種設定を行う
    ''' </summary>
    ''' <remarks>ウィンドウの最大化ボタン・ウィンドウのサイズ変更を無効化します</remarks>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Private Sub SetForm()
        Try
            'Form をディスプレイの中心に表示する
            Me.mobjForm.StartPosition = FormStartPosition.CenterScreen
            'Form の最大化ボタン無効化
            Me.mobjForm.MaximizeBox = False
            'Form の枠の変更を無効化
            Me.mobjForm.FormBorderStyle = FormBorderStyle.FixedSingle
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From 基本操作
#Region "Windows フォームイベント"
    ''' <summary>
    ''' ウィンドウの閉じられる動作を感知し、プロパティの操作を行います
    ''' </summary>
    ''' <param name="sender">イベントが発生した Form オブジェクト</param>
    ''' <param name="e">閉じられようとしたメソッドの Windows による情報を保持した <see href="http://msdn.microsoft.com/ja-jp/library/2bc15y78.aspx">CancelEventArgs</see></param>
    ''' <exception cref="System.Exception">Form オブジェクトの操作において問題が発生した場合に発生します</exception>
    Private Sub mobjForm_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles mobjForm.Closing
        Try
            'プロパティ化
            mblnIsClosing = True
            ' Cancelling here means the user can never close the window directly. The request
            ' is only recorded in mblnIsClosing, and the game loop must read WindowIsClosing
            ' and shut down on its own.
            e.Cancel = True
        Catch exp As Exception
            Debug.WriteLine(exp.Message & exp.StackTrace)
            Throw
        End Try
    End Sub
#End Region 'From Windows フォームイベント
#Region "clean up"
    ''' <summary>
    '''  <see cref="Wakaba.clsWindow"/> で個別に確保したリソースの開放用メソッド
    ''' </summary>
    ''' <remarks>
    ''' 個別のリソースの開放の仕方はプログラミング次第です<para />
    ''' </remarks>
    ''' <exception cref="System.Exception"></exception>
    Private Sub Cleanup()
        Try

            ' Skips the cleanup when Initialize was never called or the form has already been
            ' released.
            If Me.mobjForm Is Nothing Then
            Else
                'Form を閉じる
                Me.mobjForm.Close()
                'フォームの開放
                Me.mobjForm.Dispose()
                ' Clearing the reference makes a second Cleanup do nothing.
                Me.mobjForm = Nothing
            End If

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
        ' A repeated Dispose call does nothing. Cleanup runs only when disposing is True, and
        ' this class itself never calls Dispose with False.
        If Not Me.disposedValue Then
            If disposing Then
                Cleanup()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 上の Dispose(ByVal disposing As Boolean) にクリーンアップ コードを入れます。
        Dispose(True)
        ' Finalization is suppressed because the form has already been released.
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'From デストラクタ
End Class
