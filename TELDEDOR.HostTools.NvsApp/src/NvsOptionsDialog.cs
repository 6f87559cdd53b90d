/*
 * Collects advanced NVS settings in a modal dialog: three optional groups of numbers, each gated
 * by an Apply box, plus two burn flags. The twelve m-fields hold the last accepted values. Load
 * copies them into the controls, the Apply boxes' CheckedChanged handlers enable or disable each
 * group's numeric controls, and OK validates and then copies the controls back into the fields.
 * Cancel closes through buttonCancel's DialogResult without touching the fields, so the read-only
 * properties keep their earlier values.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace TELDEDOR.HostTools.NvsApp
{
    /// <summary>
    /// Modal dialog for the NVS settings. The properties return the last accepted values, so one
    /// instance can be shown again and will start from those values.
    /// </summary>
    public class NvsOptionsDialog : Form
    {
        /// <summary>
        /// The Apply flags only mark which groups the caller should use. On OK every group's
        /// numbers are stored from the controls, whether its box is ticked or not.
        /// </summary>
        private bool mApplyFlashPios;
        private bool mApplyE2Pios;
        private bool mApplyDeviceId;
        /// <summary>
        /// PIO numbers are copied from controls limited to 0..63. All of them start at 0, so the
        /// pins in each group are equal until the user changes them.
        /// </summary>
        private Int16 mFlashPioMiso;
        private Int16 mFlashPioClock;
        private Int16 mE2PioWp;
        private Int16 mE2PioScl;
        private Int16 mE2PioSda;
        private Int16 mDeviceSubsystem;
        private Int16 mDeviceChipSelect;
        /// <summary>
        /// The burn flags come straight from the two Burn Options boxes, and no validation looks at
        /// them.
        /// </summary>
        private bool mNoCheckBeforeBurn;
        private bool mNoVerifyAfterBurn;

        private IContainer components = null;
        private GroupBox groupFlashPio;
        private GroupBox groupE2Pio;
        private GroupBox groupDeviceId;
        private Button buttonOK;
        private Button buttonCancel;
        private NumericUpDown numericPioMiso;
        private Label labelPioMiso;
        private NumericUpDown numericPioClock;
        private Label labelPioClock;
        private NumericUpDown numericPioWp;
        private Label labelPioWp;
        private NumericUpDown numericPioScl;
        private Label labelPioScl;
        private NumericUpDown numericPioSda;
        private Label labelPioSda;
        private NumericUpDown numericChipSelect;
        private Label labelChipSelect;
        private NumericUpDown numericSubsystem;
        private Label labelSubsystem;
        private CheckBox checkBoxApplyFlashPio;
        private CheckBox checkBoxApplyE2Pio;
        private CheckBox checkBoxApplyDeviceId;
        private GroupBox groupBurnSettings;
        private CheckBox checkBoxNoCheckBeforeBurn;
        private CheckBox checkBoxNoVerify;

        /// <summary>
        /// These views change only when OK passes validation, so read them after ShowDialog returns
        /// OK.
        /// </summary>
        public bool ApplyFlashPios => mApplyFlashPios;
        public bool ApplyE2Pios => mApplyE2Pios;
        public bool ApplyDeviceId => mApplyDeviceId;
        public Int16 FlashPioMiso => mFlashPioMiso;
        public Int16 FlashPioClock => mFlashPioClock;
        public Int16 E2PioWp => mE2PioWp;
        public Int16 E2PioScl => mE2PioScl;
        public Int16 E2PioSda => mE2PioSda;
        public Int16 DeviceSubsystem => mDeviceSubsystem;
        public Int16 DeviceChipSelect => mDeviceChipSelect;
        public bool NoCheckBeforeBurn => mNoCheckBeforeBurn;
        public bool NoVerifyAfterBurn => mNoVerifyAfterBurn;

        /// <summary>
        /// Defaults are assigned before InitializeComponent, but the controls receive them only in
        /// Load, so a change here shows up the first time the dialog opens.
        /// </summary>
        public NvsOptionsDialog()
        {
            mApplyFlashPios = false;
            mApplyE2Pios = false;
            mApplyDeviceId = false;
            mFlashPioMiso = 0;
            mFlashPioClock = 0;
            mE2PioWp = 0;
            mE2PioScl = 0;
            mE2PioSda = 0;
            // The default subsystem of 4 is within the 0..15 range of numericSubsystem.
            mDeviceSubsystem = 4;
            mDeviceChipSelect = 0;
            mNoCheckBeforeBurn = false;
            mNoVerifyAfterBurn = false;
            InitializeComponent();
        }

        /// <summary>
        /// Each group's numeric controls are enabled only while its Apply box is ticked.
        /// </summary>
        private void UpdateControls()
        {
            // Called from Load and from each CheckedChanged handler. Only Enabled changes and
            // values are kept, so unticking and re-ticking a group keeps the numbers already
            // entered.
            numericPioMiso.Enabled = checkBoxApplyFlashPio.Checked;
            numericPioClock.Enabled = checkBoxApplyFlashPio.Checked;
            numericPioWp.Enabled = checkBoxApplyE2Pio.Checked;
            numericPioScl.Enabled = checkBoxApplyE2Pio.Checked;
            numericPioSda.Enabled = checkBoxApplyE2Pio.Checked;
            numericSubsystem.Enabled = checkBoxApplyDeviceId.Checked;
            numericChipSelect.Enabled = checkBoxApplyDeviceId.Checked;
        }

        /// <summary>
        /// Shows one error box per failing group and returns false if any group fails. For example,
        /// WP=3, SCL=5, SDA=3 fails on the WP/SDA pair. The Device Id group is never checked, so
        /// subsystem and chip select may be equal.
        /// </summary>
        private bool ValidateOptions()
        {
            bool bResult = true;

            // A group is checked only when its Apply box is ticked. A disabled group may still
            // hold duplicate pins, and those values are stored anyway. If both groups fail, both
            // messages are shown.
            if (checkBoxApplyFlashPio.Checked && (numericPioMiso.Value == numericPioClock.Value))
            {
                MessageBox.Show("Flash PIOs must be different", "Error",
                                      MessageBoxButtons.OK, MessageBoxIcon.Error);
                bResult = false;
            }
            if (checkBoxApplyE2Pio.Checked)
            {
                // The three comparisons cover every pair of the three pins.
                if ((numericPioWp.Value == numericPioScl.Value) || (numericPioWp.Value == numericPioSda.Value) || (numericPioScl.Value == numericPioSda.Value))
                {
                    MessageBox.Show("E2 PIOs must be different", "Error",
                                          MessageBoxButtons.OK, MessageBoxIcon.Error);
                    bResult = false;
                }
            }

            return bResult;
        }

        /// <summary>
        /// Copies the accepted fields into the controls, which overwrites any edits that were never
        /// accepted.
        /// </summary>
        private void NvsOptionsDialog_Load(object sender, EventArgs e)
        {
            checkBoxApplyFlashPio.Checked = mApplyFlashPios;
            checkBoxApplyE2Pio.Checked = mApplyE2Pios;
            checkBoxApplyDeviceId.Checked = mApplyDeviceId;
            // Stored values must lie within each control's Maximum, or setting Value throws.
            numericPioMiso.Value = mFlashPioMiso;
            numericPioClock.Value = mFlashPioClock;
            numericPioWp.Value = mE2PioWp;
            numericPioScl.Value = mE2PioScl;
            numericPioSda.Value = mE2PioSda;
            numericSubsystem.Value = mDeviceSubsystem;
            numericChipSelect.Value = mDeviceChipSelect;
            checkBoxNoCheckBeforeBurn.Checked = mNoCheckBeforeBurn;
            checkBoxNoVerify.Checked = mNoVerifyAfterBurn;
            // Setting Checked raises CheckedChanged only when the value changes. When a box stays
            // false, no event fires, so this call is needed to disable its numeric controls.
            UpdateControls();
        }

        /// <summary>
        /// buttonOK has no DialogResult of its own, so a failed check keeps the dialog open with
        /// the user's edits intact.
        /// </summary>
        private void ButtonOK_Click(object sender, EventArgs e)
        {
            if (ValidateOptions())
            {
                // Fields change only here, after validation passes. Cancel or a failed check
                // leaves the previously accepted settings in place.
                mApplyFlashPios = checkBoxApplyFlashPio.Checked;
                mApplyE2Pios = checkBoxApplyE2Pio.Checked;
                mApplyDeviceId = checkBoxApplyDeviceId.Checked;
                // The controls limit PIOs to 0..63 and subsystem and chip select to 0..15, so
                // these Int16 casts never overflow.
                mFlashPioMiso = (Int16)numericPioMiso.Value;
                mFlashPioClock = (Int16)numericPioClock.Value;
                mE2PioWp = (Int16)numericPioWp.Value;
                mE2PioScl = (Int16)numericPioScl.Value;
                mE2PioSda = (Int16)numericPioSda.Value;
                mDeviceSubsystem = (Int16)numericSubsystem.Value;
                mDeviceChipSelect = (Int16)numericChipSelect.Value;
                mNoCheckBeforeBurn = checkBoxNoCheckBeforeBurn.Checked;
                mNoVerifyAfterBurn = checkBoxNoVerify.Checked;
                // Set here, not on buttonOK: Mono closes a modal form as soon as DialogResult is set.
                DialogResult = DialogResult.OK;
            }
        }

        /// <summary>
        /// Each handler re-evaluates all three groups through UpdateControls, which keeps the
        /// enabling rule in one place.
        /// </summary>
        private void checkBoxApplyFlashPio_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        private void checkBoxApplyE2Pio_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        private void checkBoxApplyDeviceId_CheckedChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        /// <summary>
        /// When disposing is true, managed resources are released. The base call then disposes the
        /// form and its child controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates and lays out every control and wires the Load, CheckedChanged and Click
        /// handlers. The Maximum values set here, 63 for PIOs and 15 for subsystem and chip select,
        /// with the default Minimum of 0, give the ranges that Load and the OK casts depend on.
        /// AcceptButton sends Enter through ButtonOK_Click, so validation still runs. CancelButton
        /// maps Escape to Cancel.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(NvsOptionsDialog));
            this.groupFlashPio = new GroupBox();
            this.checkBoxApplyFlashPio = new CheckBox();
            this.numericPioMiso = new NumericUpDown();
            this.labelPioMiso = new Label();
            this.numericPioClock = new NumericUpDown();
            this.labelPioClock = new Label();
            this.groupE2Pio = new GroupBox();
            this.checkBoxApplyE2Pio = new CheckBox();
            this.numericPioWp = new NumericUpDown();
            this.labelPioWp = new Label();
            this.numericPioScl = new NumericUpDown();
            this.labelPioScl = new Label();
            this.numericPioSda = new NumericUpDown();
            this.labelPioSda = new Label();
            this.groupDeviceId = new GroupBox();
            this.checkBoxApplyDeviceId = new CheckBox();
            this.numericChipSelect = new NumericUpDown();
            this.labelChipSelect = new Label();
            this.numericSubsystem = new NumericUpDown();
            this.labelSubsystem = new Label();
            this.buttonOK = new Button();
            this.buttonCancel = new Button();
            this.groupBurnSettings = new GroupBox();
            this.checkBoxNoCheckBeforeBurn = new CheckBox();
            this.checkBoxNoVerify = new CheckBox();
            this.groupFlashPio.SuspendLayout();
            ((ISupportInitialize)(this.numericPioMiso)).BeginInit();
            ((ISupportInitialize)(this.numericPioClock)).BeginInit();
            this.groupE2Pio.SuspendLayout();
            ((ISupportInitialize)(this.numericPioWp)).BeginInit();
            ((ISupportInitialize)(this.numericPioScl)).BeginInit();
            ((ISupportInitialize)(this.numericPioSda)).BeginInit();
            this.groupDeviceId.SuspendLayout();
            ((ISupportInitialize)(this.numericChipSelect)).BeginInit();
            ((ISupportInitialize)(this.numericSubsystem)).BeginInit();
            this.groupBurnSettings.SuspendLayout();
            this.SuspendLayout();
            //
            // groupFlashPio
            //
            this.groupFlashPio.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.groupFlashPio.Controls.Add(this.checkBoxApplyFlashPio);
            this.groupFlashPio.Controls.Add(this.numericPioMiso);
            this.groupFlashPio.Controls.Add(this.labelPioMiso);
            this.groupFlashPio.Controls.Add(this.numericPioClock);
            this.groupFlashPio.Controls.Add(this.labelPioClock);
            this.groupFlashPio.Location = new Point(13, 13);
            this.groupFlashPio.Name = "groupFlashPio";
            this.groupFlashPio.Size = new Size(403, 83);
            this.groupFlashPio.TabIndex = 0;
            this.groupFlashPio.TabStop = false;
            this.groupFlashPio.Text = "Flash PIO Settings";
            //
            // checkBoxApplyFlashPio
            //
            this.checkBoxApplyFlashPio.AutoSize = true;
            this.checkBoxApplyFlashPio.Location = new Point(7, 20);
            this.checkBoxApplyFlashPio.Name = "checkBoxApplyFlashPio";
            this.checkBoxApplyFlashPio.Size = new Size(142, 17);
            this.checkBoxApplyFlashPio.TabIndex = 0;
            this.checkBoxApplyFlashPio.Text = "Apply Flash PIO Settings";
            this.checkBoxApplyFlashPio.UseVisualStyleBackColor = true;
            this.checkBoxApplyFlashPio.CheckedChanged += new EventHandler(this.checkBoxApplyFlashPio_CheckedChanged);
            //
            // numericPioMiso
            //
            this.numericPioMiso.Location = new Point(203, 51);
            this.numericPioMiso.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
            this.numericPioMiso.Name = "numericPioMiso";
            this.numericPioMiso.Size = new Size(49, 20);
            this.numericPioMiso.TabIndex = 4;
            //
            // labelPioMiso
            //
            this.labelPioMiso.AutoSize = true;
            this.labelPioMiso.Location = new Point(166, 53);
            this.labelPioMiso.Name = "labelPioMiso";
            this.labelPioMiso.Size = new Size(34, 13);
            this.labelPioMiso.TabIndex = 3;
            this.labelPioMiso.Text = "MISO";
            //
            // numericPioClock
            //
            this.numericPioClock.Location = new Point(78, 51);
            this.numericPioClock.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
            this.numericPioClock.Name = "numericPioClock";
            this.numericPioClock.Size = new Size(49, 20);
            this.numericPioClock.TabIndex = 2;
            //
            // labelPioClock
            //
            this.labelPioClock.AutoSize = true;
            this.labelPioClock.Location = new Point(33, 53);
            this.labelPioClock.Name = "labelPioClock";
            this.labelPioClock.Size = new Size(42, 13);
            this.labelPioClock.TabIndex = 1;
            this.labelPioClock.Text = "CLOCK";
            //
            // groupE2Pio
            //
            this.groupE2Pio.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.groupE2Pio.Controls.Add(this.checkBoxApplyE2Pio);
            this.groupE2Pio.Controls.Add(this.numericPioWp);
            this.groupE2Pio.Controls.Add(this.labelPioWp);
            this.groupE2Pio.Controls.Add(this.numericPioScl);
            this.groupE2Pio.Controls.Add(this.labelPioScl);
            this.groupE2Pio.Controls.Add(this.numericPioSda);
            this.groupE2Pio.Controls.Add(this.labelPioSda);
            this.groupE2Pio.Location = new Point(13, 113);
            this.groupE2Pio.Name = "groupE2Pio";
            this.groupE2Pio.Size = new Size(403, 83);
            this.groupE2Pio.TabIndex = 1;
            this.groupE2Pio.TabStop = false;
            this.groupE2Pio.Text = "E2 PIO Settings";
            //
            // checkBoxApplyE2Pio
            //
            this.checkBoxApplyE2Pio.AutoSize = true;
            this.checkBoxApplyE2Pio.Location = new Point(7, 20);
            this.checkBoxApplyE2Pio.Name = "checkBoxApplyE2Pio";
            this.checkBoxApplyE2Pio.Size = new Size(130, 17);
            this.checkBoxApplyE2Pio.TabIndex = 0;
            this.checkBoxApplyE2Pio.Text = "Apply E2 PIO Settings";
            this.checkBoxApplyE2Pio.UseVisualStyleBackColor = true;
            this.checkBoxApplyE2Pio.CheckedChanged += new EventHandler(this.checkBoxApplyE2Pio_CheckedChanged);
            //
            // numericPioWp
            //
            this.numericPioWp.Location = new Point(327, 51);
            this.numericPioWp.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
            this.numericPioWp.Name = "numericPioWp";
            this.numericPioWp.Size = new Size(49, 20);
            this.numericPioWp.TabIndex = 6;
            //
            // labelPioWp
            //
            this.labelPioWp.AutoSize = true;
            this.labelPioWp.Location = new Point(280, 53);
            this.labelPioWp.Name = "labelPioWp";
            this.labelPioWp.Size = new Size(44, 13);
            this.labelPioWp.TabIndex = 5;
            this.labelPioWp.Text = "I2C WP";
            //
            // numericPioScl
            //
            this.numericPioScl.Location = new Point(203, 51);
            this.numericPioScl.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
            this.numericPioScl.Name = "numericPioScl";
            this.numericPioScl.Size = new Size(49, 20);
            this.numericPioScl.TabIndex = 4;
            //
            // labelPioScl
            //
            this.labelPioScl.AutoSize = true;
            this.labelPioScl.Location = new Point(154, 53);
            this.labelPioScl.Name = "labelPioScl";
            this.labelPioScl.Size = new Size(46, 13);
            this.labelPioScl.TabIndex = 3;
            this.labelPioScl.Text = "I2C SCL";
            //
            // numericPioSda
            //
            this.numericPioSda.Location = new Point(78, 51);
            this.numericPioSda.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
            this.numericPioSda.Name = "numericPioSda";
            this.numericPioSda.Size = new Size(49, 20);
            this.numericPioSda.TabIndex = 2;
            //
            // labelPioSda
            //
            this.labelPioSda.AutoSize = true;
            this.labelPioSda.Location = new Point(27, 53);
            this.labelPioSda.Name = "labelPioSda";
            this.labelPioSda.Size = new Size(48, 13);
            this.labelPioSda.TabIndex = 1;
            this.labelPioSda.Text = "I2C SDA";
            //
            // groupDeviceId
            //
            this.groupDeviceId.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.groupDeviceId.Controls.Add(this.checkBoxApplyDeviceId);
            this.groupDeviceId.Controls.Add(this.numericChipSelect);
            this.groupDeviceId.Controls.Add(this.labelChipSelect);
            this.groupDeviceId.Controls.Add(this.numericSubsystem);
            this.groupDeviceId.Controls.Add(this.labelSubsystem);
            this.groupDeviceId.Location = new Point(13, 213);
            this.groupDeviceId.Name = "groupDeviceId";
            this.groupDeviceId.Size = new Size(403, 83);
            this.groupDeviceId.TabIndex = 2;
            this.groupDeviceId.TabStop = false;
            this.groupDeviceId.Text = "Device Id Settings";
            //
            // checkBoxApplyDeviceId
            //
            this.checkBoxApplyDeviceId.AutoSize = true;
            this.checkBoxApplyDeviceId.Location = new Point(7, 20);
            this.checkBoxApplyDeviceId.Name = "checkBoxApplyDeviceId";
            this.checkBoxApplyDeviceId.Size = new Size(142, 17);
            this.checkBoxApplyDeviceId.TabIndex = 0;
            this.checkBoxApplyDeviceId.Text = "Apply Device Id Settings";
            this.checkBoxApplyDeviceId.UseVisualStyleBackColor = true;
            this.checkBoxApplyDeviceId.CheckedChanged += new EventHandler(this.checkBoxApplyDeviceId_CheckedChanged);
            //
            // numericChipSelect
            //
            this.numericChipSelect.Location = new Point(203, 51);
            this.numericChipSelect.Maximum = new decimal(new int[] { 15, 0, 0, 0 });
            this.numericChipSelect.Name = "numericChipSelect";
            this.numericChipSelect.Size = new Size(49, 20);
            this.numericChipSelect.TabIndex = 4;
            //
            // labelChipSelect
            //
            this.labelChipSelect.AutoSize = true;
            this.labelChipSelect.Location = new Point(139, 53);
            this.labelChipSelect.Name = "labelChipSelect";
            this.labelChipSelect.Size = new Size(61, 13);
            this.labelChipSelect.TabIndex = 3;
            this.labelChipSelect.Text = "Chip Select";
            //
            // numericSubsystem
            //
            this.numericSubsystem.Location = new Point(78, 51);
            this.numericSubsystem.Maximum = new decimal(new int[] { 15, 0, 0, 0 });
            this.numericSubsystem.Name = "numericSubsystem";
            this.numericSubsystem.Size = new Size(49, 20);
            this.numericSubsystem.TabIndex = 2;
            //
            // labelSubsystem
            //
            this.labelSubsystem.AutoSize = true;
            this.labelSubsystem.Location = new Point(17, 53);
            this.labelSubsystem.Name = "labelSubsystem";
            this.labelSubsystem.Size = new Size(58, 13);
            this.labelSubsystem.TabIndex = 1;
            this.labelSubsystem.Text = "Subsystem";
            //
            // buttonOK
            //
            this.buttonOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonOK.Location = new Point(248, 407);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new Size(75, 23);
            this.buttonOK.TabIndex = 3;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new EventHandler(this.ButtonOK_Click);
            //
            // buttonCancel
            //
            this.buttonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.buttonCancel.DialogResult = DialogResult.Cancel;
            this.buttonCancel.Location = new Point(341, 407);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new Size(75, 23);
            this.buttonCancel.TabIndex = 4;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            //
            // groupBurnSettings
            //
            this.groupBurnSettings.Controls.Add(this.checkBoxNoCheckBeforeBurn);
            this.groupBurnSettings.Controls.Add(this.checkBoxNoVerify);
            this.groupBurnSettings.Location = new Point(13, 313);
            this.groupBurnSettings.Name = "groupBurnSettings";
            this.groupBurnSettings.Size = new Size(403, 83);
            this.groupBurnSettings.TabIndex = 5;
            this.groupBurnSettings.TabStop = false;
            this.groupBurnSettings.Text = "Burn Options";
            //
            // checkBoxNoCheckBeforeBurn
            //
            this.checkBoxNoCheckBeforeBurn.AutoSize = true;
            this.checkBoxNoCheckBeforeBurn.Location = new Point(17, 36);
            this.checkBoxNoCheckBeforeBurn.Name = "checkBoxNoCheckBeforeBurn";
            this.checkBoxNoCheckBeforeBurn.Size = new Size(173, 17);
            this.checkBoxNoCheckBeforeBurn.TabIndex = 1;
            this.checkBoxNoCheckBeforeBurn.Text = "Assume Flash is already erased";
            this.checkBoxNoCheckBeforeBurn.UseVisualStyleBackColor = true;
            //
            // checkBoxNoVerify
            //
            this.checkBoxNoVerify.AutoSize = true;
            this.checkBoxNoVerify.Location = new Point(235, 36);
            this.checkBoxNoVerify.Name = "checkBoxNoVerify";
            this.checkBoxNoVerify.Size = new Size(125, 17);
            this.checkBoxNoVerify.TabIndex = 0;
            this.checkBoxNoVerify.Text = "Skip Verify after Burn";
            this.checkBoxNoVerify.UseVisualStyleBackColor = true;
            //
            // NvsOptionsDialog
            //
            this.AcceptButton = this.buttonOK;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new Size(428, 442);
            this.Controls.Add(this.groupBurnSettings);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.groupDeviceId);
            this.Controls.Add(this.groupE2Pio);
            this.Controls.Add(this.groupFlashPio);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Icon = ((Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "NvsOptionsDialog";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Advanced NVS Settings";
            this.Load += new EventHandler(this.NvsOptionsDialog_Load);
            this.groupFlashPio.ResumeLayout(false);
            this.groupFlashPio.PerformLayout();
            ((ISupportInitialize)(this.numericPioMiso)).EndInit();
            ((ISupportInitialize)(this.numericPioClock)).EndInit();
            this.groupE2Pio.ResumeLayout(false);
            this.groupE2Pio.PerformLayout();
            ((ISupportInitialize)(this.numericPioWp)).EndInit();
            ((ISupportInitialize)(this.numericPioScl)).EndInit();
            ((ISupportInitialize)(this.numericPioSda)).EndInit();
            this.groupDeviceId.ResumeLayout(false);
            this.groupDeviceId.PerformLayout();
            ((ISupportInitialize)(this.numericChipSelect)).EndInit();
            ((ISupportInitialize)(this.numericSubsystem)).EndInit();
            this.groupBurnSettings.ResumeLayout(false);
            this.groupBurnSettings.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
