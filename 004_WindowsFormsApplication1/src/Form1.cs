/*
 * Runs a photocell timing screen with two grids: measured times (dgvTime) and entrant data
 * (dgvDriver). The start button calls Measurement.MeasurementStart and then DisplayStart.
 * DisplayStart starts a 100 ms WinForms timer whose DisplayProcess ticks poll Measurement and
 * write times into dgvTime. The stop button and form closing call MeasurementStop, and the stop
 * button also ends the timer through DisplayStop. Menu handlers move grid contents to and from CSV
 * files through Register, clear data, and store the serial port name in the user settings. Each
 * handler creates its own Measurement or Register object just before calling it.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.IO.Ports;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;



namespace WindowsFormsApplication1
{
    public class Form1 : System.Windows.Forms.Form
    {
        #region 定数宣言
        /// <summary>
        /// Tick interval in milliseconds for tmrDisplay, so DisplayProcess runs at most ten times a
        /// second.
        /// </summary>
        private const int c_PROCESS_INTERVAL = 100;
        #endregion 定数宣言

        #region 変数宣言
        private System.Windows.Forms.Button btnComStart;
        private System.Windows.Forms.Button btnComStop;
        private System.IO.Ports.SerialPort serialPort1;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.SaveFileDialog saveFileDialog1;
        private System.Windows.Forms.DataGridView dgvTime;
        private System.Windows.Forms.DataGridView dgvDriver;
        private MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem mnuFile;
        private System.Windows.Forms.ToolStripMenuItem mnuCom;
        private System.Windows.Forms.ToolStripMenuItem mnuHelp;
        private System.Windows.Forms.ToolStripMenuItem mnuHelpVersion;
        private System.Windows.Forms.ToolStripMenuItem mnuFileExit;
        private System.Windows.Forms.ToolStripMenuItem mnuComSetting;
        private System.Windows.Forms.ToolStripMenuItem mnuFileDriverRead;
        private System.Windows.Forms.ToolStripMenuItem mnuFileDriverSave;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem mnuFileTimeSave;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripMenuItem mnuDataclear;
        private System.Windows.Forms.ToolStripMenuItem mnuDataclearALL;
        private System.Windows.Forms.ToolStripMenuItem mnuDataclearPC;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_CarNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_DriverName;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_MachineName;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_Tire;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_BestTime;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_Order;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_Time1;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_Time2;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnDr_Time3;
        private System.Windows.Forms.DataGridViewButtonColumn ColumnTime_btn;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_No;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_CarNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_MachineName;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_Session1;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_Time;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_BestTime;
        private System.Windows.Forms.DataGridViewTextBoxColumn ColumnTime_Status;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        /// <summary>
        /// Being static, this one timer reference is shared by every Form1 instance; DisplayStart
        /// assigns it and DisplayStop stops it and sets it to null.
        /// </summary>
        private static System.Windows.Forms.Timer tmrDisplay;
        #endregion 変数宣言

        #region Form終了
        /// <summary>
        /// Form終了
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components holds serialPort1 and timer1, which were created with it as their
            // container; tmrDisplay is not in it and is not released here.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion Form終了

        #region コンポーネント初期化
        /// <summary>
        /// btnComStop starts disabled, so the start button is the only way in. dgvTime is read-only
        /// and rows can't be added or deleted by the user. In dgvDriver only the car number, name,
        /// machine and tire columns are editable. The column Name strings set here are matched
        /// literally by the EditingControlShowing handlers, mnuDataclearPC_Click and
        /// DisplayProcess, so renaming a column silently breaks them.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.btnComStart = new System.Windows.Forms.Button();
            this.btnComStop = new System.Windows.Forms.Button();
            this.serialPort1 = new System.IO.Ports.SerialPort(this.components);
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.dgvTime = new System.Windows.Forms.DataGridView();
            this.ColumnTime_btn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.ColumnTime_No = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_CarNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_MachineName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_Session1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_Time = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_BestTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnTime_Status = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.dgvDriver = new System.Windows.Forms.DataGridView();
            this.ColumnDr_CarNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_DriverName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_MachineName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_Tire = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_BestTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_Order = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_Time1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_Time2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ColumnDr_Time3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.mnuFile = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuFileDriverRead = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuFileDriverSave = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuFileTimeSave = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuFileExit = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuDataclear = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuDataclearALL = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuDataclearPC = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuCom = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuComSetting = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelp = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuHelpVersion = new System.Windows.Forms.ToolStripMenuItem();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvTime)).BeginInit();
            this.tabPage2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvDriver)).BeginInit();
            this.menuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnComStart
            // 
            this.btnComStart.Location = new System.Drawing.Point(15, 35);
            this.btnComStart.Name = "btnComStart";
            this.btnComStart.Size = new System.Drawing.Size(80, 35);
            this.btnComStart.TabIndex = 0;
            this.btnComStart.Text = "通信開始";
            this.btnComStart.UseVisualStyleBackColor = true;
            this.btnComStart.Click += new System.EventHandler(this.btnComStart_Click);
            // 
            // btnComStop
            // 
            this.btnComStop.Enabled = false;
            this.btnComStop.Location = new System.Drawing.Point(113, 35);
            this.btnComStop.Name = "btnComStop";
            this.btnComStop.Size = new System.Drawing.Size(80, 35);
            this.btnComStop.TabIndex = 1;
            this.btnComStop.Text = "通信停止";
            this.btnComStop.UseVisualStyleBackColor = true;
            this.btnComStop.Click += new System.EventHandler(this.btnComStop_Click);
            // 
            // tabControl1
            // 
            this.tabControl1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Location = new System.Drawing.Point(15, 81);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(765, 369);
            this.tabControl1.TabIndex = 2;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.dgvTime);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(757, 343);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "計測時間";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // dgvTime
            // 
            this.dgvTime.AllowUserToAddRows = false;
            this.dgvTime.AllowUserToDeleteRows = false;
            this.dgvTime.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvTime.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvTime.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ColumnTime_btn,
            this.ColumnTime_No,
            this.ColumnTime_CarNo,
            this.ColumnTime_MachineName,
            this.ColumnTime_Session1,
            this.ColumnTime_Time,
            this.ColumnTime_BestTime,
            this.ColumnTime_Status});
            this.dgvTime.Location = new System.Drawing.Point(16, 16);
            this.dgvTime.Name = "dgvTime";
            this.dgvTime.ReadOnly = true;
            this.dgvTime.RowTemplate.Height = 21;
            this.dgvTime.Size = new System.Drawing.Size(725, 309);
            this.dgvTime.TabIndex = 0;
            this.dgvTime.EditingControlShowing += new System.Windows.Forms.DataGridViewEditingControlShowingEventHandler(this.dgvTime_EditingControlShowing);
            // 
            // ColumnTime_btn
            // 
            this.ColumnTime_btn.HeaderText = "リタイヤ";
            this.ColumnTime_btn.Name = "ColumnTime_btn";
            this.ColumnTime_btn.ReadOnly = true;
            this.ColumnTime_btn.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.ColumnTime_btn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // ColumnTime_No
            // 
            this.ColumnTime_No.HeaderText = "No.";
            this.ColumnTime_No.Name = "ColumnTime_No";
            this.ColumnTime_No.ReadOnly = true;
            // 
            // ColumnTime_CarNo
            // 
            this.ColumnTime_CarNo.HeaderText = "ゼッケン番号";
            this.ColumnTime_CarNo.Name = "ColumnTime_CarNo";
            this.ColumnTime_CarNo.ReadOnly = true;
            // 
            // ColumnTime_MachineName
            // 
            this.ColumnTime_MachineName.HeaderText = "車輌名";
            this.ColumnTime_MachineName.Name = "ColumnTime_MachineName";
            this.ColumnTime_MachineName.ReadOnly = true;
            // 
            // ColumnTime_Session1
            // 
            this.ColumnTime_Session1.HeaderText = "中間タイム";
            this.ColumnTime_Session1.Name = "ColumnTime_Session1";
            this.ColumnTime_Session1.ReadOnly = true;
            // 
            // ColumnTime_Time
            // 
            this.ColumnTime_Time.HeaderText = "タイム";
            this.ColumnTime_Time.Name = "ColumnTime_Time";
            this.ColumnTime_Time.ReadOnly = true;
            // 
            // ColumnTime_BestTime
            // 
            this.ColumnTime_BestTime.HeaderText = "ベストタイム";
            this.ColumnTime_BestTime.Name = "ColumnTime_BestTime";
            this.ColumnTime_BestTime.ReadOnly = true;
            // 
            // ColumnTime_Status
            // 
            this.ColumnTime_Status.HeaderText = "状態";
            this.ColumnTime_Status.Name = "ColumnTime_Status";
            this.ColumnTime_Status.ReadOnly = true;
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.dgvDriver);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(757, 343);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "選手データ";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // dgvDriver
            // 
            this.dgvDriver.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvDriver.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvDriver.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.ColumnDr_CarNo,
            this.ColumnDr_DriverName,
            this.ColumnDr_MachineName,
            this.ColumnDr_Tire,
            this.ColumnDr_BestTime,
            this.ColumnDr_Order,
            this.ColumnDr_Time1,
            this.ColumnDr_Time2,
            this.ColumnDr_Time3});
            this.dgvDriver.Location = new System.Drawing.Point(16, 16);
            this.dgvDriver.Name = "dgvDriver";
            this.dgvDriver.RowTemplate.Height = 21;
            this.dgvDriver.Size = new System.Drawing.Size(725, 309);
            this.dgvDriver.TabIndex = 0;
            this.dgvDriver.EditingControlShowing += new System.Windows.Forms.DataGridViewEditingControlShowingEventHandler(this.dgvDriver_EditingControlShowing);
            // 
            // ColumnDr_CarNo
            // 
            this.ColumnDr_CarNo.HeaderText = "ゼッケン番号";
            this.ColumnDr_CarNo.Name = "ColumnDr_CarNo";
            // 
            // ColumnDr_DriverName
            // 
            this.ColumnDr_DriverName.HeaderText = "競技者名";
            this.ColumnDr_DriverName.Name = "ColumnDr_DriverName";
            // 
            // ColumnDr_MachineName
            // 
            this.ColumnDr_MachineName.HeaderText = "車輌名";
            this.ColumnDr_MachineName.Name = "ColumnDr_MachineName";
            // 
            // ColumnDr_Tire
            // 
            this.ColumnDr_Tire.HeaderText = "タイヤ";
            this.ColumnDr_Tire.Name = "ColumnDr_Tire";
            // 
            // ColumnDr_BestTime
            // 
            this.ColumnDr_BestTime.HeaderText = "ベストタイム";
            this.ColumnDr_BestTime.Name = "ColumnDr_BestTime";
            this.ColumnDr_BestTime.ReadOnly = true;
            // 
            // ColumnDr_Order
            // 
            this.ColumnDr_Order.HeaderText = "順位";
            this.ColumnDr_Order.Name = "ColumnDr_Order";
            this.ColumnDr_Order.ReadOnly = true;
            // 
            // ColumnDr_Time1
            // 
            this.ColumnDr_Time1.HeaderText = "一回目";
            this.ColumnDr_Time1.Name = "ColumnDr_Time1";
            this.ColumnDr_Time1.ReadOnly = true;
            // 
            // ColumnDr_Time2
            // 
            this.ColumnDr_Time2.HeaderText = "二回目";
            this.ColumnDr_Time2.Name = "ColumnDr_Time2";
            this.ColumnDr_Time2.ReadOnly = true;
            // 
            // ColumnDr_Time3
            // 
            this.ColumnDr_Time3.HeaderText = "三回目";
            this.ColumnDr_Time3.Name = "ColumnDr_Time3";
            this.ColumnDr_Time3.ReadOnly = true;
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFile,
            this.mnuDataclear,
            this.mnuCom,
            this.mnuHelp});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(792, 26);
            this.menuStrip1.TabIndex = 3;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // mnuFile
            // 
            this.mnuFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFileDriverRead,
            this.mnuFileDriverSave,
            this.toolStripSeparator1,
            this.mnuFileTimeSave,
            this.toolStripSeparator2,
            this.mnuFileExit});
            this.mnuFile.Name = "mnuFile";
            this.mnuFile.Size = new System.Drawing.Size(68, 22);
            this.mnuFile.Text = "ファイル";
            // 
            // mnuFileDriverRead
            // 
            this.mnuFileDriverRead.Name = "mnuFileDriverRead";
            this.mnuFileDriverRead.Size = new System.Drawing.Size(172, 22);
            this.mnuFileDriverRead.Text = "選手データを開く";
            this.mnuFileDriverRead.Click += new System.EventHandler(this.mnuFileDriverRead_Click);
            // 
            // mnuFileDriverSave
            // 
            this.mnuFileDriverSave.Name = "mnuFileDriverSave";
            this.mnuFileDriverSave.Size = new System.Drawing.Size(172, 22);
            this.mnuFileDriverSave.Text = "選手データの保存";
            this.mnuFileDriverSave.Click += new System.EventHandler(this.mnuFileDriverSave_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(169, 6);
            // 
            // mnuFileTimeSave
            // 
            this.mnuFileTimeSave.Name = "mnuFileTimeSave";
            this.mnuFileTimeSave.Size = new System.Drawing.Size(172, 22);
            this.mnuFileTimeSave.Text = "計測データの保存";
            this.mnuFileTimeSave.Click += new System.EventHandler(this.mnuFileTimeSave_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(169, 6);
            // 
            // mnuFileExit
            // 
            this.mnuFileExit.Name = "mnuFileExit";
            this.mnuFileExit.Size = new System.Drawing.Size(172, 22);
            this.mnuFileExit.Text = "終了";
            this.mnuFileExit.Click += new System.EventHandler(this.mnuFileExit_Click);
            // 
            // mnuDataclear
            // 
            this.mnuDataclear.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuDataclearALL,
            this.mnuDataclearPC});
            this.mnuDataclear.Name = "mnuDataclear";
            this.mnuDataclear.Size = new System.Drawing.Size(92, 22);
            this.mnuDataclear.Text = "データクリア";
            // 
            // mnuDataclearALL
            // 
            this.mnuDataclearALL.Name = "mnuDataclearALL";
            this.mnuDataclearALL.Size = new System.Drawing.Size(208, 22);
            this.mnuDataclearALL.Text = "全データクリア";
            this.mnuDataclearALL.Click += new System.EventHandler(this.mnuDataclearALL_Click);
            // 
            // mnuDataclearPC
            // 
            this.mnuDataclearPC.Name = "mnuDataclearPC";
            this.mnuDataclearPC.Size = new System.Drawing.Size(208, 22);
            this.mnuDataclearPC.Text = "パソコン内データクリア";
            this.mnuDataclearPC.Click += new System.EventHandler(this.mnuDataclearPC_Click);
            // 
            // mnuCom
            // 
            this.mnuCom.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuComSetting});
            this.mnuCom.Name = "mnuCom";
            this.mnuCom.Size = new System.Drawing.Size(44, 22);
            this.mnuCom.Text = "通信";
            // 
            // mnuComSetting
            // 
            this.mnuComSetting.Name = "mnuComSetting";
            this.mnuComSetting.Size = new System.Drawing.Size(100, 22);
            this.mnuComSetting.Text = "設定";
            this.mnuComSetting.Click += new System.EventHandler(this.mnuComSetting_Click);
            // 
            // mnuHelp
            // 
            this.mnuHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuHelpVersion});
            this.mnuHelp.Name = "mnuHelp";
            this.mnuHelp.Size = new System.Drawing.Size(56, 22);
            this.mnuHelp.Text = "ヘルプ";
            // 
            // mnuHelpVersion
            // 
            this.mnuHelpVersion.Name = "mnuHelpVersion";
            this.mnuHelpVersion.Size = new System.Drawing.Size(136, 22);
            this.mnuHelpVersion.Text = "バージョン";
            this.mnuHelpVersion.Click += new System.EventHandler(this.mnuHelpVersion_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(373, 46);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(35, 12);
            this.label1.TabIndex = 4;
            this.label1.Text = "debug";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(373, 69);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(35, 12);
            this.label2.TabIndex = 1;
            this.label2.Text = "debug";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(792, 466);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.btnComStop);
            this.Controls.Add(this.btnComStart);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "Form1";
            this.Text = "光電管計測器";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.Form1_FormClosed);
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvTime)).EndInit();
            this.tabPage2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvDriver)).EndInit();
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion コンポーネント初期化


        #region コンポーネント
        private System.ComponentModel.IContainer components = null;

        public Form1()
        {
            InitializeComponent();
        }
        #endregion コンポーネント


		#region Formクローズ
        /// <summary>
        /// Formクローズ
        /// </summary>
		private void Form1_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
		{
			int iRet;
			// Any exception from MeasurementStop is swallowed, so a failure there never stops the
			// form from closing.
			Measurement clsMeasurement = new Measurement();
			try
			{
				//計測終了
				iRet = clsMeasurement.MeasurementStop();
			}
			catch
			{
			}
			finally
			{
			}
		}
		#endregion Formクローズ


		#region メニュー処理
        #region ファイル-選手データを開く(ファイルから読み込み
        /// <summary>
        /// ファイルー選手データを開く
        /// </summary>
        private void mnuFileDriverRead_Click(object sender, System.EventArgs e)
        {
            OpenFileDialog fd = new OpenFileDialog();
            // FilterIndex is 1-based, so 1 preselects the CSV filter.
            fd.Filter = "CSVファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*";
            fd.FilterIndex = 1;
            fd.Title = "開くファイルを選択してください";
            fd.RestoreDirectory = true;
            fd.CheckFileExists = true;
            fd.CheckPathExists = true;
            // ダイアログを表示する
            if (fd.ShowDialog() == DialogResult.OK)
            {
                // The copy step is called only after DriverFile_Read returns, so it works on
                // dgvDriver as just loaded; nothing runs if the dialog is cancelled.
                Register clsRegister = new Register();
                clsRegister.DriverFile_Read(fd.FileName, dgvDriver);
                clsRegister.DriverDataCopy(dgvTime, dgvDriver);
            }
        }
        #endregion ファイル-選手データを開く(ファイルから読み込み

        #region ファイル-選手データ保存(ファイル保存)
        /// <summary>
        /// ファイルー選手データ保存
        /// </summary>
        private void mnuFileDriverSave_Click(object sender, System.EventArgs e)
        {
            // Shares GridFile_Save with the time save; only the grid passed in differs.
            GridFile_Save(dgvDriver);
        }

        /// <summary>
        /// 保存先のファイルを選んでグリッドを保存
        /// </summary>
        private void GridFile_Save(DataGridView dgv)
        {
            SaveFileDialog fd = new SaveFileDialog();
            fd.Filter = "CSVファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*";
            fd.FilterIndex = 1;
            fd.Title = "保存先のファイルを選択してください";
            fd.RestoreDirectory = true;
            // OverwritePrompt makes the dialog ask before replacing an existing file.
            fd.OverwritePrompt = true;
            fd.CheckPathExists = true;
            //	ダイアログを表示
            if (fd.ShowDialog() == DialogResult.OK)
            {
                Register clsRegister = new Register();
                // DriverFile_Save is used for whichever grid was passed, so the entrant grid and
                // the time grid go through the same save routine.
                clsRegister.DriverFile_Save(fd.FileName, dgv);
            }
        }
        #endregion ファイル-選手データ保存(ファイル保存)

        #region ファイル-計測データ保存(ファイル保存)
        /// <summary>
        /// ファイルー計測データ保存
        /// </summary>
        private void mnuFileTimeSave_Click(object sender, System.EventArgs e)
        {
            // Same save path as the entrant data, but with the time grid.
            GridFile_Save(dgvTime);
        }
        #endregion ファイル-計測データ保存(ファイル保存)

        #region ファイル-終了
        /// <summary>
        /// ファイルー終了
        /// </summary>
        private void mnuFileExit_Click(object sender, System.EventArgs e)
        {
            // Ends the message loop for the whole application, not just this form.
            Application.Exit();
        }
        #endregion ファイル-終了

        #region データクリア-全データクリア
        /// <summary>
        /// データクリアー全データクリア
        /// </summary>
        private void mnuDataclearALL_Click(object sender, System.EventArgs e)
        {
            Measurement clsMeasurement = new Measurement();
            // Measurement data is cleared before the grids, and both grids lose all their rows,
            // including the entrant rows loaded from file.
            clsMeasurement.MeasurementClear();
            dgvTime.Rows.Clear();
            dgvDriver.Rows.Clear();
        }
        #endregion データクリア-全データクリア

        #region データクリア-パソコン内データクリア
        /// <summary>
        /// データクリアーパソコン内データクリア
        /// </summary>
        private void mnuDataclearPC_Click(object sender, System.EventArgs e)
        {
            Measurement clsMeasurement = new Measurement();
            // Unlike the full clear, dgvDriver is untouched here.
            clsMeasurement.MeasurementClear();
            // The entrant rows stay; only the times shown go.
            foreach (DataGridViewRow row in dgvTime.Rows)
            {
                // Only the time column is emptied; the intermediate time, best time and status
                // cells keep their values.
                row.Cells["ColumnTime_Time"].Value = null;
            }
        }
        #endregion データクリア-パソコン内データクリア

        #region 通信-設定
        /// <summary>
        /// 通信-設定
        /// </summary>
        private void mnuComSetting_Click(object sender, System.EventArgs e)
        {
            // The dialog is built in code, and the using block disposes it and the controls added
            // to it when it closes.
            using (Form dlg = new Form())
            {
                ComboBox cmbPort = new ComboBox();
                // GetPortNames lists only the ports present now; the combo box keeps its default
                // editable style, so a name that is not in the list can still be typed.
                cmbPort.Items.AddRange(SerialPort.GetPortNames());
                // A saved name that is no longer present still shows as the box text.
                cmbPort.Text = Properties.Settings.Default.PortName;
                cmbPort.SetBounds(15, 15, 170, 20);
                Button btnOK = new Button();
                btnOK.Text = "OK";
                btnOK.DialogResult = DialogResult.OK;
                btnOK.SetBounds(15, 50, 80, 25);
                Button btnCancel = new Button();
                btnCancel.Text = "キャンセル";
                btnCancel.DialogResult = DialogResult.Cancel;
                btnCancel.SetBounds(105, 50, 80, 25);
                dlg.Text = "通信設定";
                dlg.FormBorderStyle = FormBorderStyle.FixedDialog;
                dlg.StartPosition = FormStartPosition.CenterParent;
                dlg.ClientSize = new Size(200, 90);
                dlg.AcceptButton = btnOK;
                dlg.CancelButton = btnCancel;
                dlg.Controls.AddRange(new Control[] { cmbPort, btnOK, btnCancel });
                // The port chosen is opened from the next 通信開始 on.
                if (dlg.ShowDialog(this) == DialogResult.OK)
                {
                    // Only OK stores the name; Save persists this user-scoped setting, whose
                    // default is COM2.
                    Properties.Settings.Default.PortName = cmbPort.Text;
                    Properties.Settings.Default.Save();
                }
            }
        }
        #endregion 通信-設定

        #region ヘルプ-バージョン
        /// <summary>
        /// ヘルプ-バージョン
        /// </summary>
        private void mnuHelpVersion_Click(object sender, System.EventArgs e)
        {
            // Name and version come from the assembly, and the menu item's own text is reused as
            // the box title.
            MessageBox.Show(Application.ProductName + "\nVersion " + Application.ProductVersion, mnuHelpVersion.Text);
        }
        #endregion ヘルプ-バージョン
		#endregion メニュー処理


        #region 通信開始ボタン押下
        /// <summary>
        /// 通信開始ボタン押下
        /// </summary>
        private void btnComStart_Click(object sender, System.EventArgs e)
        {
            int iRet;
            Measurement clsMeasurement = new Measurement();
            try
            {
                //ボタン設定
                btnComStart.Enabled = false;
                // The buttons are swapped before measurement starts, so the start button is
                // already disabled while the start is in progress.
                btnComStop.Enabled = true;
                //計測開始
                iRet = clsMeasurement.MeasurementStart();
                //表示ループスタート
                iRet = DisplayStart();
            }
            catch
            {
                //ボタン設定
                btnComStart.Enabled = true;
                // Puts the buttons back to the stopped state so the user can try again.
                btnComStop.Enabled = false;

            }
            finally
            {
            }
        }
        #endregion 通信開始ボタン押下

        #region 通信停止ボタン押下
        /// <summary>
        /// 通信停止ボタン押下処理
        /// </summary>
        private void btnComStop_Click(object sender, System.EventArgs e)
        {
            int iRet;
            Measurement clsMeasurement = new Measurement();
            try
            {
                //ボタン設定
                btnComStart.Enabled = true;
                // The buttons flip to the stopped state first and are flipped back in the catch if
                // stopping throws.
                btnComStop.Enabled = false;
                //計測終了
                iRet = clsMeasurement.MeasurementStop();
                //表示ループ終了
                iRet = DisplayStop();
            }
            catch
            {
                //ボタン設定
                btnComStart.Enabled = false;
                btnComStop.Enabled = true;
            }
            finally
            {
            }
        }
        #endregion 通信停止ボタン押下


        #region  ゼッケン番号のチェック　選手データ
        /// <summary>
        /// ゼッケン番号 数値以外は入力させない
        /// </summary>
        private void dgvDriver_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            // The grid reuses one editing text box across cells. The key filter is removed first
            // and re-added only for the car number column, so it is attached at most once. Without
            // the removal it would stay attached when a different column is edited later.
            if (e.Control is DataGridViewTextBoxEditingControl)
            {
                DataGridView dgv = (DataGridView)sender;
                DataGridViewTextBoxEditingControl tb =
                    (DataGridViewTextBoxEditingControl)e.Control;
                //一旦イベントハンドラを削除する
                tb.KeyPress -= new KeyPressEventHandler(dgvTextBox_KeyPress);
                if (dgv.CurrentCell.OwningColumn.Name == "ColumnDr_CarNo")
                {
                    tb.KeyPress += new KeyPressEventHandler(dgvTextBox_KeyPress);
                }
            }
        }
        #endregion ゼッケン番号のチェック　選手データ

        #region  ゼッケン番号のチェック　タイムデータ
        /// <summary>
        /// ゼッケン番号 数値以外は入力させない
        /// </summary>
        private void dgvTime_EditingControlShowing(object sender, DataGridViewEditingControlShowingEventArgs e)
        {
            if (e.Control is DataGridViewTextBoxEditingControl)
            {
                DataGridView dgv = (DataGridView)sender;
                DataGridViewTextBoxEditingControl tb =
                    (DataGridViewTextBoxEditingControl)e.Control;
                //一旦イベントハンドラを削除する
                tb.KeyPress -= new KeyPressEventHandler(dgvTextBox_KeyPress);
                // Mirrors the entrant-grid handler, but keys on ColumnTime_CarNo.
                if (dgv.CurrentCell.OwningColumn.Name == "ColumnTime_CarNo")
                {
                    tb.KeyPress += new KeyPressEventHandler(dgvTextBox_KeyPress);
                }
            }
        }
        #endregion ゼッケン番号のチェック　タイムデータ

        #region  0から9までの数字の入力だけにする
        /// <summary>
        /// 0から9まで以外の入力をキャンセルする
        /// </summary>
        private void dgvTextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Every non-digit but Backspace is rejected. Pasted text is not filtered.
            if (!(('0' <= e.KeyChar && e.KeyChar <= '9') || e.KeyChar == '\b'))
            {
                // Marking the key handled stops the character from reaching the cell text.
                e.Handled = true;
            }
        }
        #endregion 0から9までの数字の入力だけにする

        #region 表示ループ開始
        /// <summary>
        /// 表示ループ開始
        /// </summary>
        private int DisplayStart()
        {
            // Always returns 0; failures are swallowed rather than reported.
            int iRet = 0;
            try
            {
                //表示管理用タイマー起動
                tmrDisplay = new System.Windows.Forms.Timer();
                tmrDisplay.Tick += new EventHandler(DisplayProcess);
                tmrDisplay.Interval = c_PROCESS_INTERVAL;
                tmrDisplay.Start();
            }
            catch
            {
            }
            finally
            {
            }
            return iRet;

        }
        #endregion 表示ループ開始

        #region 表示ループ終了
        /// <summary>
        /// 表示ループ終了
        /// </summary>
        private int DisplayStop()
        {
            int iRet = 0;
            try
            {
                // If called before any start, tmrDisplay is null, and the exception is caught, so
                // the method still returns 0.
                tmrDisplay.Stop();
                tmrDisplay = null;
            }
            catch
            {
            }
            finally
            {
            }
            return iRet;
        }
        #endregion 表示ループ終了

        #region 表示ループ
        /// <summary>
        /// 表示ループ
        /// </summary>
        private void DisplayProcess(object myObject, EventArgs myEventArgs)
        {
            int iRet = 0;
            // Everything in one tick runs inside a single try, so the first exception ends that
            // tick's update for all remaining units and rows; the next tick starts over.
            Measurement clsMeasurement = new Measurement();
            int iPassNumber = 0;
            try
            {
                //単位系個数を取得
                int iNumberUnit = clsMeasurement.GetUnitNumber();

                // A negative unit count skips the tick; a count of zero simply runs no loop.
                if (iNumberUnit < 0)
                {
                    return;
                }
                for (int iUnitLoop = 0; iUnitLoop < iNumberUnit; iUnitLoop++)
                {
                    //ID型を取り出す
                    e_UNIT_TYPE eID_Type = clsMeasurement.GetUnitType(iUnitLoop);

                    // START units only have their pass count read; only GOAL units update the
                    // grid.
                    if (eID_Type == e_UNIT_TYPE.START)
                    {
                        //スタートフォトセルブロック
                        iPassNumber = clsMeasurement.GetPassNumber(iUnitLoop);

                    }
                    else if (eID_Type == e_UNIT_TYPE.GOAL)
                    {
                        //表示
                        int iColumns = dgvTime.Columns.Count;
                        int iRows = dgvTime.Rows.Count;
                        for (int ic = 0; ic < iColumns; ic++)
                        {
                            if (dgvTime.Columns[ic].Name == "ColumnTime_Time")
                            {
                                // The measurement side counts entrants in their No. order, which
                                // the row index loses once a column header click sorts the grid,
                                // so each row's entrant index is taken from its No. cell.
                                for (int ir = 0; ir < iRows; ir++)
                                {
                                    // Example: a row whose No. cell holds 3 maps to entrant index
                                    // 2, wherever the row sits after sorting. A null No. converts
                                    // to 0 and gives index -1, while text that is not a number
                                    // throws and ends the tick.
                                    int iEntrant = Convert.ToInt32(dgvTime["ColumnTime_No", ir].Value) - 1;
                                    //計測状態取得
                                    e_MESURE_STATUS eStatus = clsMeasurement.GetMesureStatus(iUnitLoop, iEntrant);
                                    e_DISP_STATUS eDispflt = clsMeasurement.GetDispStatus(iUnitLoop, iEntrant);
                                    // A finished time is written once and then flagged DISP_COMP,
                                    // so later ticks skip that entrant and the cell keeps the
                                    // final value.
                                    if (eStatus != e_MESURE_STATUS.UNMESURE && eDispflt == e_DISP_STATUS.UNDISP)
                                    {
                                        //計測完了
                                        string strTime = clsMeasurement.GetTime(iUnitLoop, iEntrant);
                                        dgvTime[ic, ir].Value = strTime;
                                        //表示済みフラグ設定
                                        iRet = clsMeasurement.SetDispStatus(iUnitLoop, iEntrant, e_DISP_STATUS.DISP_COMP);
                                    }
                                    // While still unmeasured and undisplayed, the current time is
                                    // rewritten on every tick; the two conditions can never both
                                    // hold for the same status.
                                    if (eStatus == e_MESURE_STATUS.UNMESURE && eDispflt == e_DISP_STATUS.UNDISP)
                                    {
                                        //計測中
                                        string strTime = clsMeasurement.GetTime(iUnitLoop, iEntrant);
                                        dgvTime[ic, ir].Value = strTime;
                                    }
                                }
                                break;
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }
        #endregion 表示ループ



        /// <summary>
        /// Writes the two strings into the debug labels, swallows any exception, and always returns
        /// 0.
        /// </summary>
        public int debug_display(string para1, string para2)
        {
            int iRet = 0;

            try
            {
                label1.Text = para1;
                label2.Text = para2;

            }
            catch
            {
            }
            finally
            {
            }
            return iRet;
        }
    }
}
