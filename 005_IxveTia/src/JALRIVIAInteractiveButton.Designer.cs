using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic.PowerPacks;
using System;

namespace IxveTia
{
    partial class JALRIVIAInteractiveButton
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblHotKey;
        private System.Windows.Forms.PictureBox picImage;
        private RectangleShape rectangleShape1;
        private Microsoft.VisualBasic.PowerPacks.ShapeContainer shapeContainer1;
        private System.Windows.Forms.Label lblCaption;
        private PictureBox picBG;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
        this.lblHotKey = new System.Windows.Forms.Label();
        this.picImage = new System.Windows.Forms.PictureBox();
        this.rectangleShape1 = new Microsoft.VisualBasic.PowerPacks.RectangleShape();
        this.shapeContainer1 = new Microsoft.VisualBasic.PowerPacks.ShapeContainer();
        this.lblCaption = new System.Windows.Forms.Label();
        this.picBG = new System.Windows.Forms.PictureBox();
        ((System.ComponentModel.ISupportInitialize)(this.picImage)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picBG)).BeginInit();
        this.SuspendLayout();
        // 
        // lblHotKey
        // 
        this.lblHotKey.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(64)))), ((int)(((byte)(64)))), ((int)(((byte)(64)))));
        this.lblHotKey.Font = new System.Drawing.Font("Arial", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.lblHotKey.ForeColor = System.Drawing.Color.White;
        this.lblHotKey.Location = new System.Drawing.Point(160, 148);
        this.lblHotKey.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
        this.lblHotKey.Name = "lblHotKey";
        this.lblHotKey.Size = new System.Drawing.Size(40, 37);
        this.lblHotKey.TabIndex = 0;
        this.lblHotKey.Text = "A";
        this.lblHotKey.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        this.lblHotKey.Visible = false;
        this.lblHotKey.Click += new System.EventHandler(this.picImage_Click);
        this.lblHotKey.MouseEnter += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseEnter);
        this.lblHotKey.MouseLeave += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseLeave);
        // 
        // picImage
        // 
        this.picImage.BackColor = System.Drawing.Color.Green;
        this.picImage.Location = new System.Drawing.Point(9, 9);
        this.picImage.Margin = new System.Windows.Forms.Padding(4);
        this.picImage.Name = "picImage";
        this.picImage.Size = new System.Drawing.Size(181, 153);
        this.picImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
        this.picImage.TabIndex = 1;
        this.picImage.TabStop = false;
        this.picImage.Click += new System.EventHandler(this.picImage_Click);
        this.picImage.MouseEnter += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseEnter);
        this.picImage.MouseLeave += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseLeave);
        // 
        // rectangleShape1
        // 
        this.rectangleShape1.BackColor = System.Drawing.Color.Transparent;
        this.rectangleShape1.BackStyle = Microsoft.VisualBasic.PowerPacks.BackStyle.Opaque;
        this.rectangleShape1.BorderColor = System.Drawing.Color.Green;
        this.rectangleShape1.BorderWidth = 4;
        this.rectangleShape1.Location = new System.Drawing.Point(2, 2);
        this.rectangleShape1.Name = "rectangleShape1";
        this.rectangleShape1.Size = new System.Drawing.Size(146, 146);
        this.rectangleShape1.Visible = false;
        this.rectangleShape1.MouseEnter += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseEnter);
        this.rectangleShape1.MouseLeave += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseLeave);
        // 
        // shapeContainer1
        // 
        this.shapeContainer1.Location = new System.Drawing.Point(0, 0);
        this.shapeContainer1.Margin = new System.Windows.Forms.Padding(0);
        this.shapeContainer1.Name = "shapeContainer1";
        this.shapeContainer1.Shapes.AddRange(new Microsoft.VisualBasic.PowerPacks.Shape[] {
            this.rectangleShape1});
        this.shapeContainer1.Size = new System.Drawing.Size(200, 185);
        this.shapeContainer1.TabIndex = 2;
        this.shapeContainer1.TabStop = false;
        // 
        // lblCaption
        // 
        this.lblCaption.BackColor = System.Drawing.Color.Transparent;
        this.lblCaption.Font = new System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.lblCaption.ForeColor = System.Drawing.Color.White;
        this.lblCaption.Location = new System.Drawing.Point(15, 148);
        this.lblCaption.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
        this.lblCaption.Name = "lblCaption";
        this.lblCaption.Size = new System.Drawing.Size(171, 23);
        this.lblCaption.TabIndex = 3;
        this.lblCaption.Text = "Diagnostics";
        this.lblCaption.Click += new System.EventHandler(this.picImage_Click);
        this.lblCaption.MouseEnter += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseEnter);
        this.lblCaption.MouseLeave += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseLeave);
        // 
        // picBG
        // 
        this.picBG.BackColor = System.Drawing.Color.Green;
        this.picBG.Location = new System.Drawing.Point(9, 9);
        this.picBG.Margin = new System.Windows.Forms.Padding(4);
        this.picBG.Name = "picBG";
        this.picBG.Size = new System.Drawing.Size(181, 167);
        this.picBG.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
        this.picBG.TabIndex = 4;
        this.picBG.TabStop = false;
        // 
        // JALRIVIAInteractiveButton
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.BackColor = System.Drawing.Color.Transparent;
        this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
        this.Controls.Add(this.lblHotKey);
        this.Controls.Add(this.lblCaption);
        this.Controls.Add(this.picImage);
        this.Controls.Add(this.shapeContainer1);
        this.Controls.Add(this.picBG);
        this.Margin = new System.Windows.Forms.Padding(4);
        this.Name = "JALRIVIAInteractiveButton";
        this.Size = new System.Drawing.Size(200, 185);
        this.EnabledChanged += new System.EventHandler(this.JALRIVIAInteractiveButton_EnabledChanged);
        this.MouseEnter += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseEnter);
        this.MouseLeave += new System.EventHandler(this.JALRIVIAInteractiveButton_MouseLeave);
        this.Resize += new System.EventHandler(this.JALRIVIAInteractiveButton_Resize);
        ((System.ComponentModel.ISupportInitialize)(this.picImage)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picBG)).EndInit();
        this.ResumeLayout(false);

        }

        #endregion
    }
}
