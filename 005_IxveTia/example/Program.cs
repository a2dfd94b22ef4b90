/*
 * Builds the tiles from an array of anonymous settings, placing tile i at x = 10 + 215·i (10, 225,
 * 440). Each tile's Click is wired to rewrite the shared label with the caption and the time.
 * Application.Run then drives the form's message loop until the window closes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using IxveTia;

// Shows a few tiles, one of them disabled, and reports each click in the window.
static class Program
{
    /// <summary>
    /// WinForms needs its UI thread in a single-threaded apartment.
    /// </summary>
    [STAThread]
    static void Main()
    {
        Form form = new Form { Text = "IxveTia tiles", ClientSize = new Size(660, 260), BackColor = Color.White };
        Label clicks = new Label { Location = new Point(10, 220), AutoSize = true, Text = "Click a tile." };
        form.Controls.Add(clicks);
        var tiles = new[] {
            new { Caption = "Diagnostics", Key = "D", Accent = Color.SeaGreen, Text = Color.White, Enabled = true },
            new { Caption = "Calibrate", Key = "C", Accent = Color.SteelBlue, Text = Color.Yellow, Enabled = true },
            new { Caption = "Firmware", Key = "", Accent = Color.DarkOrange, Text = Color.Black, Enabled = false },
        };
        for (int i = 0; i < tiles.Length; i++)
        {
            JALRIVIAInteractiveButton tile = new JALRIVIAInteractiveButton {
                Location = new Point(10 + i * 215, 10), Caption = tiles[i].Caption, HotKeyLetter = tiles[i].Key,
                AccentColour = tiles[i].Accent, TextColor = tiles[i].Text, Font = new Font("Arial", 11F, FontStyle.Bold),
                Image = SystemIcons.Information.ToBitmap(), Enabled = tiles[i].Enabled,
            };
            // The caption is copied per iteration because the lambda would otherwise capture the
            // loop variable i, which is 3 by the time any click runs.
            string caption = tiles[i].Caption;
            tile.Click += (sender, e) => clicks.Text = "Clicked " + caption + " at " + DateTime.Now.ToString("HH:mm:ss");
            form.Controls.Add(tile);
        }
        Application.Run(form);
    }
}
