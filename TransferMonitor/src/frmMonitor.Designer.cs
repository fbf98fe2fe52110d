namespace TransferMonitor
{
    partial class frmMonitor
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMonitor));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.btnClose = new System.Windows.Forms.Button();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.btnStartStop = new System.Windows.Forms.Button();
            this.btnConfig = new System.Windows.Forms.Button();
            this.timerServizio = new System.Windows.Forms.Timer(this.components);
            this.btnShowLogs = new System.Windows.Forms.Button();
            this.lblCounter = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.dgvStatistics = new System.Windows.Forms.DataGridView();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStatistics)).BeginInit();
            this.SuspendLayout();
            // 
            // btnClose
            // 
            this.btnClose.ImageIndex = 0;
            this.btnClose.ImageList = this.imageList;
            this.btnClose.Location = new System.Drawing.Point(5, 3);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(116, 106);
            this.btnClose.TabIndex = 0;
            this.btnClose.Text = "Chiudi";
            this.btnClose.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "Close_Box_Red.png");
            this.imageList.Images.SetKeyName(1, "CarRepair.png");
            this.imageList.Images.SetKeyName(2, "Shutdown_Box_Red.png");
            this.imageList.Images.SetKeyName(3, "Power__Yellow.png");
            this.imageList.Images.SetKeyName(4, "Info_Box_Blue.png");
            this.imageList.Images.SetKeyName(5, "off.png");
            this.imageList.Images.SetKeyName(6, "on.png");
            // 
            // btnStartStop
            // 
            this.btnStartStop.Enabled = false;
            this.btnStartStop.ImageIndex = 2;
            this.btnStartStop.ImageList = this.imageList;
            this.btnStartStop.Location = new System.Drawing.Point(371, 3);
            this.btnStartStop.Name = "btnStartStop";
            this.btnStartStop.Size = new System.Drawing.Size(116, 106);
            this.btnStartStop.TabIndex = 3;
            this.btnStartStop.Text = "Arresta Servizio";
            this.btnStartStop.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnStartStop.UseVisualStyleBackColor = true;
            this.btnStartStop.Click += new System.EventHandler(this.btnStartStop_Click);
            // 
            // btnConfig
            // 
            this.btnConfig.ImageKey = "CarRepair.png";
            this.btnConfig.ImageList = this.imageList;
            this.btnConfig.Location = new System.Drawing.Point(249, 3);
            this.btnConfig.Name = "btnConfig";
            this.btnConfig.Size = new System.Drawing.Size(116, 106);
            this.btnConfig.TabIndex = 2;
            this.btnConfig.Text = "Configura";
            this.btnConfig.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnConfig.UseVisualStyleBackColor = true;
            this.btnConfig.Click += new System.EventHandler(this.btnConfig_Click);
            // 
            // timerServizio
            // 
            this.timerServizio.Interval = 500;
            this.timerServizio.Tick += new System.EventHandler(this.timerServizio_Tick);
            // 
            // btnShowLogs
            // 
            this.btnShowLogs.ImageIndex = 4;
            this.btnShowLogs.ImageList = this.imageList;
            this.btnShowLogs.Location = new System.Drawing.Point(127, 3);
            this.btnShowLogs.Name = "btnShowLogs";
            this.btnShowLogs.Size = new System.Drawing.Size(116, 106);
            this.btnShowLogs.TabIndex = 4;
            this.btnShowLogs.Text = "Visualizza Log";
            this.btnShowLogs.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnShowLogs.UseVisualStyleBackColor = true;
            this.btnShowLogs.Click += new System.EventHandler(this.btnShowLogs_Click);
            // 
            // lblCounter
            // 
            this.lblCounter.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblCounter.Location = new System.Drawing.Point(0, 116);
            this.lblCounter.Name = "lblCounter";
            this.lblCounter.Size = new System.Drawing.Size(493, 20);
            this.lblCounter.TabIndex = 5;
            this.lblCounter.Text = "Movimenti da propagare...";
            this.lblCounter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblCounter.Click += new System.EventHandler(this.lblCounter_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnConfig);
            this.panel1.Controls.Add(this.btnClose);
            this.panel1.Controls.Add(this.btnShowLogs);
            this.panel1.Controls.Add(this.btnStartStop);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(493, 116);
            this.panel1.TabIndex = 6;
            // 
            // dgvStatistics
            // 
            this.dgvStatistics.AllowUserToAddRows = false;
            this.dgvStatistics.AllowUserToDeleteRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro;
            dataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black;
            this.dgvStatistics.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvStatistics.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvStatistics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvStatistics.Location = new System.Drawing.Point(0, 136);
            this.dgvStatistics.Name = "dgvStatistics";
            this.dgvStatistics.ReadOnly = true;
            this.dgvStatistics.RowHeadersVisible = false;
            this.dgvStatistics.Size = new System.Drawing.Size(493, 255);
            this.dgvStatistics.TabIndex = 7;
            // 
            // frmMonitor
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(493, 391);
            this.ControlBox = false;
            this.Controls.Add(this.dgvStatistics);
            this.Controls.Add(this.lblCounter);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "frmMonitor";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Monitor trasferimento Tessere";
            this.panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvStatistics)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.Button btnStartStop;
        private System.Windows.Forms.Button btnConfig;
        private System.Windows.Forms.Timer timerServizio;
        private System.Windows.Forms.Button btnShowLogs;
        private System.Windows.Forms.Label lblCounter;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.DataGridView dgvStatistics;

    }
}
