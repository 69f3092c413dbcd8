using System.ComponentModel;
using System.Windows.Forms;

namespace CommonProject
{
    /// <summary>
    /// Form used as a holder for imageList1; ShowAboutDialog creates one and reads its first image
    /// as the logo for the license screen.
    /// </summary>
    public class ImgList : Form
    {
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Public so callers can read Images[0]; index 0 exists only if the resource stream holds
        /// at least one image.
        /// </summary>
        public System.Windows.Forms.ImageList imageList1;

        public ImgList()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
        }
        
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Disposing components also disposes imageList1, which was created with it as its
            // container.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ImgList));
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.SuspendLayout();
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "ARKWE-png.png");
            // 
            // ImgList
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 261);
            this.Name = "ImgList";
            this.Text = "ImgList";
            this.ResumeLayout(false);

        }
        #endregion
    }
}
