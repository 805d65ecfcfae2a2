namespace AirStar_ISOXML_Konverter {

  partial class Main {

    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing) {
      if (disposing && (components != null)) {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent() {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Main));
      this.cmdDoConvert = new System.Windows.Forms.Button();
      this.cmdClose = new System.Windows.Forms.Button();
      this.tabDirection = new System.Windows.Forms.TabControl();
      this.tabAirStar2IsoXml = new System.Windows.Forms.TabPage();
      this.grpA2ISource = new System.Windows.Forms.GroupBox();
      this.cmdA2ISourceBrowse = new System.Windows.Forms.Button();
      this.txtA2ISource = new System.Windows.Forms.TextBox();
      this.lblA2ISourceStatus = new System.Windows.Forms.Label();
      this.grpA2ITarget = new System.Windows.Forms.GroupBox();
      this.lblA2ITargetStatus = new System.Windows.Forms.Label();
      this.cmdA2ITargetBrowse = new System.Windows.Forms.Button();
      this.txtA2ITarget = new System.Windows.Forms.TextBox();
      this.grpA2IOptions = new System.Windows.Forms.GroupBox();
      this.chkA2ILogData = new System.Windows.Forms.CheckBox();
      this.chkA2IGuidancePatterns = new System.Windows.Forms.CheckBox();
      this.chkA2IBoundaries = new System.Windows.Forms.CheckBox();
      this.tabIsoXml2AirStar = new System.Windows.Forms.TabPage();
      this.grpI2AOptions = new System.Windows.Forms.GroupBox();
      this.optI2AFormatDefault = new System.Windows.Forms.RadioButton();
      this.optI2AFormatS3 = new System.Windows.Forms.RadioButton();
      this.grpI2ATarget = new System.Windows.Forms.GroupBox();
      this.cmdI2ATargetBrowse = new System.Windows.Forms.Button();
      this.txtI2ATarget = new System.Windows.Forms.TextBox();
      this.lblI2ATargetInfo = new System.Windows.Forms.Label();
      this.grpI2ASource = new System.Windows.Forms.GroupBox();
      this.cmdI2ASourceBrowse = new System.Windows.Forms.Button();
      this.txtI2ASource = new System.Windows.Forms.TextBox();
      this.lblI2ASourceInfo = new System.Windows.Forms.Label();
      this.tabInfo = new System.Windows.Forms.TabPage();
      this.picInfFlagUK = new System.Windows.Forms.PictureBox();
      this.picInfFlagDE = new System.Windows.Forms.PictureBox();
      this.lblInfUILanguage = new System.Windows.Forms.Label();
      this.lnkInfDisclaimer = new System.Windows.Forms.LinkLabel();
      this.lnkInfCES = new System.Windows.Forms.LinkLabel();
      this.lnkInfUpdates = new System.Windows.Forms.LinkLabel();
      this.lnkInfUUID = new System.Windows.Forms.LinkLabel();
      this.lblUUID = new System.Windows.Forms.Label();
      this.lblInfNovel = new System.Windows.Forms.Label();
      this.timer = new System.Windows.Forms.Timer(this.components);
      this.saveFileDialog = new System.Windows.Forms.SaveFileDialog();
      this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
      this.toolTip = new System.Windows.Forms.ToolTip(this.components);
      this.tabDirection.SuspendLayout();
      this.tabAirStar2IsoXml.SuspendLayout();
      this.grpA2ISource.SuspendLayout();
      this.grpA2ITarget.SuspendLayout();
      this.grpA2IOptions.SuspendLayout();
      this.tabIsoXml2AirStar.SuspendLayout();
      this.grpI2AOptions.SuspendLayout();
      this.grpI2ATarget.SuspendLayout();
      this.grpI2ASource.SuspendLayout();
      this.tabInfo.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.picInfFlagUK)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.picInfFlagDE)).BeginInit();
      this.SuspendLayout();
      //
      // cmdDoConvert
      //
      resources.ApplyResources(this.cmdDoConvert, "cmdDoConvert");
      this.cmdDoConvert.Name = "cmdDoConvert";
      this.toolTip.SetToolTip(this.cmdDoConvert, resources.GetString("cmdDoConvert.ToolTip"));
      this.cmdDoConvert.UseVisualStyleBackColor = true;
      this.cmdDoConvert.Click += new System.EventHandler(this.cmdDoConvert_Click);
      //
      // cmdClose
      //
      resources.ApplyResources(this.cmdClose, "cmdClose");
      this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cmdClose.Name = "cmdClose";
      this.toolTip.SetToolTip(this.cmdClose, resources.GetString("cmdClose.ToolTip"));
      this.cmdClose.UseVisualStyleBackColor = true;
      this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
      //
      // tabDirection
      //
      resources.ApplyResources(this.tabDirection, "tabDirection");
      this.tabDirection.Controls.Add(this.tabAirStar2IsoXml);
      this.tabDirection.Controls.Add(this.tabIsoXml2AirStar);
      this.tabDirection.Controls.Add(this.tabInfo);
      this.tabDirection.Name = "tabDirection";
      this.tabDirection.SelectedIndex = 0;
      this.toolTip.SetToolTip(this.tabDirection, resources.GetString("tabDirection.ToolTip"));
      //
      // tabAirStar2IsoXml
      //
      resources.ApplyResources(this.tabAirStar2IsoXml, "tabAirStar2IsoXml");
      this.tabAirStar2IsoXml.Controls.Add(this.grpA2ISource);
      this.tabAirStar2IsoXml.Controls.Add(this.grpA2ITarget);
      this.tabAirStar2IsoXml.Controls.Add(this.grpA2IOptions);
      this.tabAirStar2IsoXml.Name = "tabAirStar2IsoXml";
      this.tabAirStar2IsoXml.Tag = "{AIRSTAR2ISOXML}";
      this.toolTip.SetToolTip(this.tabAirStar2IsoXml, resources.GetString("tabAirStar2IsoXml.ToolTip"));
      this.tabAirStar2IsoXml.UseVisualStyleBackColor = true;
      //
      // grpA2ISource
      //
      resources.ApplyResources(this.grpA2ISource, "grpA2ISource");
      this.grpA2ISource.Controls.Add(this.cmdA2ISourceBrowse);
      this.grpA2ISource.Controls.Add(this.txtA2ISource);
      this.grpA2ISource.Controls.Add(this.lblA2ISourceStatus);
      this.grpA2ISource.Name = "grpA2ISource";
      this.grpA2ISource.TabStop = false;
      this.toolTip.SetToolTip(this.grpA2ISource, resources.GetString("grpA2ISource.ToolTip"));
      //
      // cmdA2ISourceBrowse
      //
      resources.ApplyResources(this.cmdA2ISourceBrowse, "cmdA2ISourceBrowse");
      this.cmdA2ISourceBrowse.Name = "cmdA2ISourceBrowse";
      this.toolTip.SetToolTip(this.cmdA2ISourceBrowse, resources.GetString("cmdA2ISourceBrowse.ToolTip"));
      this.cmdA2ISourceBrowse.UseVisualStyleBackColor = true;
      this.cmdA2ISourceBrowse.Click += new System.EventHandler(this.cmdA2ISourceBrowse_Click);
      //
      // txtA2ISource
      //
      resources.ApplyResources(this.txtA2ISource, "txtA2ISource");
      this.txtA2ISource.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
      this.txtA2ISource.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem;
      this.txtA2ISource.Name = "txtA2ISource";
      this.txtA2ISource.Tag = "{}";
      this.toolTip.SetToolTip(this.txtA2ISource, resources.GetString("txtA2ISource.ToolTip"));
      this.txtA2ISource.TextChanged += new System.EventHandler(this.txtA2ISource_TextChanged);
      //
      // lblA2ISourceStatus
      //
      resources.ApplyResources(this.lblA2ISourceStatus, "lblA2ISourceStatus");
      this.lblA2ISourceStatus.Name = "lblA2ISourceStatus";
      this.toolTip.SetToolTip(this.lblA2ISourceStatus, resources.GetString("lblA2ISourceStatus.ToolTip"));
      //
      // grpA2ITarget
      //
      resources.ApplyResources(this.grpA2ITarget, "grpA2ITarget");
      this.grpA2ITarget.Controls.Add(this.lblA2ITargetStatus);
      this.grpA2ITarget.Controls.Add(this.cmdA2ITargetBrowse);
      this.grpA2ITarget.Controls.Add(this.txtA2ITarget);
      this.grpA2ITarget.Name = "grpA2ITarget";
      this.grpA2ITarget.TabStop = false;
      this.toolTip.SetToolTip(this.grpA2ITarget, resources.GetString("grpA2ITarget.ToolTip"));
      //
      // lblA2ITargetStatus
      //
      resources.ApplyResources(this.lblA2ITargetStatus, "lblA2ITargetStatus");
      this.lblA2ITargetStatus.Name = "lblA2ITargetStatus";
      this.toolTip.SetToolTip(this.lblA2ITargetStatus, resources.GetString("lblA2ITargetStatus.ToolTip"));
      //
      // cmdA2ITargetBrowse
      //
      resources.ApplyResources(this.cmdA2ITargetBrowse, "cmdA2ITargetBrowse");
      this.cmdA2ITargetBrowse.Name = "cmdA2ITargetBrowse";
      this.toolTip.SetToolTip(this.cmdA2ITargetBrowse, resources.GetString("cmdA2ITargetBrowse.ToolTip"));
      this.cmdA2ITargetBrowse.UseVisualStyleBackColor = true;
      this.cmdA2ITargetBrowse.Click += new System.EventHandler(this.cmdA2ITargetBrowse_Click);
      //
      // txtA2ITarget
      //
      resources.ApplyResources(this.txtA2ITarget, "txtA2ITarget");
      this.txtA2ITarget.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
      this.txtA2ITarget.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem;
      this.txtA2ITarget.Name = "txtA2ITarget";
      this.txtA2ITarget.Tag = "{}";
      this.toolTip.SetToolTip(this.txtA2ITarget, resources.GetString("txtA2ITarget.ToolTip"));
      this.txtA2ITarget.TextChanged += new System.EventHandler(this.txtA2ITarget_TextChanged);
      //
      // grpA2IOptions
      //
      resources.ApplyResources(this.grpA2IOptions, "grpA2IOptions");
      this.grpA2IOptions.Controls.Add(this.chkA2ILogData);
      this.grpA2IOptions.Controls.Add(this.chkA2IGuidancePatterns);
      this.grpA2IOptions.Controls.Add(this.chkA2IBoundaries);
      this.grpA2IOptions.Name = "grpA2IOptions";
      this.grpA2IOptions.TabStop = false;
      this.toolTip.SetToolTip(this.grpA2IOptions, resources.GetString("grpA2IOptions.ToolTip"));
      //
      // chkA2ILogData
      //
      resources.ApplyResources(this.chkA2ILogData, "chkA2ILogData");
      this.chkA2ILogData.Name = "chkA2ILogData";
      this.toolTip.SetToolTip(this.chkA2ILogData, resources.GetString("chkA2ILogData.ToolTip"));
      this.chkA2ILogData.UseVisualStyleBackColor = true;
      //
      // chkA2IGuidancePatterns
      //
      resources.ApplyResources(this.chkA2IGuidancePatterns, "chkA2IGuidancePatterns");
      this.chkA2IGuidancePatterns.Name = "chkA2IGuidancePatterns";
      this.toolTip.SetToolTip(this.chkA2IGuidancePatterns, resources.GetString("chkA2IGuidancePatterns.ToolTip"));
      this.chkA2IGuidancePatterns.UseVisualStyleBackColor = true;
      //
      // chkA2IBoundaries
      //
      resources.ApplyResources(this.chkA2IBoundaries, "chkA2IBoundaries");
      this.chkA2IBoundaries.Name = "chkA2IBoundaries";
      this.toolTip.SetToolTip(this.chkA2IBoundaries, resources.GetString("chkA2IBoundaries.ToolTip"));
      this.chkA2IBoundaries.UseVisualStyleBackColor = true;
      //
      // tabIsoXml2AirStar
      //
      resources.ApplyResources(this.tabIsoXml2AirStar, "tabIsoXml2AirStar");
      this.tabIsoXml2AirStar.Controls.Add(this.grpI2AOptions);
      this.tabIsoXml2AirStar.Controls.Add(this.grpI2ATarget);
      this.tabIsoXml2AirStar.Controls.Add(this.grpI2ASource);
      this.tabIsoXml2AirStar.Name = "tabIsoXml2AirStar";
      this.tabIsoXml2AirStar.Tag = "{ISOXML2AIRSTAR}";
      this.toolTip.SetToolTip(this.tabIsoXml2AirStar, resources.GetString("tabIsoXml2AirStar.ToolTip"));
      this.tabIsoXml2AirStar.UseVisualStyleBackColor = true;
      //
      // grpI2AOptions
      //
      resources.ApplyResources(this.grpI2AOptions, "grpI2AOptions");
      this.grpI2AOptions.Controls.Add(this.optI2AFormatDefault);
      this.grpI2AOptions.Controls.Add(this.optI2AFormatS3);
      this.grpI2AOptions.Name = "grpI2AOptions";
      this.grpI2AOptions.TabStop = false;
      this.toolTip.SetToolTip(this.grpI2AOptions, resources.GetString("grpI2AOptions.ToolTip"));
      //
      // optI2AFormatDefault
      //
      resources.ApplyResources(this.optI2AFormatDefault, "optI2AFormatDefault");
      this.optI2AFormatDefault.Name = "optI2AFormatDefault";
      this.optI2AFormatDefault.TabStop = true;
      this.toolTip.SetToolTip(this.optI2AFormatDefault, resources.GetString("optI2AFormatDefault.ToolTip"));
      this.optI2AFormatDefault.UseVisualStyleBackColor = true;
      //
      // optI2AFormatS3
      //
      resources.ApplyResources(this.optI2AFormatS3, "optI2AFormatS3");
      this.optI2AFormatS3.Name = "optI2AFormatS3";
      this.optI2AFormatS3.TabStop = true;
      this.toolTip.SetToolTip(this.optI2AFormatS3, resources.GetString("optI2AFormatS3.ToolTip"));
      this.optI2AFormatS3.UseVisualStyleBackColor = true;
      //
      // grpI2ATarget
      //
      resources.ApplyResources(this.grpI2ATarget, "grpI2ATarget");
      this.grpI2ATarget.Controls.Add(this.cmdI2ATargetBrowse);
      this.grpI2ATarget.Controls.Add(this.txtI2ATarget);
      this.grpI2ATarget.Controls.Add(this.lblI2ATargetInfo);
      this.grpI2ATarget.Name = "grpI2ATarget";
      this.grpI2ATarget.TabStop = false;
      this.toolTip.SetToolTip(this.grpI2ATarget, resources.GetString("grpI2ATarget.ToolTip"));
      //
      // cmdI2ATargetBrowse
      //
      resources.ApplyResources(this.cmdI2ATargetBrowse, "cmdI2ATargetBrowse");
      this.cmdI2ATargetBrowse.Name = "cmdI2ATargetBrowse";
      this.toolTip.SetToolTip(this.cmdI2ATargetBrowse, resources.GetString("cmdI2ATargetBrowse.ToolTip"));
      this.cmdI2ATargetBrowse.UseVisualStyleBackColor = true;
      this.cmdI2ATargetBrowse.Click += new System.EventHandler(this.cmdI2ATargetBrowse_Click);
      //
      // txtI2ATarget
      //
      resources.ApplyResources(this.txtI2ATarget, "txtI2ATarget");
      this.txtI2ATarget.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
      this.txtI2ATarget.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories;
      this.txtI2ATarget.Name = "txtI2ATarget";
      this.txtI2ATarget.Tag = "{}";
      this.toolTip.SetToolTip(this.txtI2ATarget, resources.GetString("txtI2ATarget.ToolTip"));
      this.txtI2ATarget.TextChanged += new System.EventHandler(this.txtI2ATarget_TextChanged);
      //
      // lblI2ATargetInfo
      //
      resources.ApplyResources(this.lblI2ATargetInfo, "lblI2ATargetInfo");
      this.lblI2ATargetInfo.Name = "lblI2ATargetInfo";
      this.toolTip.SetToolTip(this.lblI2ATargetInfo, resources.GetString("lblI2ATargetInfo.ToolTip"));
      //
      // grpI2ASource
      //
      resources.ApplyResources(this.grpI2ASource, "grpI2ASource");
      this.grpI2ASource.Controls.Add(this.cmdI2ASourceBrowse);
      this.grpI2ASource.Controls.Add(this.txtI2ASource);
      this.grpI2ASource.Controls.Add(this.lblI2ASourceInfo);
      this.grpI2ASource.Name = "grpI2ASource";
      this.grpI2ASource.TabStop = false;
      this.toolTip.SetToolTip(this.grpI2ASource, resources.GetString("grpI2ASource.ToolTip"));
      //
      // cmdI2ASourceBrowse
      //
      resources.ApplyResources(this.cmdI2ASourceBrowse, "cmdI2ASourceBrowse");
      this.cmdI2ASourceBrowse.Name = "cmdI2ASourceBrowse";
      this.toolTip.SetToolTip(this.cmdI2ASourceBrowse, resources.GetString("cmdI2ASourceBrowse.ToolTip"));
      this.cmdI2ASourceBrowse.UseVisualStyleBackColor = true;
      this.cmdI2ASourceBrowse.Click += new System.EventHandler(this.cmdI2ASourceBrowse_Click);
      //
      // txtI2ASource
      //
      resources.ApplyResources(this.txtI2ASource, "txtI2ASource");
      this.txtI2ASource.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
      this.txtI2ASource.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem;
      this.txtI2ASource.Name = "txtI2ASource";
      this.txtI2ASource.Tag = "{}";
      this.toolTip.SetToolTip(this.txtI2ASource, resources.GetString("txtI2ASource.ToolTip"));
      this.txtI2ASource.TextChanged += new System.EventHandler(this.txtI2ASource_TextChanged);
      //
      // lblI2ASourceInfo
      //
      resources.ApplyResources(this.lblI2ASourceInfo, "lblI2ASourceInfo");
      this.lblI2ASourceInfo.Name = "lblI2ASourceInfo";
      this.toolTip.SetToolTip(this.lblI2ASourceInfo, resources.GetString("lblI2ASourceInfo.ToolTip"));
      //
      // tabInfo
      //
      resources.ApplyResources(this.tabInfo, "tabInfo");
      this.tabInfo.Controls.Add(this.picInfFlagUK);
      this.tabInfo.Controls.Add(this.picInfFlagDE);
      this.tabInfo.Controls.Add(this.lblInfUILanguage);
      this.tabInfo.Controls.Add(this.lnkInfDisclaimer);
      this.tabInfo.Controls.Add(this.lnkInfCES);
      this.tabInfo.Controls.Add(this.lnkInfUpdates);
      this.tabInfo.Controls.Add(this.lnkInfUUID);
      this.tabInfo.Controls.Add(this.lblUUID);
      this.tabInfo.Controls.Add(this.lblInfNovel);
      this.tabInfo.Name = "tabInfo";
      this.tabInfo.Tag = "{INFO}";
      this.toolTip.SetToolTip(this.tabInfo, resources.GetString("tabInfo.ToolTip"));
      this.tabInfo.UseVisualStyleBackColor = true;
      //
      // picInfFlagUK
      //
      resources.ApplyResources(this.picInfFlagUK, "picInfFlagUK");
      this.picInfFlagUK.Cursor = System.Windows.Forms.Cursors.Hand;
      this.picInfFlagUK.Image = global::AirStar_ISOXML_Konverter.Properties.Resources.FLAG_UK;
      this.picInfFlagUK.Name = "picInfFlagUK";
      this.picInfFlagUK.TabStop = false;
      this.picInfFlagUK.Tag = "en";
      this.toolTip.SetToolTip(this.picInfFlagUK, resources.GetString("picInfFlagUK.ToolTip"));
      this.picInfFlagUK.Click += new System.EventHandler(this.picInfFlagUK_Click);
      //
      // picInfFlagDE
      //
      resources.ApplyResources(this.picInfFlagDE, "picInfFlagDE");
      this.picInfFlagDE.Cursor = System.Windows.Forms.Cursors.Hand;
      this.picInfFlagDE.Image = global::AirStar_ISOXML_Konverter.Properties.Resources.FLAG_GERMANY;
      this.picInfFlagDE.Name = "picInfFlagDE";
      this.picInfFlagDE.TabStop = false;
      this.picInfFlagDE.Tag = "de";
      this.toolTip.SetToolTip(this.picInfFlagDE, resources.GetString("picInfFlagDE.ToolTip"));
      this.picInfFlagDE.Click += new System.EventHandler(this.picInfFlagDE_Click);
      //
      // lblInfUILanguage
      //
      resources.ApplyResources(this.lblInfUILanguage, "lblInfUILanguage");
      this.lblInfUILanguage.Name = "lblInfUILanguage";
      this.toolTip.SetToolTip(this.lblInfUILanguage, resources.GetString("lblInfUILanguage.ToolTip"));
      //
      // lnkInfDisclaimer
      //
      resources.ApplyResources(this.lnkInfDisclaimer, "lnkInfDisclaimer");
      this.lnkInfDisclaimer.Name = "lnkInfDisclaimer";
      this.lnkInfDisclaimer.TabStop = true;
      this.toolTip.SetToolTip(this.lnkInfDisclaimer, resources.GetString("lnkInfDisclaimer.ToolTip"));
      this.lnkInfDisclaimer.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkInfDisclaimer_LinkClicked);
      //
      // lnkInfCES
      //
      resources.ApplyResources(this.lnkInfCES, "lnkInfCES");
      this.lnkInfCES.Name = "lnkInfCES";
      this.lnkInfCES.TabStop = true;
      this.toolTip.SetToolTip(this.lnkInfCES, resources.GetString("lnkInfCES.ToolTip"));
      this.lnkInfCES.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkInfCES_LinkClicked);
      //
      // lnkInfUpdates
      //
      resources.ApplyResources(this.lnkInfUpdates, "lnkInfUpdates");
      this.lnkInfUpdates.Name = "lnkInfUpdates";
      this.lnkInfUpdates.TabStop = true;
      this.toolTip.SetToolTip(this.lnkInfUpdates, resources.GetString("lnkInfUpdates.ToolTip"));
      this.lnkInfUpdates.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkInfUpdates_LinkClicked);
      //
      // lnkInfUUID
      //
      resources.ApplyResources(this.lnkInfUUID, "lnkInfUUID");
      this.lnkInfUUID.Name = "lnkInfUUID";
      this.lnkInfUUID.TabStop = true;
      this.toolTip.SetToolTip(this.lnkInfUUID, resources.GetString("lnkInfUUID.ToolTip"));
      this.lnkInfUUID.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkInfUUID_LinkClicked);
      //
      // lblUUID
      //
      resources.ApplyResources(this.lblUUID, "lblUUID");
      this.lblUUID.Name = "lblUUID";
      this.toolTip.SetToolTip(this.lblUUID, resources.GetString("lblUUID.ToolTip"));
      this.lblUUID.DoubleClick += new System.EventHandler(this.lblUUID_DoubleClick);
      //
      // lblInfNovel
      //
      resources.ApplyResources(this.lblInfNovel, "lblInfNovel");
      this.lblInfNovel.Name = "lblInfNovel";
      this.toolTip.SetToolTip(this.lblInfNovel, resources.GetString("lblInfNovel.ToolTip"));
      //
      // timer
      //
      this.timer.Enabled = true;
      this.timer.Interval = 750;
      this.timer.Tick += new System.EventHandler(this.timer_Tick);
      //
      // saveFileDialog
      //
      resources.ApplyResources(this.saveFileDialog, "saveFileDialog");
      //
      // openFileDialog
      //
      resources.ApplyResources(this.openFileDialog, "openFileDialog");
      //
      // Main
      //
      this.AcceptButton = this.cmdDoConvert;
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.CancelButton = this.cmdClose;
      this.Controls.Add(this.tabDirection);
      this.Controls.Add(this.cmdClose);
      this.Controls.Add(this.cmdDoConvert);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.KeyPreview = true;
      this.MaximizeBox = false;
      this.Name = "Main";
      this.toolTip.SetToolTip(this, resources.GetString("$this.ToolTip"));
      this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.Main_FormClosed);
      this.Load += new System.EventHandler(this.Main_Load);
      this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Main_KeyDown);
      this.tabDirection.ResumeLayout(false);
      this.tabAirStar2IsoXml.ResumeLayout(false);
      this.grpA2ISource.ResumeLayout(false);
      this.grpA2ISource.PerformLayout();
      this.grpA2ITarget.ResumeLayout(false);
      this.grpA2ITarget.PerformLayout();
      this.grpA2IOptions.ResumeLayout(false);
      this.grpA2IOptions.PerformLayout();
      this.tabIsoXml2AirStar.ResumeLayout(false);
      this.grpI2AOptions.ResumeLayout(false);
      this.grpI2AOptions.PerformLayout();
      this.grpI2ATarget.ResumeLayout(false);
      this.grpI2ATarget.PerformLayout();
      this.grpI2ASource.ResumeLayout(false);
      this.grpI2ASource.PerformLayout();
      this.tabInfo.ResumeLayout(false);
      this.tabInfo.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.picInfFlagUK)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.picInfFlagDE)).EndInit();
      this.ResumeLayout(false);
    }

    private System.Windows.Forms.Button cmdDoConvert;
    private System.Windows.Forms.Button cmdClose;
    private System.Windows.Forms.TabControl tabDirection;
    private System.Windows.Forms.TabPage tabAirStar2IsoXml;
    private System.Windows.Forms.TabPage tabIsoXml2AirStar;
    private System.Windows.Forms.GroupBox grpA2ISource;
    private System.Windows.Forms.Button cmdA2ISourceBrowse;
    private System.Windows.Forms.TextBox txtA2ISource;
    private System.Windows.Forms.Label lblA2ISourceStatus;
    private System.Windows.Forms.GroupBox grpA2ITarget;
    private System.Windows.Forms.Button cmdA2ITargetBrowse;
    private System.Windows.Forms.TextBox txtA2ITarget;
    private System.Windows.Forms.GroupBox grpA2IOptions;
    private System.Windows.Forms.CheckBox chkA2IGuidancePatterns;
    private System.Windows.Forms.CheckBox chkA2IBoundaries;
    private System.Windows.Forms.GroupBox grpI2AOptions;
    private System.Windows.Forms.RadioButton optI2AFormatDefault;
    private System.Windows.Forms.RadioButton optI2AFormatS3;
    private System.Windows.Forms.GroupBox grpI2ATarget;
    private System.Windows.Forms.Button cmdI2ATargetBrowse;
    private System.Windows.Forms.TextBox txtI2ATarget;
    private System.Windows.Forms.Label lblI2ATargetInfo;
    private System.Windows.Forms.GroupBox grpI2ASource;
    private System.Windows.Forms.Button cmdI2ASourceBrowse;
    private System.Windows.Forms.TextBox txtI2ASource;
    private System.Windows.Forms.Label lblI2ASourceInfo;
    private System.Windows.Forms.Timer timer;
    private System.Windows.Forms.SaveFileDialog saveFileDialog;
    private System.Windows.Forms.Label lblA2ITargetStatus;
    private System.Windows.Forms.CheckBox chkA2ILogData;
    private System.Windows.Forms.OpenFileDialog openFileDialog;
    private System.Windows.Forms.TabPage tabInfo;
    private System.Windows.Forms.LinkLabel lnkInfCES;
    private System.Windows.Forms.LinkLabel lnkInfUpdates;
    private System.Windows.Forms.LinkLabel lnkInfUUID;
    private System.Windows.Forms.Label lblInfNovel;
    private System.Windows.Forms.Label lblUUID;
    private System.Windows.Forms.LinkLabel lnkInfDisclaimer;
    private System.Windows.Forms.ToolTip toolTip;
    private System.Windows.Forms.Label lblInfUILanguage;
    private System.Windows.Forms.PictureBox picInfFlagDE;
    private System.Windows.Forms.PictureBox picInfFlagUK;
  }
}
