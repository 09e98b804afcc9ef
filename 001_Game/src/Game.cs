/*
 * Runs a single-player wall tennis game as a loop of task functions. Main calls SystemInitialize
 * once, then dispatches on a TASK_ID, and each task runs its own frame loop until it returns the
 * next task. All tasks share the static Wakaba.Helper w and the ball, racket, speed and score
 * fields, so GameInitialize must run before GameMain to reset them. Sprites, sounds and hit areas
 * are registered by name at startup and later reached only through the string constants. Play goes
 * TITLE, INITIALIZE, MAIN, GAMEOVER, then back to INITIALIZE or on to CLEANUP, which ends the loop
 * and frees w.
 */
using System;
using System.Drawing;
using Wakaba;
using KeyCodes = Wakaba.Helper.KeyCodes;
using TransparentColor = Wakaba.Helper.TransparentColor;
using Debug = System.Diagnostics.Debug;

namespace Game
{
    class Game
    {
        // 
        // 定数定義 
        // 
        enum TASK_ID:int
        {
            /// <summary>
            /// Main's switch matches these values by name only, so their order carries no meaning;
            /// CLEANUP has no case and is the loop's exit value.
            /// </summary>
            INITIALIZE,
            TITLE,
            MAIN,
            GAMEOVER,
            CLEANUP
        };
        /// <summary>
        /// Each name starts with a backslash because it is appended directly to
        /// Application.StartupPath to form a path inside the startup folder.
        /// </summary>
        const string mstrFILE_PON = @"\pon.wav";
        const string mstrFILE_BALL = @"\ボール.bmp";
        const string mstrFILE_WALL = @"\壁.bmp";
        const string mstrFILE_RACKET = @"\ラケット.bmp";
        const string mstrFILE_MUSIC = @"\music.mid";
        const string mstrFILE_ICON = @"\wakaba.ico";
        /// <summary>
        /// Base step in pixels per frame on each axis; GameMain adds mintSpeed to it, so after
        /// three racket hits the ball moves 5 + 3 = 8 pixels along X and Y every frame.
        /// </summary>
        const int mintBALL_SPEED = 5;
        const int mintRACKET_SPEED = 10;
        /// <summary>
        /// Direction codes stored in mbytCourse; any other value matches no case in GameMain, so
        /// the ball would not move.
        /// </summary>
        const byte mbytLEFT_UP = 1;
        const byte mbytRIGHT_UP = 2;
        const byte mbytRIGHT_DOWN = 3;
        const byte mbytLEFT_DOWN = 4;
        /// <summary>
        /// Registration keys passed to w; every later call must use exactly the same string to
        /// reach the sprite, sound or hit area.
        /// </summary>
        const string mstrSPR_BALL = "スプライトのボール";
        const string mstrSPR_WALL = "スプライトの壁";
        const string mstrSPR_RACKET = "スプライトのラケット";
        const string mstrSPR_MESSAGE = "スプライトの文字列";
        const string mstrSND_PON = "効果音ポン";
        const string mstrHIT_BALL = "当たり判定のボール";
        const string mstrHIT_RACKET = "当たり判定のラケット";
        const string mstrHIT_WALL_LEFT = "当たり判定の壁左";
        const string mstrHIT_WALL_TOP = "当たり判定の壁上";
        const string mstrHIT_WALL_RIGHT = "当たり判定の壁右";
        const string mstrHIT_WALL_BOTTOM = "当たり判定の画面下";
        // 
        // メンバー変数 
        // 
        static byte mbytCourse;// ボールの向き
        /// <summary>
        /// Top-left pixel coordinates that GameMain writes back to the ball sprite every frame, so
        /// these fields rather than the sprite hold the real position.
        /// </summary>
        static int mintBallX;// ボールのX座標
        static int mintBallY;// ボールのY座標
        /// <summary>
        /// Extra pixels per frame on top of mintBALL_SPEED; reset to 0 by GameInitialize and raised
        /// by 1 on each racket hit, with no upper limit.
        /// </summary>
        static int mintSpeed;// ボールの加速
        /// <summary>
        /// Left X of the racket, clamped by GameMain to 32..528 so its 80-pixel width ends at the
        /// right wall's inner edge 608; for example 530 becomes 528.
        /// </summary>
        static int mintRacket;// ラケットの位置
        /// <summary>
        /// Raised by 1 for each wall or racket hit that GameMain handles, and shown by GameOver.
        /// </summary>
        static int mintScore;// 現在のスコア

