/*
 * A clickable tile control that shows an image on an accent-colored background, with a caption
 * near the bottom and an optional hotkey letter in the bottom-right corner. Clicks on the image,
 * caption and hotkey label are re-raised as the control's own Click, and mouse enter and leave on
 * the control and those parts show or hide a border rectangle. The color setters store their
 * values in fields but push them to the child controls only while the control is enabled. The
 * EnabledChanged handler applies either those stored colors or fixed disabled colors, so the
 * stored colors come back after a disable and re-enable. The Resize handler lays out every child
 * from the client size and the border width.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace IxveTia
{
    public partial class JALRIVIAInteractiveButton : UserControl
    {
        /// <summary>
        /// Used in place of the accent and text colors while the control is disabled.
        /// </summary>
        private Color DisabledBGColor = Color.DarkGray;
        private Color DisabledFGColor = Color.White;
        private Font _Font = Control.DefaultFont;
        private Color _AccentColor = Control.DefaultBackColor;
        private Color _TextColor = Control.DefaultForeColor;
        /// <summary>
        /// Changed only through hotkeyvisible; HotKeyLetter sets lblHotKey.Visible directly without
        /// touching this field.
        /// </summary>
        private bool boolHotKeyVisibile;
        /// <summary>
        /// Pixel gap between the caption and picBG's left and bottom edges; picImage is also
        /// shortened by this amount.
        /// </summary>
        private int captionpadding = 10;

        public JALRIVIAInteractiveButton()
        {
            InitializeComponent();
            // Replaces the Font auto-scale mode set in InitializeComponent, so the child sizes
            // stay in plain pixels.
            AutoScaleMode = AutoScaleMode.None;
            // The designer leaves the children green, so this applies the stored colors or the
            // disabled colors once at construction.
            JALRIVIAInteractiveButton_EnabledChanged(this, EventArgs.Empty);
        }

        public bool hotkeyvisible
        {
            get { return boolHotKeyVisibile; }
            set
            {
                boolHotKeyVisibile = value;
                lblHotKey.Visible = boolHotKeyVisibile;
            }
        }

        /// <summary>
        /// Shared by picImage, lblCaption and lblHotKey, so a click anywhere on those parts reaches
        /// subscribers of the control's Click event.
        /// </summary>
        private void picImage_Click(object sender, EventArgs e)
        {
            this.OnClick(e);
        }

        private void JALRIVIAInteractiveButton_MouseEnter(object sender, EventArgs e)
        {
            rectangleShape1.Visible = true;
        }

        private void JALRIVIAInteractiveButton_MouseLeave(object sender, EventArgs e)
        {
            rectangleShape1.Visible = false;
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The image associated with the control")]
        [Category("Appearance")]
        public Image Image
        {
            get
            {
                return picImage.Image;
            }
            set
            {
                picImage.Image = value;
            }
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The font associated with the control caption")]
        [Category("Appearance")]
        public override Font Font
        {
            get
            {
                return _Font;
            }
            set
            {
                // The caption label takes the same font, while lblHotKey keeps the bold font set
                // in InitializeComponent.
                _Font = base.Font = value;
                lblCaption.Font = base.Font = value;
            }
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The main accent color of the control")]
        [Category("Appearance")]
        public Color AccentColour
        {
            get
            {
                return _AccentColor;
            }
            set
            {
                // The value is stored even while disabled and is applied by the EnabledChanged
                // handler once the control is enabled again.
                _AccentColor = value;
                if (Enabled)
                {
                    picBG.BackColor = value;
                    picImage.BackColor = value;
                    rectangleShape1.BorderColor = value;
                    lblCaption.BackColor = value;
                }
            }
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The main text color of the control")]
        [Category("Appearance")]
        public Color TextColor
        {
            get
            {
                return _TextColor;
            }
            set
            {
                _TextColor = value;
                if (Enabled)
                {
                    lblCaption.ForeColor = value;
                }
            }
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The main text for the hotkey")]
        [Category("Appearance")]
        public string HotKeyLetter
        {
            get
            {
                return lblHotKey.Text;
            }
            set
            {
                lblHotKey.Text = value;
                // A non-empty letter shows the label even if hotkeyvisible was set to false; an
                // empty one hides it.
                lblHotKey.Visible = (value != "");
            }
        }

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Description("The main text for caption")]
        [Category("Appearance")]
        public string Caption
        {
            get
            {
                return lblCaption.Text;
            }
            set
            {
                lblCaption.Text = value;
                lblCaption.Visible = (value != "");
            }
        }

        private void JALRIVIAInteractiveButton_Resize(object sender, EventArgs e)
        {
            // The border rectangle is shrunk by its border width, e.g. a 200x185 client with width
            // 4 gives 196x181; picBG then sits at (8,8) with size 184x169.
            rectangleShape1.Width = ClientRectangle.Width - rectangleShape1.BorderWidth;
            rectangleShape1.Height = ClientRectangle.Height - rectangleShape1.BorderWidth;
            picBG.Top = rectangleShape1.BorderWidth * 2;
            picBG.Left = rectangleShape1.BorderWidth * 2;
            picBG.Width = ClientRectangle.Width - (rectangleShape1.BorderWidth * 4);
            picBG.Height = ClientRectangle.Height - (rectangleShape1.BorderWidth * 4);
            // Pins the hotkey label to the bottom-right corner, e.g. 200-40=160 and 185-37=148.
            lblHotKey.Left = this.ClientRectangle.Width - lblHotKey.Width;
            lblHotKey.Top = this.ClientRectangle.Height - lblHotKey.Height;
            // AutoSize makes the label's height follow its font before that height is used to
            // place the label above picBG's bottom edge.
            this.lblCaption.AutoSize = true;
            this.lblCaption.Left = this.picBG.Left + this.captionpadding;
            this.lblCaption.Top = (this.picBG.Top + this.picBG.Height) - this.lblCaption.Height - this.captionpadding;
            picImage.Top = this.picBG.Top;
            picImage.Left = this.picBG.Left;
            picImage.Width = picBG.Width;
            // picImage covers picBG except for its bottom captionpadding pixels.
            picImage.Height = picBG.Height - this.captionpadding;
        }

        /// <summary>
        /// Sets every color at once, so accent or text colors set while the control was disabled
        /// take effect when it is re-enabled.
        /// </summary>
        private void JALRIVIAInteractiveButton_EnabledChanged(object sender, EventArgs e)
        {
            if (Enabled)
            {
                picBG.BackColor = _AccentColor;
                picImage.BackColor = _AccentColor;
                rectangleShape1.BorderColor = _AccentColor;
                lblCaption.BackColor = _AccentColor;
                lblCaption.ForeColor = _TextColor;
            }
            else
            {
                picBG.BackColor = DisabledBGColor;
                picImage.BackColor = DisabledBGColor;
                rectangleShape1.BorderColor = DisabledBGColor;
                lblCaption.BackColor = DisabledBGColor;
                lblCaption.ForeColor = DisabledFGColor;
            }
        }
    }
}
