/*
 * Checks JALRIVIAInteractiveButton on a real form under a private Xvfb server, reaching its parts
 * through child controls found by name. XvfbDisplay is a class fixture, so xUnit starts one
 * server, and sets DISPLAY, before the first test instance is built. Each test then gets a new
 * form and tile, shown and pumped in the constructor and disposed afterwards. Pump lets WinForms
 * handle queued messages, so layout, painting and hover events finish before the asserts run.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using IxveTia;
using Microsoft.VisualBasic.PowerPacks;
using Xunit;

// Starts an Xvfb display of the tests' own, so that they need no X server, DISPLAY or xauth from outside.
// -noreset: Mono's WinForms connects, disconnects and connects again at start-up, and a server that
// resets when its last client leaves can refuse that second connection.
public sealed class XvfbDisplay : IDisposable
{
    /// <summary>
    /// -displayfd 1 makes Xvfb choose a free display and write its number to standard output once
    /// it is ready. -ac turns off access control, and -nolisten tcp keeps it local.
    /// </summary>
    readonly Process xvfb = new Process { StartInfo = new ProcessStartInfo("Xvfb", "-displayfd 1 -ac -noreset -nolisten tcp -screen 0 1280x1024x24")
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true } };

    public XvfbDisplay()
    {
        var errors = new System.Text.StringBuilder();
        xvfb.ErrorDataReceived += (sender, e) => errors.AppendLine(e.Data);
        xvfb.Start();
        // Standard error is read asynchronously into errors, so it can be reported if the display
        // number never comes.
        xvfb.BeginErrorReadLine();
        string display = xvfb.StandardOutput.ReadLine();
        // An empty or missing line means Xvfb closed its output without a display, usually because
        // it exited.
        if (string.IsNullOrEmpty(display))
        {
            xvfb.WaitForExit();
            throw new InvalidOperationException("Xvfb did not start: " + errors);
        }
        Environment.SetEnvironmentVariable("DISPLAY", ":" + display.Trim());
    }

    public void Dispose()
    {
        xvfb.Kill();
        xvfb.WaitForExit();
    }
}

public class InteractiveButtonTests : IClassFixture<XvfbDisplay>, IDisposable
{
    readonly Form form = new Form { ClientSize = new Size(400, 300), StartPosition = FormStartPosition.Manual, Location = new Point(0, 0) };
    readonly JALRIVIAInteractiveButton tile = new JALRIVIAInteractiveButton { Location = new Point(50, 50) };

    public InteractiveButtonTests()
    {
        form.Controls.Add(tile);
        form.Show();
        Pump();
    }

    public void Dispose()
    {
        form.Dispose();
    }

    static void Pump()
    {
        // About 20 × 10 ms = 200 ms of message processing.
        for (int i = 0; i < 20; i++)
        {
            Application.DoEvents();
            System.Threading.Thread.Sleep(10);
        }
    }

    Control Child(string name)
    {
        return tile.Controls[name];
    }

    RectangleShape Outline
    {
        // The tile's shape container holds the outline rectangle as shape 0.
        get { return (RectangleShape)((ShapeContainer)Child("shapeContainer1")).Shapes[0]; }
    }

    void PointAt(string name)
    {
        // With null the pointer goes to the form's (3, 3), which lies outside the tile placed at
        // (50, 50).
        Control target = name == null ? form : Child(name);
        Cursor.Position = target.PointToScreen(new Point(3, 3));
        Pump();
    }

    [Fact]
    public void ShowsItsProperties()
    {
        Bitmap image = new Bitmap(16, 16);
        Font font = new Font("Arial", 12F);
        tile.Image = image;
        tile.Caption = "Calibrate";
        tile.HotKeyLetter = "C";
        tile.AccentColour = Color.SteelBlue;
        tile.TextColor = Color.Yellow;
        tile.Font = font;
        Assert.Same(image, ((PictureBox)Child("picImage")).Image);
        Assert.Equal("Calibrate", Child("lblCaption").Text);
        Assert.Equal("C", Child("lblHotKey").Text);
        Assert.True(Child("lblHotKey").Visible);
        // The accent colour must reach the background, image and caption back colours and the
        // outline's border.
        Assert.Equal(new[] { Color.SteelBlue, Color.SteelBlue, Color.SteelBlue, Color.SteelBlue },
            new[] { Child("picBG").BackColor, Child("picImage").BackColor, Child("lblCaption").BackColor, Outline.BorderColor });
        Assert.Equal(Color.Yellow, Child("lblCaption").ForeColor);
        Assert.Same(font, Child("lblCaption").Font);
        // An empty hot key letter hides its label, but setting hotkeyvisible shows it again. An
        // empty caption hides the caption label.
        tile.HotKeyLetter = "";
        Assert.False(Child("lblHotKey").Visible);
        tile.hotkeyvisible = true;
        Assert.True(Child("lblHotKey").Visible);
        tile.Caption = "";
        Assert.False(Child("lblCaption").Visible);
    }

    [Fact]
    public void ResizeLaysOutTheParts()
    {
        // For a 300×250 tile: the outline is 2 px smaller each way (296×246); picBG has an 8 px
        // margin (300 − 16 = 284, 250 − 16 = 234); picImage is 10 px shorter (224), so it ends at
        // 8 + 224 = 232; the caption sits 10 px in from picBG (x = 18) with its bottom at 232; the
        // hot key label is at the bottom-right corner.
        tile.Size = new Size(300, 250);
        Assert.Equal(new Size(296, 246), Outline.Size);
        Assert.Equal(tile.ClientRectangle, Child("shapeContainer1").Bounds);
        Assert.Equal(new Rectangle(8, 8, 284, 234), Child("picBG").Bounds);
        Assert.Equal(new Rectangle(8, 8, 284, 224), Child("picImage").Bounds);
        Assert.Equal(new Point(300 - Child("lblHotKey").Width, 250 - Child("lblHotKey").Height), Child("lblHotKey").Location);
        Assert.Equal(18, Child("lblCaption").Left);
        Assert.Equal(232 - Child("lblCaption").Height, Child("lblCaption").Top);
    }

    [Fact]
    public void HoverShowsTheOutline()
    {
        PointAt(null);
        Assert.False(Outline.Visible);
        // The outline must show both over a child picture and over the shape container, and hide
        // once the pointer is back on the form.
        PointAt("picImage");
        Assert.True(Outline.Visible);
        PointAt(null);
        Assert.False(Outline.Visible);
        PointAt("shapeContainer1");
        Assert.True(Outline.Visible);
        PointAt(null);
        Assert.False(Outline.Visible);
    }

    [Fact]
    public void ClicksOnThePartsClickTheTile()
    {
        int clicks = 0;
        tile.HotKeyLetter = "A";
        tile.Click += (sender, e) => clicks++;
        // OnClick is protected, so it is called through reflection to click each part without
        // moving the mouse.
        MethodInfo onClick = typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance);
        foreach (string name in new[] { "picImage", "lblCaption", "lblHotKey", "picBG" })
            onClick.Invoke(Child(name), new object[] { EventArgs.Empty });
        // Four parts are clicked, but only three are expected to raise the tile's Click.
        Assert.Equal(3, clicks);
    }

    [Fact]
    public void DisabledTilePaintsDisabledColours()
    {
        tile.AccentColour = Color.SeaGreen;
        tile.TextColor = Color.Black;
        tile.Enabled = false;
        // While disabled, the accent parts turn DarkGray and the text White. Re-enabling must
        // bring back the colours set before, so those colours are kept apart from what is shown.
        Assert.Equal(new[] { Color.DarkGray, Color.DarkGray, Color.DarkGray, Color.White },
            new[] { Child("picBG").BackColor, Child("lblCaption").BackColor, Outline.BorderColor, Child("lblCaption").ForeColor });
        tile.Enabled = true;
        Assert.Equal(new[] { Color.SeaGreen, Color.SeaGreen, Color.SeaGreen, Color.Black },
            new[] { Child("picBG").BackColor, Child("lblCaption").BackColor, Outline.BorderColor, Child("lblCaption").ForeColor });
    }
}
