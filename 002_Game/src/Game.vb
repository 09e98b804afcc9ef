''' <summary>
''' A wall-rally tennis game built as a state machine: Main calls one phase function at a time, and
''' each phase runs its own frame loop and returns the TASK_ID of the next phase. SystemInitialize
''' must run first, because it creates the shared helper w and registers every sound, sprite and hit
''' area by name; later calls refer to those names. GameInitialize resets one round, GameMain moves
''' the ball and racket and reacts to collisions, and GameOver offers a retry. The module fields
''' carry ball position, direction, extra speed, racket position and score between these phases.
''' When a phase catches an exception it shows it and returns CLEANUP, which ends the loop and
''' disposes w.
''' </summary>
Module Game

	Private Const mstrFILE_PON As String = "\pon.wav"
	Private Const mstrFILE_BALL As String = "\ボール.bmp"
	Private Const mstrFILE_WALL As String = "\壁.bmp"
	Private Const mstrFILE_RACKET As String = "\ラケット.bmp"
	Private Const mstrFILE_MUSIC As String = "\music.mid"
	Private Const mstrFILE_ICON As String = "\wakaba.ico"

	''' <summary>
	''' Base step per frame on each axis; the real step is this plus mintSpeed, so after three
	''' racket hits the ball moves 8 pixels on X and 8 on Y per frame.
	''' </summary>
	Private Const mintBALL_SPEED As Integer = 5

	''' <summary>
	''' Direction codes for mbytCourse: the ball only moves diagonally, with X and Y changing by the
	''' same amount each frame.
	''' </summary>
	Private Const mbytLEFT_UP As Byte = 1
	Private Const mbytRIGHT_UP As Byte = 2
	Private Const mbytRIGHT_DOWN As Byte = 3
	Private Const mbytLEFT_DOWN As Byte = 4

	Private Const mstrSPR_BALL As String = "スプライトのボール"
	Private Const mstrSPR_WALL As String = "スプライトの壁"
	Private Const mstrSPR_RACKET As String = "スプライトのラケット"
	Private Const mstrSPR_MESSAGE As String = "スプライトの文字列"
	Private Const mstrSND_PON As String = "効果音ポン"

	Private Const mintRACKET_SPEED As Integer = 10

	'当り判定
	Private Const mstrHIT_BALL As String = "当たり判定のボール"
	Private Const mstrHIT_RACKET As String = "当たり判定のラケット"
	Private Const mstrHIT_WALL_LEFT As String = "当たり判定の壁左"
	Private Const mstrHIT_WALL_TOP As String = "当たり判定の壁上"
	Private Const mstrHIT_WALL_RIGHT As String = "当たり判定の壁右"
	Private Const mstrHIT_WALL_BOTTOM As String = "当たり判定の画面下"

	Private mbytCourse As Byte
	Private mintBallX As Integer
	Private mintBallY As Integer
	''' <summary>
	''' Extra speed added on each racket hit, reset to zero by GameInitialize at the start of each
	''' round.
	''' </summary>
	Private mintSpeed As Integer
	''' <summary>
	''' Left x of the racket, kept between 32 and 528 by GameMain.
	''' </summary>
	Private mintRacket As Integer
	Private mintScore As Integer

	Private w As Wakaba.Helper

	''' <summary>
	''' INITIALIZE means per-round setup (GameInitialize), not SystemInitialize; each phase function
	''' returns one of these values to Main.
	''' </summary>
	Private Enum TASK_ID As Byte
		INITIALIZE = 0
		TITLE = 1
		MAIN = 2
		GAMEOVER = 3
		CLEANUP = 4
	End Enum
	Public Sub Main()
		Dim bytID As Byte
		Try
			'初期化
			bytID = SystemInitialize()
			Do
				Select Case bytID
					Case TASK_ID.TITLE
						bytID = Title()

					Case TASK_ID.INITIALIZE
						bytID = GameInitialize()

					Case TASK_ID.MAIN
						bytID = GameMain()

					Case TASK_ID.GAMEOVER
						bytID = GameOver()

				End Select

				'終了時は抜ける
			Loop Until (bytID = TASK_ID.CLEANUP)

			'片付け
			Cleanup()

		Catch ex As Exception
			Debug.WriteLine(ex.Message + ex.StackTrace)
		End Try

	End Sub
	''' <summary>
	''' The hit areas are offsets inside their sprite; the bottom area starts at y 512, below the
	''' racket at y 448, so the ball reaches it only after getting past the racket.
	''' </summary>
	Private Function SystemInitialize() As Byte
		Dim strPath As String
		Try

			strPath = Application.StartupPath

			w = New Wakaba.Helper
			w.Initialize()
			w.WindowText("壁打ちテニス")
			w.WindowIcon(strPath + mstrFILE_ICON)
			'効果音ポン
			w.SoundCreate(mstrSND_PON, strPath + mstrFILE_PON)
			'スプライトのボール
			w.SpriteCreate(mstrSPR_BALL, strPath + mstrFILE_BALL, _
				Wakaba.Helper.TransparentColor.White)
			'スプライトの壁
			w.SpriteCreate(mstrSPR_WALL, strPath + mstrFILE_WALL, _
				Wakaba.Helper.TransparentColor.Gray)
			w.SpriteCreate(mstrSPR_RACKET, strPath + mstrFILE_RACKET, _
				Wakaba.Helper.TransparentColor.Gray)
			'スプライトの文字列
			w.SpriteCreate(mstrSPR_MESSAGE, 640, 480)

			'当り判定
			'当たり判定のボール
			w.SpriteHitAdd(mstrSPR_BALL, mstrHIT_BALL, 0, 0, 32, 32)
			'当り判定のラケット
			w.SpriteHitAdd(mstrSPR_RACKET, mstrHIT_RACKET, 0, 0, 80, 16)
			'当り判定の壁
			'壁左
			w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_LEFT, 0, 0, 32, 480)
			'壁上
			w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_TOP, 0, 0, 640, 32)
			'壁右
			w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_RIGHT, 608, 0, 32, 480)
			'下
			w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_BOTTOM, 0, 512, 640, 64)

			' The title screen comes first; on failure CLEANUP skips straight to disposal.
			SystemInitialize = TASK_ID.TITLE

		Catch ex As Exception
			MessageBox.Show(ex.Message + ex.StackTrace)
			SystemInitialize = TASK_ID.CLEANUP
		End Try

	End Function
	Private Sub Cleanup()
		Try
			' Reached once, after Main's loop sees CLEANUP, so w is not used after this.
			w.Dispose()
		Catch ex As Exception
			Debug.WriteLine(ex.Message + ex.StackTrace)
		End Try

	End Sub

	''' <summary>
	''' Runs before every round, whether reached from the title screen or from a Y answer on the
	''' game-over screen.
	''' </summary>
	Private Function GameInitialize() As Byte
		Dim objRandom As Random
		Dim strPath As String
		Try

			strPath = Application.StartupPath
			'スコア
			mintScore = 0
			'壁に配置
			w.SpritePosition(mstrSPR_WALL, 3, 0, 0)
			'壁を表示
			w.SpriteShow(mstrSPR_WALL)

			'ボールの速度
			mintSpeed = 0
			'ボールに配置
			'ランダムに開始位置を決める
			objRandom = New Random
			' Random.Next excludes its upper bound, so x lies in 32..575 and y in 32..319: inside
			' the side and top walls and above the racket.
			mintBallX = objRandom.Next(32, 576)
			mintBallY = objRandom.Next(32, 320)
			'左上へ進む
			mbytCourse = mbytLEFT_UP

			w.SpritePosition(mstrSPR_BALL, 2, mintBallX, mintBallY)
			'ボールを表示
			w.SpriteShow(mstrSPR_BALL)

			'ラケットの初期位置
			mintRacket = 280
			' GameMain places the racket at y 448 on every frame, so this height lasts only until
			' the first frame.
			w.SpritePosition(mstrSPR_RACKET, 1, mintRacket, 440)
			'ラケットを表示
			w.SpriteShow(mstrSPR_RACKET)

			'文字列関連
			w.SpritePosition(mstrSPR_MESSAGE, 0, 0, 0)
			'スプライトの文字の初期位置に合わせる
			w.SpriteText(mstrSPR_MESSAGE, "スコア     ", _
				20, 200, "ＭＳ ゴシック", 60, FontStyle.Bold, Brushes.Red)
			'非表示にしておく
			w.SpriteHide(mstrSPR_MESSAGE)

			'Music開始
			w.MediaPlay(strPath + mstrFILE_MUSIC, True)

			' The music starts before this and keeps playing through GameMain.
			GameInitialize = TASK_ID.MAIN

		Catch ex As Exception
			MessageBox.Show(ex.Message + ex.StackTrace)
			GameInitialize = TASK_ID.CLEANUP
		End Try

	End Function

	''' <summary>
	''' Draws the title onto the message sprite, then polls keys each frame until Space, Escape or a
	''' window close.
	''' </summary>
	Private Function Title() As Byte
		Dim flgLoop As Boolean
		Try
			'初期化
			'スプライトの文字列を青で塗りつぶす
			w.SpriteFillColor(mstrSPR_MESSAGE, Color.Blue)
			'スプライトの文字列にタイトルを表示
			w.SpriteText(mstrSPR_MESSAGE, "壁打ちテニス", _
				60, 160, "ＭＳ ゴシック", 60, FontStyle.Bold, Brushes.White)
			'スプライトの文字列に説明を表示
			w.SpriteText(mstrSPR_MESSAGE, "スペースキーを押してスタート", _
				120, 280, "ＭＳ ゴシック", 20, FontStyle.Regular, Brushes.White)
			'文字を表示
			w.SpriteShow(mstrSPR_MESSAGE)
			flgLoop = True
			Do Until (flgLoop = False)
				'移行処理
				If w.KeyPush(Wakaba.Helper.KeyCodes.CodeSpace) Then
					Title = TASK_ID.INITIALIZE
					flgLoop = False
				End If

				' Checked after Space, so if both keys are pushed in one frame, CLEANUP wins.
				If (w.KeyPush(Wakaba.Helper.KeyCodes.CodeEscape) = True) _
					Or (w.WindowClosing = True) Then
					Title = TASK_ID.CLEANUP
					flgLoop = False
				End If

				' Called on every pass, including the one that ends the loop.
				w.ScreenRefresh(True)
			Loop

		Catch ex As Exception
			MessageBox.Show(ex.Message + ex.StackTrace)
			Title = TASK_ID.CLEANUP
		End Try

	End Function

	''' <summary>
	''' Each frame moves the ball, moves and clamps the racket, handles every hit area the ball
	''' overlaps, then checks for quitting.
	''' </summary>
	Private Function GameMain() As Byte
		Dim flgLoop As Boolean
		Dim objHit As Wakaba.Helper.HitName
		Try
			flgLoop = True
			Do Until (flgLoop = False)
				Select Case mbytCourse

					Case mbytLEFT_UP
						' Example: at speed 2 moving left-up from (100, 100), the ball goes to
						' (93, 93).
						mintBallX -= (mintBALL_SPEED + mintSpeed)
						mintBallY -= (mintBALL_SPEED + mintSpeed)

					Case mbytRIGHT_UP
						mintBallX += (mintBALL_SPEED + mintSpeed)
						mintBallY -= (mintBALL_SPEED + mintSpeed)

					Case mbytRIGHT_DOWN
						mintBallX += (mintBALL_SPEED + mintSpeed)
						mintBallY += (mintBALL_SPEED + mintSpeed)

					Case mbytLEFT_DOWN
						mintBallX -= (mintBALL_SPEED + mintSpeed)
						mintBallY += (mintBALL_SPEED + mintSpeed)

				End Select
				w.SpritePosition(mstrSPR_BALL, 2, mintBallX, mintBallY)

				'ラケットを左右に移動する
				If w.KeyPush(Wakaba.Helper.KeyCodes.CodeRight) Then
					mintRacket += mintRACKET_SPEED
				End If
				If w.KeyPush(Wakaba.Helper.KeyCodes.CodeLeft) Then
					mintRacket -= mintRACKET_SPEED
				End If
				'ラケットは左右の壁の間に留める
				mintRacket = Math.Max(32, Math.Min(mintRacket, 608 - 80))
				w.SpritePosition(mstrSPR_RACKET, 1, mintRacket, 440 + 8)

				'当たり判定のリストを取得して判定
				For Each objHit In w.SpriteHitList(mstrSPR_BALL)

					'微妙に重なっているかも知れません

					'1)壁の左の当り判定の場合
					If (objHit.AreaName = mstrHIT_WALL_LEFT) Then

						'効果音ポンをこちらも鳴らす
						w.SoundPlay(mstrSND_PON, False)
						'得点
						mintScore += 1

						' Each pass that reports this area plays the sound and adds a point, but
						' the direction flips only when the ball is still heading left.
						Select Case mbytCourse
							Case mbytLEFT_UP
								'左上の場合
								mbytCourse = mbytRIGHT_UP

							Case mbytLEFT_DOWN
								'左下の場合
								mbytCourse = mbytRIGHT_DOWN
						End Select

					End If

					'2)壁の上の当り判定の場合
					If (objHit.AreaName = mstrHIT_WALL_TOP) Then

						'効果音ポンを鳴らす
						w.SoundPlay(mstrSND_PON, False)
						'得点
						mintScore += 1

						' The top wall reverses only the vertical part: left-up becomes left-down,
						' right-up becomes right-down.
						Select Case mbytCourse
							Case mbytLEFT_UP
								'左上の場合
								mbytCourse = mbytLEFT_DOWN

							Case mbytRIGHT_UP
								'右上の場合
								mbytCourse = mbytRIGHT_DOWN
						End Select

					End If

					'3)壁の右の当り判定の場合
					If (objHit.AreaName = mstrHIT_WALL_RIGHT) Then

						'効果音ポンを鳴らす
						w.SoundPlay(mstrSND_PON, False)
						'得点
						mintScore += 1

						' The right wall reverses only the horizontal part, and only when the ball
						' is heading right.
						Select Case mbytCourse
							Case mbytRIGHT_UP
								'右上の場合
								mbytCourse = mbytLEFT_UP

							Case mbytRIGHT_DOWN
								'右下の場合
								mbytCourse = mbytLEFT_DOWN
						End Select

					End If

					'4)ラケットに当たった場合
					If (objHit.AreaName = mstrHIT_RACKET) Then

						'効果音ポンを鳴らす
						w.SoundPlay(mstrSND_PON, False)
						'得点
						mintScore += 1
						'速度アップ
						mintSpeed += 1

						' Only downward courses turn upward, and each racket hit also adds one to
						' the step, so the rally gets faster.
						Select Case mbytCourse
							Case mbytLEFT_DOWN
								'左下
								mbytCourse = mbytLEFT_UP

							Case mbytRIGHT_DOWN
								'右下の場合
								mbytCourse = mbytRIGHT_UP

						End Select

					End If

					'5)画面下の当り判定の場合
					If (objHit.AreaName = mstrHIT_WALL_BOTTOM) Then
						'あたったら、強制移行
						GameMain = TASK_ID.GAMEOVER

						'外に出る
						flgLoop = False
					End If
				Next ' objHit

				'何かキーが押されたか
				If (w.KeyPush(Wakaba.Helper.KeyCodes.CodeEscape) = True) _
					Or (w.WindowClosing = True) Then
					' Checked after the hit loop, so quitting overrides a GAMEOVER set by the
					' bottom area in the same frame.
					GameMain = TASK_ID.CLEANUP
					flgLoop = False
				End If

				'画面を表示
				w.ScreenRefresh(True)
			Loop

		Catch ex As Exception
			MessageBox.Show(ex.Message + ex.StackTrace)
			GameMain = TASK_ID.CLEANUP
		End Try

	End Function

	''' <summary>
	''' Clears the message sprite to fully transparent, shows the score, and waits for Y to play
	''' again or N, Escape or a window close to quit.
	''' </summary>
	Private Function GameOver() As Byte
		Dim flgLoop As Boolean
		Try
			'文字のみ再びクリア
			w.SpriteFillColor(mstrSPR_MESSAGE, Color.FromArgb(0, 0, 0, 0))

			'ゲームオーバーと表示
			w.SpriteText(mstrSPR_MESSAGE, "ゲームオーバー", 20, 160, "ＭＳ ゴシック", _
				60, FontStyle.Bold, Brushes.Red)
			'スコアと再挑戦の確認を表示
			w.SpriteText(mstrSPR_MESSAGE, "スコア" & mintScore & _
				" 再挑戦しますか? [Y/N]", 100, 260, "ＭＳ ゴシック", _
				20, FontStyle.Bold, Brushes.Blue)
			'文字を表示
			w.SpriteShow(mstrSPR_MESSAGE)
			flgLoop = True
			Do Until (flgLoop = False)

				If w.KeyPush(Wakaba.Helper.KeyCodes.CodeY) Then
					GameOver = TASK_ID.INITIALIZE
					flgLoop = False
				End If

				' Checked after Y, so if Y and a quit key are pushed in the same frame, CLEANUP
				' wins.
				If (w.KeyPush(Wakaba.Helper.KeyCodes.CodeN) = True) Or _
					w.KeyPush(Wakaba.Helper.KeyCodes.CodeEscape) Or _
					(w.WindowClosing = True) Then
					GameOver = TASK_ID.CLEANUP
					flgLoop = False
				End If

				'画面をかきかえる
				w.ScreenRefresh(True)
			Loop

		Catch ex As Exception
			MessageBox.Show(ex.Message + ex.StackTrace)
			GameOver = TASK_ID.CLEANUP
		End Try

	End Function

End Module
