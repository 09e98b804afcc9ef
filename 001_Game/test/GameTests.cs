/*
 * Runs an end-to-end test that starts Game.exe under mono, drives it with real xdotool key
 * presses, and reads its state by counting screen pixels close to known colours. The test waits
 * for a mostly blue title, presses space to reach the wall-coloured field, then twice holds Left
 * until red game-over text appears. After the first game over it answers y to play again, and
 * after the second it answers n and expects the process to exit. WaitFor polls each condition
 * every 200 ms and fails the test after 30 seconds.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using Xunit;

public class GameTests
{
    // Real key presses through the X server; they reach the window under the pointer.
    static void Xdotool(string arguments)
    {
        using (var process = Process.Start(new ProcessStartInfo("xdotool", arguments) { UseShellExecute = false }))
            process.WaitForExit();
    }

    static void Press(string key)
    {
        Xdotool("keydown " + key);
        Thread.Sleep(300);
        Xdotool("keyup " + key);
    }

    // How many pixels of the screen are near the colour (16-bit colour keeps 5 or 6 bits a channel).
    static int Count(Color color)
    {
        var bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
        using (var screen = new Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppArgb))
        {
            using (var graphics = Graphics.FromImage(screen))
                graphics.CopyFromScreen(0, 0, 0, 0, bounds.Size);
            // Locking in 32bppArgb lets one Marshal.Copy read every pixel as a single ARGB int,
            // and the bits are unlocked before the bitmap is disposed.
            var data = screen.LockBits(new Rectangle(Point.Empty, bounds.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
            var pixels = new int[bounds.Width * bounds.Height];
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length);
            screen.UnlockBits(data);
            int count = 0;
            foreach (int pixel in pixels)
            {
                var c = Color.FromArgb(pixel);
                // Each channel must differ by less than 9, so a pixel (0, 0, 248) counts as Board
                // blue (0, 0, 255) because 7 < 9.
                if (Math.Abs(c.R - color.R) < 9 && Math.Abs(c.G - color.G) < 9 && Math.Abs(c.B - color.B) < 9) count++;
            }
            return count;
        }
    }

    static void WaitFor(string what, Func<bool> condition)
    {
        var clock = Stopwatch.StartNew();
        while (!condition())
        {
            // The failed assertion throws, which ends the wait once 30 seconds have passed.
            Assert.True(clock.Elapsed.TotalSeconds < 30, "timed out waiting for " + what);
            Thread.Sleep(200);
        }
    }

    static readonly Color Board = Color.Blue, Wall = Color.FromArgb(200, 200, 170), GameOverText = Color.Red, Racket = Color.FromArgb(0, 100, 0);

    [Fact]
    public void PlaysThroughTitleGameOverRetryAndQuit()
    {
        var start = new ProcessStartInfo("mono", "Game.exe") { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory };
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var game = Process.Start(start))
        {
            try
            {
                var center = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
                Xdotool($"mousemove {center.Width / 2} {center.Height / 2}");
                WaitFor("the title", () => Count(Board) > 100000);
                Press("space");
                // The field is reached when the blue mostly disappears (under 2000 pixels) and the
                // wall covers over 100000.
                WaitFor("the field", () => Count(Wall) > 100000 && Count(Board) < 2000);
                for (int round = 0; round < 2; round++)
                {
                    Xdotool("keydown Left");
                    WaitFor("game over", () => Count(GameOverText) > 2000);
                    Xdotool("keyup Left");
                    // After game over, more than 1000 racket-green pixels must still be on screen.
                    Assert.True(Count(Racket) > 1000, "the racket left the field");
                    Assert.False(game.HasExited);
                    // Only the first round answers y, so the second round falls through to n.
                    if (round == 0)
                    {
                        Press("y");
                        // The new game has started when the red text has nearly gone and the wall
                        // is back.
                        WaitFor("a new game", () => Count(GameOverText) < 100 && Count(Wall) > 100000);
                    }
                }
                Press("n");
                Assert.True(game.WaitForExit(10000), "the game did not end on N");
            }
            finally
            {
                // Killing the process keeps the game from outliving a failed assertion.
                if (!game.HasExited) game.Kill();
            }
        }
    }
}
