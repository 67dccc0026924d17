namespace ObvaNia
{
    partial class ServiceObjectFieldsEditor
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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.refreshCOMPortsButton = new System.Windows.Forms.Button();
            this.logicalDeviceNameLabel = new System.Windows.Forms.Label();
            this.logicalDeviceNameTextBox = new System.Windows.Forms.TextBox();
            this.comPortTextBox = new System.Windows.Forms.TextBox();
            this.comPortLabel = new System.Windows.Forms.Label();
            this.labelWidthLabel = new System.Windows.Forms.Label();
            this.comPortsListBox = new System.Windows.Forms.ListBox();
            this.dpiLabel = new System.Windows.Forms.Label();
            this.dpiDropDown = new System.Windows.Forms.ComboBox();
            this.paperParametersGroupBox = new System.Windows.Forms.GroupBox();
            this.distanceToRegistrationMarkUpDown = new System.Windows.Forms.NumericUpDown();
            this.gapHeightUpDown = new System.Windows.Forms.NumericUpDown();
            this.labelHeightUpDown = new System.Windows.Forms.NumericUpDown();
            this.labelWidthUpDown = new System.Windows.Forms.NumericUpDown();
            this.detectionMethodDropDown = new System.Windows.Forms.ComboBox();
            this.labelHeightLabel = new System.Windows.Forms.Label();
            this.gapHeightLabel = new System.Windows.Forms.Label();
            this.distanceToRegistrationMarkLabel = new System.Windows.Forms.Label();
            this.detectionMethodLabel = new System.Windows.Forms.Label();
            this.yOffsetLabel = new System.Windows.Forms.Label();
            this.speedLabel = new System.Windows.Forms.Label();
            this.xOffsetLabel = new System.Windows.Forms.Label();
            this.commonPapersLabel = new System.Windows.Forms.Label();
            this.commonPaperConfigurationsDropDown = new System.Windows.Forms.ComboBox();
            this.cutterModeDropDown = new System.Windows.Forms.ComboBox();
            this.cutterModeLabel = new System.Windows.Forms.Label();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.paperConfigurationTab = new System.Windows.Forms.TabPage();
            this.presenterConfigurationTab = new System.Windows.Forms.TabPage();
            this.retractSpeedUpDown = new System.Windows.Forms.NumericUpDown();
            this.retractSpeedLabel = new System.Windows.Forms.Label();
            this.presenterModeLabel = new System.Windows.Forms.Label();
            this.presentSpeedUpDown = new System.Windows.Forms.NumericUpDown();
            this.presenterModeDropDown = new System.Windows.Forms.ComboBox();
            this.presentSpeedLabel = new System.Windows.Forms.Label();
            this.labelLoopingLabel = new System.Windows.Forms.Label();
            this.prefeedSpeedUpDown = new System.Windows.Forms.NumericUpDown();
            this.labelLoopingDropDown = new System.Windows.Forms.ComboBox();
            this.prefeedSpeedLabel = new System.Windows.Forms.Label();
            this.presenterPaperPathLabel = new System.Windows.Forms.Label();
            this.loopLengthUpDown = new System.Windows.Forms.NumericUpDown();
            this.presenterPaperPathDropDown = new System.Windows.Forms.ComboBox();
            this.loopLengthLabel = new System.Windows.Forms.Label();
            this.ejectWaitForLabel = new System.Windows.Forms.Label();
            this.maximumPresentDistanceUpDown = new System.Windows.Forms.NumericUpDown();
            this.ejectWaitForDropDown = new System.Windows.Forms.ComboBox();
            this.maximumPresentDistanceLabel = new System.Windows.Forms.Label();
            this.takeLabelTimeoutLabel = new System.Windows.Forms.Label();
            this.takeLabelTimeoutUpDown = new System.Windows.Forms.NumericUpDown();
            this.miscellaneousConfigurationTab = new System.Windows.Forms.TabPage();
            this.speedUpDown = new System.Windows.Forms.NumericUpDown();
            this.yOffsetUpDown = new System.Windows.Forms.NumericUpDown();
            this.xOffsetUpDown = new System.Windows.Forms.NumericUpDown();
            this.loadConfigurationButton = new System.Windows.Forms.Button();
            this.saveCurrentTabConfigurationButton = new System.Windows.Forms.Button();
            this.saveAllTabConfigurationsButton = new System.Windows.Forms.Button();
            this.paperParametersGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.distanceToRegistrationMarkUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gapHeightUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.labelHeightUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.labelWidthUpDown)).BeginInit();
            this.tabControl.SuspendLayout();
            this.paperConfigurationTab.SuspendLayout();
            this.presenterConfigurationTab.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.retractSpeedUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.presentSpeedUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.prefeedSpeedUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.loopLengthUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.maximumPresentDistanceUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.takeLabelTimeoutUpDown)).BeginInit();
            this.miscellaneousConfigurationTab.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.speedUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.yOffsetUpDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.xOffsetUpDown)).BeginInit();
            this.SuspendLayout();
            // 
            // refreshCOMPortsButton
            // 
            this.refreshCOMPortsButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.refreshCOMPortsButton.Location = new System.Drawing.Point(500, 0);
            this.refreshCOMPortsButton.Name = "refreshCOMPortsButton";
            this.refreshCOMPortsButton.Size = new System.Drawing.Size(123, 21);
            this.refreshCOMPortsButton.TabIndex = 4;
            this.refreshCOMPortsButton.Text = "Refresh COM Ports";
            this.refreshCOMPortsButton.UseVisualStyleBackColor = true;
            this.refreshCOMPortsButton.Click += new System.EventHandler(this.refreshCOMPortsButton_Click);
            // 
            // logicalDeviceNameLabel
            // 
            this.logicalDeviceNameLabel.AutoSize = true;
            this.logicalDeviceNameLabel.Location = new System.Drawing.Point(-3, 3);
            this.logicalDeviceNameLabel.Name = "logicalDeviceNameLabel";
            this.logicalDeviceNameLabel.Size = new System.Drawing.Size(115, 13);
            this.logicalDeviceNameLabel.TabIndex = 0;
            this.logicalDeviceNameLabel.Text = "Logical Device Name: ";
            // 
            // logicalDeviceNameTextBox
            // 
            this.logicalDeviceNameTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.logicalDeviceNameTextBox.Location = new System.Drawing.Point(118, 0);
            this.logicalDeviceNameTextBox.Name = "logicalDeviceNameTextBox";
            this.logicalDeviceNameTextBox.Size = new System.Drawing.Size(376, 20);
            this.logicalDeviceNameTextBox.TabIndex = 1;
            this.logicalDeviceNameTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // comPortTextBox
            // 
            this.comPortTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.comPortTextBox.Location = new System.Drawing.Point(118, 26);
            this.comPortTextBox.Name = "comPortTextBox";
            this.comPortTextBox.Size = new System.Drawing.Size(376, 20);
            this.comPortTextBox.TabIndex = 3;
            this.comPortTextBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // comPortLabel
            // 
            this.comPortLabel.AutoSize = true;
            this.comPortLabel.Location = new System.Drawing.Point(-3, 29);
            this.comPortLabel.Name = "comPortLabel";
            this.comPortLabel.Size = new System.Drawing.Size(59, 13);
            this.comPortLabel.TabIndex = 2;
            this.comPortLabel.Text = "COM Port: ";
            // 
            // labelWidthLabel
            // 
            this.labelWidthLabel.AutoSize = true;
            this.labelWidthLabel.Location = new System.Drawing.Point(6, 21);
            this.labelWidthLabel.Name = "labelWidthLabel";
            this.labelWidthLabel.Size = new System.Drawing.Size(70, 13);
            this.labelWidthLabel.TabIndex = 0;
            this.labelWidthLabel.Text = "Label Width: ";
            // 
            // comPortsListBox
            // 
            this.comPortsListBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.comPortsListBox.Location = new System.Drawing.Point(500, 24);
            this.comPortsListBox.Name = "comPortsListBox";
            this.comPortsListBox.Size = new System.Drawing.Size(123, 394);
            this.comPortsListBox.TabIndex = 5;
            this.comPortsListBox.DoubleClick += new System.EventHandler(this.comPortsListBox_DoubleClick);
            // 
            // dpiLabel
            // 
            this.dpiLabel.AutoSize = true;
            this.dpiLabel.Location = new System.Drawing.Point(-3, 55);
            this.dpiLabel.Name = "dpiLabel";
            this.dpiLabel.Size = new System.Drawing.Size(31, 13);
            this.dpiLabel.TabIndex = 6;
            this.dpiLabel.Text = "DPI: ";
            this.dpiLabel.Visible = false;
            // 
            // dpiDropDown
            // 
            this.dpiDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dpiDropDown.FormattingEnabled = true;
            this.dpiDropDown.Items.AddRange(new object[] {
            "203",
            "300"});
            this.dpiDropDown.Location = new System.Drawing.Point(118, 52);
            this.dpiDropDown.Name = "dpiDropDown";
            this.dpiDropDown.Size = new System.Drawing.Size(376, 21);
            this.dpiDropDown.TabIndex = 7;
            this.dpiDropDown.Visible = false;
            this.dpiDropDown.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // paperParametersGroupBox
            // 
            this.paperParametersGroupBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.paperParametersGroupBox.Controls.Add(this.distanceToRegistrationMarkUpDown);
            this.paperParametersGroupBox.Controls.Add(this.gapHeightUpDown);
            this.paperParametersGroupBox.Controls.Add(this.labelHeightUpDown);
            this.paperParametersGroupBox.Controls.Add(this.labelWidthUpDown);
            this.paperParametersGroupBox.Controls.Add(this.labelWidthLabel);
            this.paperParametersGroupBox.Controls.Add(this.detectionMethodDropDown);
            this.paperParametersGroupBox.Controls.Add(this.labelHeightLabel);
            this.paperParametersGroupBox.Controls.Add(this.gapHeightLabel);
            this.paperParametersGroupBox.Controls.Add(this.distanceToRegistrationMarkLabel);
            this.paperParametersGroupBox.Controls.Add(this.detectionMethodLabel);
            this.paperParametersGroupBox.Location = new System.Drawing.Point(6, 6);
            this.paperParametersGroupBox.Name = "paperParametersGroupBox";
            this.paperParametersGroupBox.Size = new System.Drawing.Size(474, 151);
            this.paperParametersGroupBox.TabIndex = 0;
            this.paperParametersGroupBox.TabStop = false;
            this.paperParametersGroupBox.Text = "Parameters";
            // 
            // distanceToRegistrationMarkUpDown
            // 
            this.distanceToRegistrationMarkUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.distanceToRegistrationMarkUpDown.DecimalPlaces = 3;
            this.distanceToRegistrationMarkUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.distanceToRegistrationMarkUpDown.Location = new System.Drawing.Point(165, 97);
            this.distanceToRegistrationMarkUpDown.Name = "distanceToRegistrationMarkUpDown";
            this.distanceToRegistrationMarkUpDown.Size = new System.Drawing.Size(303, 20);
            this.distanceToRegistrationMarkUpDown.TabIndex = 13;
            this.distanceToRegistrationMarkUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // gapHeightUpDown
            // 
            this.gapHeightUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gapHeightUpDown.DecimalPlaces = 3;
            this.gapHeightUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.gapHeightUpDown.Location = new System.Drawing.Point(165, 71);
            this.gapHeightUpDown.Name = "gapHeightUpDown";
            this.gapHeightUpDown.Size = new System.Drawing.Size(303, 20);
            this.gapHeightUpDown.TabIndex = 12;
            this.gapHeightUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // labelHeightUpDown
            // 
            this.labelHeightUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.labelHeightUpDown.DecimalPlaces = 3;
            this.labelHeightUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.labelHeightUpDown.Location = new System.Drawing.Point(165, 45);
            this.labelHeightUpDown.Name = "labelHeightUpDown";
            this.labelHeightUpDown.Size = new System.Drawing.Size(303, 20);
            this.labelHeightUpDown.TabIndex = 11;
            this.labelHeightUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // labelWidthUpDown
            // 
            this.labelWidthUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.labelWidthUpDown.DecimalPlaces = 3;
            this.labelWidthUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.labelWidthUpDown.Location = new System.Drawing.Point(165, 19);
            this.labelWidthUpDown.Name = "labelWidthUpDown";
            this.labelWidthUpDown.Size = new System.Drawing.Size(303, 20);
            this.labelWidthUpDown.TabIndex = 10;
            this.labelWidthUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // detectionMethodDropDown
            // 
            this.detectionMethodDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.detectionMethodDropDown.FormattingEnabled = true;
            this.detectionMethodDropDown.Items.AddRange(new object[] {
            "None/Continuous",
            "Black Line",
            "Die-Cut",
            "Blow-Hole"});
            this.detectionMethodDropDown.Location = new System.Drawing.Point(165, 123);
            this.detectionMethodDropDown.Name = "detectionMethodDropDown";
            this.detectionMethodDropDown.Size = new System.Drawing.Size(303, 21);
            this.detectionMethodDropDown.TabIndex = 9;
            this.detectionMethodDropDown.TextChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // labelHeightLabel
            // 
            this.labelHeightLabel.AutoSize = true;
            this.labelHeightLabel.Location = new System.Drawing.Point(6, 47);
            this.labelHeightLabel.Name = "labelHeightLabel";
            this.labelHeightLabel.Size = new System.Drawing.Size(73, 13);
            this.labelHeightLabel.TabIndex = 2;
            this.labelHeightLabel.Text = "Label Height: ";
            // 
            // gapHeightLabel
            // 
            this.gapHeightLabel.AutoSize = true;
            this.gapHeightLabel.Location = new System.Drawing.Point(6, 73);
            this.gapHeightLabel.Name = "gapHeightLabel";
            this.gapHeightLabel.Size = new System.Drawing.Size(67, 13);
            this.gapHeightLabel.TabIndex = 4;
            this.gapHeightLabel.Text = "Gap Height: ";
            // 
            // distanceToRegistrationMarkLabel
            // 
            this.distanceToRegistrationMarkLabel.AutoSize = true;
            this.distanceToRegistrationMarkLabel.Location = new System.Drawing.Point(6, 99);
            this.distanceToRegistrationMarkLabel.Name = "distanceToRegistrationMarkLabel";
            this.distanceToRegistrationMarkLabel.Size = new System.Drawing.Size(153, 13);
            this.distanceToRegistrationMarkLabel.TabIndex = 6;
            this.distanceToRegistrationMarkLabel.Text = "Distance to Registration Mark: ";
            // 
            // detectionMethodLabel
            // 
            this.detectionMethodLabel.AutoSize = true;
            this.detectionMethodLabel.Location = new System.Drawing.Point(6, 126);
            this.detectionMethodLabel.Name = "detectionMethodLabel";
            this.detectionMethodLabel.Size = new System.Drawing.Size(98, 13);
            this.detectionMethodLabel.TabIndex = 8;
            this.detectionMethodLabel.Text = "Detection Method: ";
            // 
            // yOffsetLabel
            // 
            this.yOffsetLabel.AutoSize = true;
            this.yOffsetLabel.Location = new System.Drawing.Point(6, 87);
            this.yOffsetLabel.Name = "yOffsetLabel";
            this.yOffsetLabel.Size = new System.Drawing.Size(51, 13);
            this.yOffsetLabel.TabIndex = 15;
            this.yOffsetLabel.Text = "Y Offset: ";
            // 
            // speedLabel
            // 
            this.speedLabel.AutoSize = true;
            this.speedLabel.Location = new System.Drawing.Point(6, 35);
            this.speedLabel.Name = "speedLabel";
            this.speedLabel.Size = new System.Drawing.Size(127, 13);
            this.speedLabel.TabIndex = 11;
            this.speedLabel.Text = "Speed (Inches/Second): ";
            // 
            // xOffsetLabel
            // 
            this.xOffsetLabel.AutoSize = true;
            this.xOffsetLabel.Location = new System.Drawing.Point(6, 61);
            this.xOffsetLabel.Name = "xOffsetLabel";
            this.xOffsetLabel.Size = new System.Drawing.Size(51, 13);
            this.xOffsetLabel.TabIndex = 13;
            this.xOffsetLabel.Text = "X Offset: ";
            // 
            // commonPapersLabel
            // 
            this.commonPapersLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.commonPapersLabel.AutoSize = true;
            this.commonPapersLabel.Location = new System.Drawing.Point(6, 269);
            this.commonPapersLabel.Name = "commonPapersLabel";
            this.commonPapersLabel.Size = new System.Drawing.Size(155, 13);
            this.commonPapersLabel.TabIndex = 1;
            this.commonPapersLabel.Text = "Common Paper Configurations: ";
            // 
            // commonPaperConfigurationsDropDown
            // 
            this.commonPaperConfigurationsDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.commonPaperConfigurationsDropDown.FormattingEnabled = true;
            this.commonPaperConfigurationsDropDown.Items.AddRange(new object[] {
            "Custom",
            "Selective Adhesive, Black Line, 4x1.5",
            "Tray Tag, Black Line, 3.3x1.19",
            "Stamps, Die-Cut, 4x1.06",
            "338 Default, Continuous, 3x6",
            "438 Default, Continuous, 4x6",
            "Ticket, Black Line, 2x5.5"});
            this.commonPaperConfigurationsDropDown.Location = new System.Drawing.Point(167, 266);
            this.commonPaperConfigurationsDropDown.Name = "commonPaperConfigurationsDropDown";
            this.commonPaperConfigurationsDropDown.Size = new System.Drawing.Size(313, 21);
            this.commonPaperConfigurationsDropDown.TabIndex = 2;
            this.commonPaperConfigurationsDropDown.SelectedIndexChanged += new System.EventHandler(this.commonPaperConfigurationsDropDown_SelectedIndexChanged);
            // 
            // cutterModeDropDown
            // 
            this.cutterModeDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.cutterModeDropDown.FormattingEnabled = true;
            this.cutterModeDropDown.Items.AddRange(new object[] {
            "Enabled",
            "Disabled"});
            this.cutterModeDropDown.Location = new System.Drawing.Point(139, 6);
            this.cutterModeDropDown.Name = "cutterModeDropDown";
            this.cutterModeDropDown.Size = new System.Drawing.Size(341, 21);
            this.cutterModeDropDown.TabIndex = 10;
            this.cutterModeDropDown.TextChanged += new System.EventHandler(this.presenterOptionTextChanged);
            // 
            // cutterModeLabel
            // 
            this.cutterModeLabel.AutoSize = true;
            this.cutterModeLabel.Location = new System.Drawing.Point(6, 9);
            this.cutterModeLabel.Name = "cutterModeLabel";
            this.cutterModeLabel.Size = new System.Drawing.Size(71, 13);
            this.cutterModeLabel.TabIndex = 9;
            this.cutterModeLabel.Text = "Cutter Mode: ";
            // 
            // tabControl
            // 
            this.tabControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl.Controls.Add(this.paperConfigurationTab);
            this.tabControl.Controls.Add(this.presenterConfigurationTab);
            this.tabControl.Controls.Add(this.miscellaneousConfigurationTab);
            this.tabControl.Location = new System.Drawing.Point(3, 79);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(494, 328);
            this.tabControl.TabIndex = 17;
            // 
            // paperConfigurationTab
            // 
            this.paperConfigurationTab.Controls.Add(this.paperParametersGroupBox);
            this.paperConfigurationTab.Controls.Add(this.commonPapersLabel);
            this.paperConfigurationTab.Controls.Add(this.commonPaperConfigurationsDropDown);
            this.paperConfigurationTab.Location = new System.Drawing.Point(4, 22);
            this.paperConfigurationTab.Name = "paperConfigurationTab";
            this.paperConfigurationTab.Padding = new System.Windows.Forms.Padding(3);
            this.paperConfigurationTab.Size = new System.Drawing.Size(486, 302);
            this.paperConfigurationTab.TabIndex = 0;
            this.paperConfigurationTab.Text = "Paper Configuration";
            this.paperConfigurationTab.UseVisualStyleBackColor = true;
            // 
            // presenterConfigurationTab
            // 
            this.presenterConfigurationTab.Controls.Add(this.retractSpeedUpDown);
            this.presenterConfigurationTab.Controls.Add(this.retractSpeedLabel);
            this.presenterConfigurationTab.Controls.Add(this.presenterModeLabel);
            this.presenterConfigurationTab.Controls.Add(this.presentSpeedUpDown);
            this.presenterConfigurationTab.Controls.Add(this.presenterModeDropDown);
            this.presenterConfigurationTab.Controls.Add(this.presentSpeedLabel);
            this.presenterConfigurationTab.Controls.Add(this.labelLoopingLabel);
            this.presenterConfigurationTab.Controls.Add(this.prefeedSpeedUpDown);
            this.presenterConfigurationTab.Controls.Add(this.labelLoopingDropDown);
            this.presenterConfigurationTab.Controls.Add(this.prefeedSpeedLabel);
            this.presenterConfigurationTab.Controls.Add(this.presenterPaperPathLabel);
            this.presenterConfigurationTab.Controls.Add(this.loopLengthUpDown);
            this.presenterConfigurationTab.Controls.Add(this.presenterPaperPathDropDown);
            this.presenterConfigurationTab.Controls.Add(this.loopLengthLabel);
            this.presenterConfigurationTab.Controls.Add(this.ejectWaitForLabel);
            this.presenterConfigurationTab.Controls.Add(this.maximumPresentDistanceUpDown);
            this.presenterConfigurationTab.Controls.Add(this.ejectWaitForDropDown);
            this.presenterConfigurationTab.Controls.Add(this.maximumPresentDistanceLabel);
            this.presenterConfigurationTab.Controls.Add(this.takeLabelTimeoutLabel);
            this.presenterConfigurationTab.Controls.Add(this.takeLabelTimeoutUpDown);
            this.presenterConfigurationTab.Location = new System.Drawing.Point(4, 22);
            this.presenterConfigurationTab.Name = "presenterConfigurationTab";
            this.presenterConfigurationTab.Padding = new System.Windows.Forms.Padding(3);
            this.presenterConfigurationTab.Size = new System.Drawing.Size(486, 302);
            this.presenterConfigurationTab.TabIndex = 1;
            this.presenterConfigurationTab.Text = "Presenter Configuration";
            this.presenterConfigurationTab.UseVisualStyleBackColor = true;
            // 
            // retractSpeedUpDown
            // 
            this.retractSpeedUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.retractSpeedUpDown.DecimalPlaces = 1;
            this.retractSpeedUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.retractSpeedUpDown.Location = new System.Drawing.Point(206, 244);
            this.retractSpeedUpDown.Maximum = new decimal(new int[] {
            26,
            0,
            0,
            0});
            this.retractSpeedUpDown.Minimum = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.retractSpeedUpDown.Name = "retractSpeedUpDown";
            this.retractSpeedUpDown.Size = new System.Drawing.Size(274, 20);
            this.retractSpeedUpDown.TabIndex = 19;
            this.retractSpeedUpDown.Value = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.retractSpeedUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // retractSpeedLabel
            // 
            this.retractSpeedLabel.AutoSize = true;
            this.retractSpeedLabel.Location = new System.Drawing.Point(6, 246);
            this.retractSpeedLabel.Name = "retractSpeedLabel";
            this.retractSpeedLabel.Size = new System.Drawing.Size(162, 13);
            this.retractSpeedLabel.TabIndex = 18;
            this.retractSpeedLabel.Text = "Retract Speed (Inches/Second):";
            // 
            // presenterModeLabel
            // 
            this.presenterModeLabel.AutoSize = true;
            this.presenterModeLabel.Location = new System.Drawing.Point(6, 9);
            this.presenterModeLabel.Name = "presenterModeLabel";
            this.presenterModeLabel.Size = new System.Drawing.Size(88, 13);
            this.presenterModeLabel.TabIndex = 0;
            this.presenterModeLabel.Text = "Presenter Mode: ";
            // 
            // presentSpeedUpDown
            // 
            this.presentSpeedUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.presentSpeedUpDown.DecimalPlaces = 1;
            this.presentSpeedUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.presentSpeedUpDown.Location = new System.Drawing.Point(206, 218);
            this.presentSpeedUpDown.Maximum = new decimal(new int[] {
            26,
            0,
            0,
            0});
            this.presentSpeedUpDown.Minimum = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.presentSpeedUpDown.Name = "presentSpeedUpDown";
            this.presentSpeedUpDown.Size = new System.Drawing.Size(274, 20);
            this.presentSpeedUpDown.TabIndex = 17;
            this.presentSpeedUpDown.Value = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.presentSpeedUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // presenterModeDropDown
            // 
            this.presenterModeDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.presenterModeDropDown.FormattingEnabled = true;
            this.presenterModeDropDown.Items.AddRange(new object[] {
            "Enabled",
            "Disabled"});
            this.presenterModeDropDown.Location = new System.Drawing.Point(206, 6);
            this.presenterModeDropDown.Name = "presenterModeDropDown";
            this.presenterModeDropDown.Size = new System.Drawing.Size(274, 21);
            this.presenterModeDropDown.TabIndex = 1;
            this.presenterModeDropDown.TextChanged += new System.EventHandler(this.presenterOptionTextChanged);
            // 
            // presentSpeedLabel
            // 
            this.presentSpeedLabel.AutoSize = true;
            this.presentSpeedLabel.Location = new System.Drawing.Point(6, 220);
            this.presentSpeedLabel.Name = "presentSpeedLabel";
            this.presentSpeedLabel.Size = new System.Drawing.Size(166, 13);
            this.presentSpeedLabel.TabIndex = 16;
            this.presentSpeedLabel.Text = "Present Speed (Inches/Second): ";
            // 
            // labelLoopingLabel
            // 
            this.labelLoopingLabel.AutoSize = true;
            this.labelLoopingLabel.Location = new System.Drawing.Point(6, 36);
            this.labelLoopingLabel.Name = "labelLoopingLabel";
            this.labelLoopingLabel.Size = new System.Drawing.Size(80, 13);
            this.labelLoopingLabel.TabIndex = 2;
            this.labelLoopingLabel.Text = "Label Looping: ";
            // 
            // prefeedSpeedUpDown
            // 
            this.prefeedSpeedUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.prefeedSpeedUpDown.DecimalPlaces = 1;
            this.prefeedSpeedUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.prefeedSpeedUpDown.Location = new System.Drawing.Point(206, 192);
            this.prefeedSpeedUpDown.Maximum = new decimal(new int[] {
            260,
            0,
            0,
            65536});
            this.prefeedSpeedUpDown.Minimum = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.prefeedSpeedUpDown.Name = "prefeedSpeedUpDown";
            this.prefeedSpeedUpDown.Size = new System.Drawing.Size(274, 20);
            this.prefeedSpeedUpDown.TabIndex = 15;
            this.prefeedSpeedUpDown.Value = new decimal(new int[] {
            25,
            0,
            0,
            65536});
            this.prefeedSpeedUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // labelLoopingDropDown
            // 
            this.labelLoopingDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.labelLoopingDropDown.FormattingEnabled = true;
            this.labelLoopingDropDown.Items.AddRange(new object[] {
            "Enabled",
            "Disabled"});
            this.labelLoopingDropDown.Location = new System.Drawing.Point(206, 33);
            this.labelLoopingDropDown.Name = "labelLoopingDropDown";
            this.labelLoopingDropDown.Size = new System.Drawing.Size(274, 21);
            this.labelLoopingDropDown.TabIndex = 3;
            this.labelLoopingDropDown.TextChanged += new System.EventHandler(this.presenterOptionTextChanged);
            // 
            // prefeedSpeedLabel
            // 
            this.prefeedSpeedLabel.AutoSize = true;
            this.prefeedSpeedLabel.Location = new System.Drawing.Point(6, 194);
            this.prefeedSpeedLabel.Name = "prefeedSpeedLabel";
            this.prefeedSpeedLabel.Size = new System.Drawing.Size(167, 13);
            this.prefeedSpeedLabel.TabIndex = 14;
            this.prefeedSpeedLabel.Text = "Prefeed Speed (Inches/Second): ";
            // 
            // presenterPaperPathLabel
            // 
            this.presenterPaperPathLabel.AutoSize = true;
            this.presenterPaperPathLabel.Location = new System.Drawing.Point(6, 63);
            this.presenterPaperPathLabel.Name = "presenterPaperPathLabel";
            this.presenterPaperPathLabel.Size = new System.Drawing.Size(66, 13);
            this.presenterPaperPathLabel.TabIndex = 4;
            this.presenterPaperPathLabel.Text = "Paper Path: ";
            // 
            // loopLengthUpDown
            // 
            this.loopLengthUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.loopLengthUpDown.DecimalPlaces = 1;
            this.loopLengthUpDown.Location = new System.Drawing.Point(206, 166);
            this.loopLengthUpDown.Maximum = new decimal(new int[] {
            254,
            0,
            0,
            65536});
            this.loopLengthUpDown.Minimum = new decimal(new int[] {
            40,
            0,
            0,
            65536});
            this.loopLengthUpDown.Name = "loopLengthUpDown";
            this.loopLengthUpDown.Size = new System.Drawing.Size(274, 20);
            this.loopLengthUpDown.TabIndex = 13;
            this.loopLengthUpDown.Value = new decimal(new int[] {
            40,
            0,
            0,
            65536});
            this.loopLengthUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // presenterPaperPathDropDown
            // 
            this.presenterPaperPathDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.presenterPaperPathDropDown.FormattingEnabled = true;
            this.presenterPaperPathDropDown.Items.AddRange(new object[] {
            "Present Out Front, Eject Out Bottom",
            "Present Out Bottom, Eject Out Front",
            "Present Out Front, Eject Out Front"});
            this.presenterPaperPathDropDown.Location = new System.Drawing.Point(206, 60);
            this.presenterPaperPathDropDown.Name = "presenterPaperPathDropDown";
            this.presenterPaperPathDropDown.Size = new System.Drawing.Size(274, 21);
            this.presenterPaperPathDropDown.TabIndex = 5;
            this.presenterPaperPathDropDown.TextChanged += new System.EventHandler(this.presenterOptionTextChanged);
            // 
            // loopLengthLabel
            // 
            this.loopLengthLabel.AutoSize = true;
            this.loopLengthLabel.Location = new System.Drawing.Point(6, 168);
            this.loopLengthLabel.Name = "loopLengthLabel";
            this.loopLengthLabel.Size = new System.Drawing.Size(114, 13);
            this.loopLengthLabel.TabIndex = 12;
            this.loopLengthLabel.Text = "Loop Length (Inches): ";
            // 
            // ejectWaitForLabel
            // 
            this.ejectWaitForLabel.AutoSize = true;
            this.ejectWaitForLabel.Location = new System.Drawing.Point(6, 90);
            this.ejectWaitForLabel.Name = "ejectWaitForLabel";
            this.ejectWaitForLabel.Size = new System.Drawing.Size(80, 13);
            this.ejectWaitForLabel.TabIndex = 6;
            this.ejectWaitForLabel.Text = "Eject Wait For: ";
            // 
            // maximumPresentDistanceUpDown
            // 
            this.maximumPresentDistanceUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.maximumPresentDistanceUpDown.DecimalPlaces = 1;
            this.maximumPresentDistanceUpDown.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.maximumPresentDistanceUpDown.Location = new System.Drawing.Point(206, 140);
            this.maximumPresentDistanceUpDown.Maximum = new decimal(new int[] {
            254,
            0,
            0,
            65536});
            this.maximumPresentDistanceUpDown.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.maximumPresentDistanceUpDown.Name = "maximumPresentDistanceUpDown";
            this.maximumPresentDistanceUpDown.Size = new System.Drawing.Size(274, 20);
            this.maximumPresentDistanceUpDown.TabIndex = 11;
            this.maximumPresentDistanceUpDown.Value = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.maximumPresentDistanceUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // ejectWaitForDropDown
            // 
            this.ejectWaitForDropDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ejectWaitForDropDown.FormattingEnabled = true;
            this.ejectWaitForDropDown.Items.AddRange(new object[] {
            "Timeout",
            "New Page"});
            this.ejectWaitForDropDown.Location = new System.Drawing.Point(206, 87);
            this.ejectWaitForDropDown.Name = "ejectWaitForDropDown";
            this.ejectWaitForDropDown.Size = new System.Drawing.Size(274, 21);
            this.ejectWaitForDropDown.TabIndex = 7;
            this.ejectWaitForDropDown.TextChanged += new System.EventHandler(this.presenterOptionTextChanged);
            // 
            // maximumPresentDistanceLabel
            // 
            this.maximumPresentDistanceLabel.AutoSize = true;
            this.maximumPresentDistanceLabel.Location = new System.Drawing.Point(6, 142);
            this.maximumPresentDistanceLabel.Name = "maximumPresentDistanceLabel";
            this.maximumPresentDistanceLabel.Size = new System.Drawing.Size(182, 13);
            this.maximumPresentDistanceLabel.TabIndex = 10;
            this.maximumPresentDistanceLabel.Text = "Maximum Present Distance (Inches): ";
            // 
            // takeLabelTimeoutLabel
            // 
            this.takeLabelTimeoutLabel.AutoSize = true;
            this.takeLabelTimeoutLabel.Location = new System.Drawing.Point(6, 117);
            this.takeLabelTimeoutLabel.Name = "takeLabelTimeoutLabel";
            this.takeLabelTimeoutLabel.Size = new System.Drawing.Size(159, 13);
            this.takeLabelTimeoutLabel.TabIndex = 8;
            this.takeLabelTimeoutLabel.Text = "Take Label Timeout (Seconds): ";
            // 
            // takeLabelTimeoutUpDown
            // 
            this.takeLabelTimeoutUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.takeLabelTimeoutUpDown.Increment = new decimal(new int[] {
            2,
            0,
            0,
            0});
            this.takeLabelTimeoutUpDown.Location = new System.Drawing.Point(206, 114);
            this.takeLabelTimeoutUpDown.Maximum = new decimal(new int[] {
            508,
            0,
            0,
            0});
            this.takeLabelTimeoutUpDown.Minimum = new decimal(new int[] {
            2,
            0,
            0,
            0});
            this.takeLabelTimeoutUpDown.Name = "takeLabelTimeoutUpDown";
            this.takeLabelTimeoutUpDown.Size = new System.Drawing.Size(274, 20);
            this.takeLabelTimeoutUpDown.TabIndex = 9;
            this.takeLabelTimeoutUpDown.Value = new decimal(new int[] {
            2,
            0,
            0,
            0});
            this.takeLabelTimeoutUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // miscellaneousConfigurationTab
            // 
            this.miscellaneousConfigurationTab.Controls.Add(this.speedUpDown);
            this.miscellaneousConfigurationTab.Controls.Add(this.cutterModeLabel);
            this.miscellaneousConfigurationTab.Controls.Add(this.xOffsetLabel);
            this.miscellaneousConfigurationTab.Controls.Add(this.yOffsetUpDown);
            this.miscellaneousConfigurationTab.Controls.Add(this.yOffsetLabel);
            this.miscellaneousConfigurationTab.Controls.Add(this.speedLabel);
            this.miscellaneousConfigurationTab.Controls.Add(this.xOffsetUpDown);
            this.miscellaneousConfigurationTab.Controls.Add(this.cutterModeDropDown);
            this.miscellaneousConfigurationTab.Location = new System.Drawing.Point(4, 22);
            this.miscellaneousConfigurationTab.Name = "miscellaneousConfigurationTab";
            this.miscellaneousConfigurationTab.Padding = new System.Windows.Forms.Padding(3);
            this.miscellaneousConfigurationTab.Size = new System.Drawing.Size(486, 302);
            this.miscellaneousConfigurationTab.TabIndex = 2;
            this.miscellaneousConfigurationTab.Text = "Miscellaneous Configuration";
            this.miscellaneousConfigurationTab.UseVisualStyleBackColor = true;
            // 
            // speedUpDown
            // 
            this.speedUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.speedUpDown.DecimalPlaces = 1;
            this.speedUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            65536});
            this.speedUpDown.Location = new System.Drawing.Point(139, 33);
            this.speedUpDown.Maximum = new decimal(new int[] {
            8,
            0,
            0,
            0});
            this.speedUpDown.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.speedUpDown.Name = "speedUpDown";
            this.speedUpDown.Size = new System.Drawing.Size(341, 20);
            this.speedUpDown.TabIndex = 20;
            this.speedUpDown.Value = new decimal(new int[] {
            60,
            0,
            0,
            65536});
            this.speedUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // yOffsetUpDown
            // 
            this.yOffsetUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.yOffsetUpDown.DecimalPlaces = 3;
            this.yOffsetUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.yOffsetUpDown.Location = new System.Drawing.Point(139, 85);
            this.yOffsetUpDown.Name = "yOffsetUpDown";
            this.yOffsetUpDown.Size = new System.Drawing.Size(341, 20);
            this.yOffsetUpDown.TabIndex = 19;
            this.yOffsetUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // xOffsetUpDown
            // 
            this.xOffsetUpDown.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.xOffsetUpDown.DecimalPlaces = 3;
            this.xOffsetUpDown.Increment = new decimal(new int[] {
            5,
            0,
            0,
            131072});
            this.xOffsetUpDown.Location = new System.Drawing.Point(139, 59);
            this.xOffsetUpDown.Name = "xOffsetUpDown";
            this.xOffsetUpDown.Size = new System.Drawing.Size(341, 20);
            this.xOffsetUpDown.TabIndex = 18;
            this.xOffsetUpDown.ValueChanged += new System.EventHandler(this.textBox_TextChanged);
            // 
            // loadConfigurationButton
            // 
            this.loadConfigurationButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.loadConfigurationButton.Location = new System.Drawing.Point(249, 413);
            this.loadConfigurationButton.Name = "loadConfigurationButton";
            this.loadConfigurationButton.Size = new System.Drawing.Size(107, 34);
            this.loadConfigurationButton.TabIndex = 1;
            this.loadConfigurationButton.Text = "Load Configuration From File";
            this.loadConfigurationButton.UseVisualStyleBackColor = true;
            this.loadConfigurationButton.Click += new System.EventHandler(this.loadConfigurationButton_Click);
            // 
            // saveCurrentTabConfigurationButton
            // 
            this.saveCurrentTabConfigurationButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.saveCurrentTabConfigurationButton.Location = new System.Drawing.Point(3, 413);
            this.saveCurrentTabConfigurationButton.Name = "saveCurrentTabConfigurationButton";
            this.saveCurrentTabConfigurationButton.Size = new System.Drawing.Size(114, 34);
            this.saveCurrentTabConfigurationButton.TabIndex = 1;
            this.saveCurrentTabConfigurationButton.Text = "Save Current Tab Configuration To File";
            this.saveCurrentTabConfigurationButton.UseVisualStyleBackColor = true;
            this.saveCurrentTabConfigurationButton.Click += new System.EventHandler(this.saveCurrentTabConfigurationButton_Click);
            // 
            // saveAllTabConfigurationsButton
            // 
            this.saveAllTabConfigurationsButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.saveAllTabConfigurationsButton.Location = new System.Drawing.Point(123, 413);
            this.saveAllTabConfigurationsButton.Name = "saveAllTabConfigurationsButton";
            this.saveAllTabConfigurationsButton.Size = new System.Drawing.Size(120, 34);
            this.saveAllTabConfigurationsButton.TabIndex = 1;
            this.saveAllTabConfigurationsButton.Text = "Save All Tab Configurations To File";
            this.saveAllTabConfigurationsButton.UseVisualStyleBackColor = true;
            this.saveAllTabConfigurationsButton.Click += new System.EventHandler(this.saveAllTabConfigurationsButton_Click);
            // 
            // ServiceObjectFieldsEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.saveAllTabConfigurationsButton);
            this.Controls.Add(this.loadConfigurationButton);
            this.Controls.Add(this.saveCurrentTabConfigurationButton);
            this.Controls.Add(this.tabControl);
            this.Controls.Add(this.dpiDropDown);
            this.Controls.Add(this.dpiLabel);
            this.Controls.Add(this.logicalDeviceNameLabel);
            this.Controls.Add(this.logicalDeviceNameTextBox);
            this.Controls.Add(this.comPortLabel);
            this.Controls.Add(this.comPortsListBox);
            this.Controls.Add(this.comPortTextBox);
            this.Controls.Add(this.refreshCOMPortsButton);
            this.MinimumSize = new System.Drawing.Size(550, 450);
            this.Name = "ServiceObjectFieldsEditor";
            this.Size = new System.Drawing.Size(623, 450);
            this.paperParametersGroupBox.ResumeLayout(false);
            this.paperParametersGroupBox.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.distanceToRegistrationMarkUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gapHeightUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.labelHeightUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.labelWidthUpDown)).EndInit();
            this.tabControl.ResumeLayout(false);
            this.paperConfigurationTab.ResumeLayout(false);
            this.paperConfigurationTab.PerformLayout();
            this.presenterConfigurationTab.ResumeLayout(false);
            this.presenterConfigurationTab.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.retractSpeedUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.presentSpeedUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.prefeedSpeedUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.loopLengthUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.maximumPresentDistanceUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.takeLabelTimeoutUpDown)).EndInit();
            this.miscellaneousConfigurationTab.ResumeLayout(false);
            this.miscellaneousConfigurationTab.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.speedUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.yOffsetUpDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.xOffsetUpDown)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        public System.Windows.Forms.Button refreshCOMPortsButton;
        public System.Windows.Forms.Label logicalDeviceNameLabel;
        public System.Windows.Forms.TextBox logicalDeviceNameTextBox;
        public System.Windows.Forms.TextBox comPortTextBox;
        public System.Windows.Forms.Label comPortLabel;
        public System.Windows.Forms.Label labelWidthLabel;
        private System.Windows.Forms.ListBox comPortsListBox;
        private System.Windows.Forms.Label dpiLabel;
        private System.Windows.Forms.ComboBox dpiDropDown;
        private System.Windows.Forms.Label commonPapersLabel;
        private System.Windows.Forms.ComboBox commonPaperConfigurationsDropDown;
        public System.Windows.Forms.Label yOffsetLabel;
        public System.Windows.Forms.Label xOffsetLabel;
        public System.Windows.Forms.Label detectionMethodLabel;
        public System.Windows.Forms.Label speedLabel;
        public System.Windows.Forms.Label distanceToRegistrationMarkLabel;
        public System.Windows.Forms.Label gapHeightLabel;
        public System.Windows.Forms.Label labelHeightLabel;
        private System.Windows.Forms.ComboBox detectionMethodDropDown;
        private System.Windows.Forms.GroupBox paperParametersGroupBox;
        private System.Windows.Forms.ComboBox cutterModeDropDown;
        private System.Windows.Forms.Label cutterModeLabel;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.TabPage paperConfigurationTab;
        private System.Windows.Forms.TabPage presenterConfigurationTab;
        private System.Windows.Forms.NumericUpDown distanceToRegistrationMarkUpDown;
        private System.Windows.Forms.NumericUpDown gapHeightUpDown;
        private System.Windows.Forms.NumericUpDown labelHeightUpDown;
        private System.Windows.Forms.NumericUpDown labelWidthUpDown;
        private System.Windows.Forms.NumericUpDown xOffsetUpDown;
        private System.Windows.Forms.NumericUpDown yOffsetUpDown;
        private System.Windows.Forms.Button saveCurrentTabConfigurationButton;
        private System.Windows.Forms.Button loadConfigurationButton;
        private System.Windows.Forms.Button saveAllTabConfigurationsButton;
        private System.Windows.Forms.TabPage miscellaneousConfigurationTab;
        private System.Windows.Forms.NumericUpDown retractSpeedUpDown;
        private System.Windows.Forms.Label retractSpeedLabel;
        private System.Windows.Forms.Label presenterModeLabel;
        private System.Windows.Forms.NumericUpDown presentSpeedUpDown;
        private System.Windows.Forms.ComboBox presenterModeDropDown;
        private System.Windows.Forms.Label presentSpeedLabel;
        private System.Windows.Forms.Label labelLoopingLabel;
        private System.Windows.Forms.NumericUpDown prefeedSpeedUpDown;
        private System.Windows.Forms.ComboBox labelLoopingDropDown;
        private System.Windows.Forms.Label prefeedSpeedLabel;
        private System.Windows.Forms.Label presenterPaperPathLabel;
        private System.Windows.Forms.NumericUpDown loopLengthUpDown;
        private System.Windows.Forms.ComboBox presenterPaperPathDropDown;
        private System.Windows.Forms.Label loopLengthLabel;
        private System.Windows.Forms.Label ejectWaitForLabel;
        private System.Windows.Forms.NumericUpDown maximumPresentDistanceUpDown;
        private System.Windows.Forms.ComboBox ejectWaitForDropDown;
        private System.Windows.Forms.Label maximumPresentDistanceLabel;
        private System.Windows.Forms.Label takeLabelTimeoutLabel;
        private System.Windows.Forms.NumericUpDown takeLabelTimeoutUpDown;
        private System.Windows.Forms.NumericUpDown speedUpDown;
    }
}
