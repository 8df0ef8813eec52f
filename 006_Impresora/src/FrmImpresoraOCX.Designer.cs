namespace Impresora
{
    partial class FrmImpresoraOCX
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmImpresoraOCX));
            this.axTM2001 = new AxTM_FISCAL.AxTM200();
            this.axVMAX1 = new AxVMAXOCX.AxVMAX();
            this.axMivolixFPHostControl1 = new AxTorvaLix.AxMivolixFPHostControl();
            ((System.ComponentModel.ISupportInitialize)(this.axTM2001)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.axVMAX1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.axMivolixFPHostControl1)).BeginInit();
            this.SuspendLayout();
            // 
            // axTM2001
            // 
            this.axTM2001.Enabled = true;
            this.axTM2001.Location = new System.Drawing.Point(13, 13);
            this.axTM2001.Name = "axTM2001";
            this.axTM2001.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axTM2001.OcxState")));
            this.axTM2001.Size = new System.Drawing.Size(32, 32);
            this.axTM2001.TabIndex = 0;
            // 
            // axVMAX1
            // 
            this.axVMAX1.Enabled = true;
            this.axVMAX1.Location = new System.Drawing.Point(121, 102);
            this.axVMAX1.Name = "axVMAX1";
            this.axVMAX1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axVMAX1.OcxState")));
            this.axVMAX1.Size = new System.Drawing.Size(53, 51);
            this.axVMAX1.TabIndex = 1;
            // 
            // axMivolixFPHostControl1
            // 
            this.axMivolixFPHostControl1.Enabled = true;
            this.axMivolixFPHostControl1.Location = new System.Drawing.Point(216, 192);
            this.axMivolixFPHostControl1.Name = "axMivolixFPHostControl1";
            this.axMivolixFPHostControl1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axMivolixFPHostControl1.OcxState")));
            this.axMivolixFPHostControl1.Size = new System.Drawing.Size(29, 29);
            this.axMivolixFPHostControl1.TabIndex = 2;
            // 
            // FrmImpresoraOCX
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.Controls.Add(this.axMivolixFPHostControl1);
            this.Controls.Add(this.axVMAX1);
            this.Controls.Add(this.axTM2001);
            this.Name = "FrmImpresoraOCX";
            this.Text = "FrmImpresoraOCX";
            ((System.ComponentModel.ISupportInitialize)(this.axTM2001)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.axVMAX1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.axMivolixFPHostControl1)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        public AxTM_FISCAL.AxTM200 axTM2001;
        public AxVMAXOCX.AxVMAX axVMAX1;
        private AxTorvaLix.AxMivolixFPHostControl axMivolixFPHostControl1;
        public AxTorvaLix.AxMivolixFPHostControl axMivolixFPHostControl;
    }
}