        // 
        // グローバル変数
        // 
        static Wakaba.Helper w;

        // 
        // メイン 
        // 
        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // システム初期化 
                TASK_ID intTaskId = SystemInitialize();

                // If SystemInitialize returned CLEANUP, the do-while still runs the switch once,
                // matches no case and then exits.
                do
                {
                    switch (intTaskId)
                    {
                        case TASK_ID.TITLE:
                            intTaskId = Title();
                            break;

                        case TASK_ID.INITIALIZE:
                            intTaskId = GameInitialize();
                            break;

                        case TASK_ID.MAIN:
                            intTaskId = GameMain();
                            break;

                        // GameOver returns INITIALIZE on a retry, so the title screen appears only
                        // before the first game.
                        case TASK_ID.GAMEOVER:
                            intTaskId = GameOver();
                            break;
                    }
                } while (intTaskId != TASK_ID.CLEANUP);

                //  クリーンアップ 
                Cleanup();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
            }
            // Cleanup has already disposed w when the loop ends normally, and a second Dispose
            // does nothing. If SystemInitialize failed before the constructor ran, w is null here.
            w?.Dispose();
        }

        // 
        // システム初期化 
        // 
        static TASK_ID SystemInitialize()
        {
            TASK_ID taskId;
            try
            {
                // ソフトウェアが起動しているパスを取得 
                string strPath = System.Windows.Forms.Application.StartupPath;
                // Every other method uses this shared instance, so it must exist before any helper
                // call below.
                w = new Wakaba.Helper();
                //  コンピュータの初期化 
                w.Initialize();
                //  ウィンドウタイトル 
                w.WindowText("壁打ちテニス");
                //  ウィンドウアイコン 
                w.WindowIcon(strPath + mstrFILE_ICON);
                //  ポンとボールの衝突時に再生するWAVEファイルを登録 
                w.SoundCreate(mstrSND_PON, strPath + mstrFILE_PON);

                //  スプライト 
                w.SpriteCreate(mstrSPR_BALL, strPath + mstrFILE_BALL,
                    TransparentColor.Magenta);
                w.SpriteCreate(mstrSPR_WALL, strPath + mstrFILE_WALL,
                    TransparentColor.Blue);
                w.SpriteCreate(mstrSPR_RACKET, strPath + mstrFILE_RACKET,
                    TransparentColor.Blue);
                // The message sprite has no bitmap; it is a 640 by 480 surface for text. The hit
                // areas added next sit inside their sprites. With the wall sprite at 0,0, the
                // left, top and right walls are 32-pixel bands along the edges. The bottom area
                // starts at y 512, so with a 32-pixel ball it is reached only once the ball's top
                // passes y 480, below the racket.
                w.SpriteCreate(mstrSPR_MESSAGE, 640, 480);

                //  当たり判定ボール 
                w.SpriteHitAdd(mstrSPR_BALL, mstrHIT_BALL,
                    0, 0, 32, 32);
                //  当たり判定ラケット 
                w.SpriteHitAdd(mstrSPR_RACKET, mstrHIT_RACKET,
                    0, 0, 80, 16);
                //  当たり判定壁左 
                w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_LEFT,
                    0, 0, 32, 480);
                //  当たり判定壁上 
                w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_TOP,
                    0, 0, 640, 32);
                //  当たり判定壁右 
                w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_RIGHT,
                    608, 0, 32, 480);
                //  当たり判定壁下 
                w.SpriteHitAdd(mstrSPR_WALL, mstrHIT_WALL_BOTTOM,
                    0, 512, 640, 64);


                // タイトル待ちへ移行 
                taskId = TASK_ID.TITLE;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
                // Returning CLEANUP makes Main's loop end without running any task.
                taskId = TASK_ID.CLEANUP;
            }

            return taskId;
        }
        // 
        // クリーンアップ 
        // 
        static void Cleanup()
        {
            try
            {
                //  使用しているリソースの開放 
                w.Dispose();
            }
            catch (Exception ex)
            {
                // A failure while disposing is only written to debug output and is never shown to
                // the player.
                Debug.WriteLine(ex.Message + ex.StackTrace);
            }
        }
        // 
        // ゲーム初期化 
        // 
        static TASK_ID GameInitialize()
        {
            TASK_ID taskId = TASK_ID.CLEANUP;
            try
            {
                //  ソフトウェアが起動しているパスを取得 
                string strPath = System.Windows.Forms.Application.StartupPath;

                // スコアを初期化 
                mintScore = 0;

                // 画面枠を表示 
                w.SpritePosition(mstrSPR_WALL, 3, 0, 0);
                w.SpriteShow(mstrSPR_WALL);

                // 速度は０ 
                mintSpeed = 0;

                // ボールの開始ポジションをランダムで決める 
                Random rnd = new Random();
                // Random.Next excludes its upper bound, so X is 32..575 and Y is 32..319. A
                // 32-pixel ball at X 575 ends at 607, still inside the walls at 32 and 608.
                mintBallX = rnd.Next(32, 576);
                mintBallY = rnd.Next(32, 320);

                // ボールの向きは左上 
                mbytCourse = mbytLEFT_UP;

                // ボールを出す 
                w.SpritePosition(mstrSPR_BALL, 2, mintBallX, mintBallY);
                w.SpriteShow(mstrSPR_BALL);

                // ラケットは画面中央に配置 
                mintRacket = 280;
                // GameMain moves the racket to y 448 before its first ScreenRefresh, so this y 440
                // is replaced before the racket is drawn in play.
                w.SpritePosition(mstrSPR_RACKET, 1, mintRacket, 440);
                w.SpriteShow(mstrSPR_RACKET);

                // メッセージボードを初期化 
                w.SpritePosition(mstrSPR_MESSAGE, 0, 0, 0);
                // The caption is drawn and then the sprite is hidden so it does not cover the
                // playfield during play; GameOver refills and shows it.
                w.SpriteText(mstrSPR_MESSAGE, "スコア     ", 20, 200, "ＭＳ ゴシック", 60,
                    FontStyle.Bold, Brushes.Red);
                w.SpriteHide(mstrSPR_MESSAGE);


                // BGMは繰り返し再生 
                w.MediaPlay(strPath + mstrFILE_MUSIC, true);

                // メインルーチンへ 
                taskId = TASK_ID.MAIN;

            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
                taskId = TASK_ID.CLEANUP;
            }

            return taskId;
        } 


        // 
        // タイトル 
        // 
        static TASK_ID Title()
        {
            TASK_ID taskId = TASK_ID.CLEANUP;
            try
            {
                // ゲームタイトル表示 
                w.SpriteFillColor(mstrSPR_MESSAGE, Color.Blue);
                w.SpriteText(mstrSPR_MESSAGE, "壁打ちテニス", 60, 160, "ＭＳ ゴシック", 60,
                    FontStyle.Bold, Brushes.White);
                w.SpriteText(mstrSPR_MESSAGE, "スペースキーを押してスタート", 120, 280, "ＭＳ ゴシック", 20,
                    FontStyle.Regular, Brushes.White);
                w.SpriteShow(mstrSPR_MESSAGE);
                // Each pass is one frame ended by ScreenRefresh, repeated until a key or a window
                // close clears flgLoop.
                bool flgLoop = true;
                do
                {
                    // 「DIK_SPACE」キーが押されたら初期化へ 
                    if (w.KeyPush(KeyCodes.CodeSpace))
                    {
                        taskId = TASK_ID.INITIALIZE;
                        flgLoop = false;
                    }
                    // 「DIK_ESCAPE」キーが押されるか、ウィンドウが閉じられたら終了 
                    if (w.KeyPush(KeyCodes.CodeEscape) | w.WindowClosing)
                    {
                        // This check runs after the Space check, so Escape or a closed window wins
                        // when both happen in one frame; the non-short-circuit | evaluates both
                        // conditions on every pass.
                        taskId = TASK_ID.CLEANUP;
                        flgLoop = false;
                    }

                    //  描画 
                    w.ScreenRefresh(true);
                    //  繰り返し 
                } while (flgLoop);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
                taskId = TASK_ID.CLEANUP;
            }

            return taskId;
        } 
 

        // 
        // ゲームメイン 
        // 
        static TASK_ID GameMain()
        {
            TASK_ID taskId = TASK_ID.CLEANUP;
            try
            {
                // Each pass is one frame: move the ball along its course, move and clamp the
                // racket, resolve the ball's hits, check for exit, then draw.
                bool flgLoop = true;
                do
                {

                    // ボールの向きごとに座標を計算する 
                    switch (mbytCourse)
                    {
                        // The ball moves before hits are checked, so a course changed by a hit in
                        // this frame takes effect from the next frame.
                        case mbytLEFT_UP: // 左上 
                            mintBallX -= mintBALL_SPEED + mintSpeed;
                            mintBallY -= mintBALL_SPEED + mintSpeed;
                            break;
                        case mbytRIGHT_UP: // 右上 
                            mintBallX += mintBALL_SPEED + mintSpeed;
                            mintBallY -= mintBALL_SPEED + mintSpeed;
                            break;
                        case mbytRIGHT_DOWN: // 右下 
                            mintBallX += mintBALL_SPEED + mintSpeed;
                            mintBallY += mintBALL_SPEED + mintSpeed;
                            break;
                        case mbytLEFT_DOWN: // 左下  
                            mintBallX -= mintBALL_SPEED + mintSpeed;
                            mintBallY += mintBALL_SPEED + mintSpeed;
                            break;
                    }

                    // ボールの座標セット 
                    w.SpritePosition(mstrSPR_BALL, 2, mintBallX, mintBallY);

                    // 右ボタンが押されていたら、 
                    if (w.KeyPush(KeyCodes.CodeRight))
                    {
                        // ラケットを右に移動 
                        mintRacket += mintRACKET_SPEED;

                    }
                    // 左ボタンが押されていたら、 
                    if (w.KeyPush(KeyCodes.CodeLeft))
                    {
                        // ラケットを左に移動 
                        mintRacket -= mintRACKET_SPEED;

                    }
                    // ラケットは左右の壁の間に留める 
                    mintRacket = Math.Max(32, Math.Min(mintRacket, 608 - 80));
                    // ラケットの座標セット 
                    w.SpritePosition(mstrSPR_RACKET, 1, mintRacket, 448);

                    // ボールに当たったオブジェクトについて繰り返し 
                    foreach (Wakaba.Helper.HitName hit in w.SpriteHitList(mstrSPR_BALL))
                    {
                        // 左の壁に当たったら反射させる 
                        if (hit.AreaName == mstrHIT_WALL_LEFT)
                        {
                            // 効果音の再生 
                            w.SoundPlay(mstrSND_PON, false);
                            // The score rises for every frame in which SpriteHitList reports this
                            // area, even when the course below is already heading away and does
                            // not change.
                            mintScore += 1;

                            // Only leftward courses flip to their rightward mirror; a course
                            // already heading right is kept so the ball is not sent back into the
                            // wall.
                            switch (mbytCourse)
                            {
                                case mbytLEFT_UP:
                                    mbytCourse = mbytRIGHT_UP;
                                    break;
                                case mbytLEFT_DOWN:
                                    mbytCourse = mbytRIGHT_DOWN;
                                    break;
                            }
                        }
                        // 上の壁に当たったら反射させる 
                        if (hit.AreaName == mstrHIT_WALL_TOP)
                        {
                            // 効果音の再生 
                            w.SoundPlay(mstrSND_PON, false);
                            mintScore += 1;
                            // Hits are applied one after another, so a corner hit can flip twice
                            // in one frame: LEFT_UP touching both left and top ends as RIGHT_DOWN,
                            // in either order.
                            switch (mbytCourse)
                            {
                                case mbytLEFT_UP:
                                    mbytCourse = mbytLEFT_DOWN;
                                    break;
                                case mbytRIGHT_UP:
                                    mbytCourse = mbytRIGHT_DOWN;
                                    break;
                            }
                        }
                        // 右の壁に当たったら反射させる 
                        if (hit.AreaName == mstrHIT_WALL_RIGHT)
                        {
                            // 効果音の再生 
                            w.SoundPlay(mstrSND_PON, false);
                            mintScore += 1;
                            // Mirrors the left-wall rule: only rightward courses turn left.
                            switch (mbytCourse)
                            {
                                case mbytRIGHT_DOWN:
                                    mbytCourse = mbytLEFT_DOWN;
                                    break;
                                case mbytRIGHT_UP:
                                    mbytCourse = mbytLEFT_UP;
                                    break;
                            }
                        }

                        // ラケットに当たったら反射させる 
                        if (hit.AreaName == mstrHIT_RACKET)
                        {
                            // 効果音の再生 
                            w.SoundPlay(mstrSND_PON, false);
                            mintScore += 1;

                            // Only racket hits speed the ball up, so the step grows by one pixel
                            // per return, for example from 5 to 6 after the first.
                            mintSpeed += 1;

                            // Only downward courses turn upward, and the horizontal direction is
                            // kept.
                            switch (mbytCourse)
                            {
                                case mbytLEFT_DOWN:
                                    mbytCourse = mbytLEFT_UP;
                                    break;
                                case mbytRIGHT_DOWN:
                                    mbytCourse = mbytRIGHT_UP;
                                    break;
                            }


                        }

                        // The frame still finishes after a miss: later hits are still processed,
                        // the Escape check below can replace GAMEOVER with CLEANUP, and the frame
                        // is drawn.
                        if (hit.AreaName == mstrHIT_WALL_BOTTOM)
                        {

                            taskId = TASK_ID.GAMEOVER;
                            flgLoop = false;

                        }

                    }
                    // 「DIK_ESCAPE」キーが押されるか、ウィンドウが閉じられたら終了 
                    if (w.KeyPush(KeyCodes.CodeEscape) | w.WindowClosing )
                    {
                        taskId = TASK_ID.CLEANUP;
                        flgLoop = false;
                    }
                    //  描画 
                    w.ScreenRefresh(true);
                    //  繰り返し 
                } while (flgLoop);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
                taskId = TASK_ID.CLEANUP;
            }
            return taskId;

        } 


        // 
        // ゲームオーバー 
        // 
        static TASK_ID GameOver()
        {
            TASK_ID taskId = TASK_ID.CLEANUP;
            try
            {
                // ゲームオーバー表示 
                w.SpriteFillColor(mstrSPR_MESSAGE, Color.FromArgb(0, 0, 0, 0));
                // The sprite was just filled with a colour of alpha 0 instead of Title's solid
                // blue before this text is drawn.
                w.SpriteText(mstrSPR_MESSAGE, "ゲームオーバー", 20, 160, "ＭＳ ゴシック", 60,
                    FontStyle.Bold, Brushes.Red);
                // Shows mintScore as GameMain left it; GameInitialize resets it only after a retry
                // is chosen.
                w.SpriteText(mstrSPR_MESSAGE, $"スコア{mintScore}再挑戦しますか? [Y/N]", 100, 260, "ＭＳ ゴシック", 20,
                    FontStyle.Bold, Brushes.Blue);
                w.SpriteShow(mstrSPR_MESSAGE);
                bool flgLoop = true;
                do
                {
                    // 「DIK_Y」キーが押されたら初期化へ 
                    if (w.KeyPush(KeyCodes.CodeY))
                    {
                        taskId = TASK_ID.INITIALIZE;
                        flgLoop = false;
                    }
                    // 「DIK_ESCAPE」キーまたは「DIK_N」キーが押されるか、ウィンドウが閉じられたら終了 
                    if (w.KeyPush(KeyCodes.CodeN) | w.KeyPush(KeyCodes.CodeEscape) | w.WindowClosing)
                    {
                        // This check runs after the Y check, so pressing N or Escape in the same
                        // frame as Y exits; all three conditions are evaluated because | does not
                        // short-circuit.
                        taskId = TASK_ID.CLEANUP;
                        flgLoop = false;
                    }

                    //  描画 
                    w.ScreenRefresh(true);
                    //  繰り返し 
                } while (flgLoop);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message + ex.StackTrace);
                taskId = TASK_ID.CLEANUP;
            }

            return taskId;
        } 

    }
}
