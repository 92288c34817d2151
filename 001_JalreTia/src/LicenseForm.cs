/*
 * Runs a license dialog and the static checks behind it, keeping license state as encrypted
 * strings spread over values under HKEY_CLASSES_ROOT\MSWM and a LocalMachine settings key. On load
 * the form decrypts a stored user ID and asks Licensing.GenTN for a 25-character serial, which it
 * shows read-only. The OK button sends the typed 25-digit key with that serial to
 * Licensing.CheckNumber and, on success, rewrites the values that GetLicenseStatus later reads.
 * GetLicenseStatus reassembles those values, tells a registered record from a trial record, counts
 * trial uses and returns -2, -1, 0, 1 or 2. The static field ln and the static timer hkTimer link
 * these paths: once either path starts the timer, CheckHK runs every 15 minutes against the key
 * held in ln.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;
using System.Text;
using Microsoft.Win32;
using JalreTia;
using Telbebex.Common;

namespace JalreTia
{
	/// <summary>
	/// Form with five license-number boxes (txtLN1 to txtLN5) and five read-only serial boxes
	/// (txtSN1 to txtSN5); the static members are used without showing the form.
	/// </summary>
	public class LicenseForm : System.Windows.Forms.Form
	{
		/// <summary>
		/// Shared by every instance and by the static methods. Its Tick handler is attached only
		/// when the timer is found disabled, and the code here never disables it, so at most one
		/// subscription is added. The interval set later is 900000 ms, which is 15 minutes.
		/// </summary>
		public static System.Windows.Forms.Timer hkTimer = new System.Windows.Forms.Timer();
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Panel contentPanel;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label lblLicenseNumber;
		private System.Windows.Forms.Label lblSerialNumber;
		private System.Windows.Forms.TextBox txtLN5;
		private System.Windows.Forms.TextBox txtLN4;
		private System.Windows.Forms.TextBox txtLN3;
		private System.Windows.Forms.TextBox txtLN2;
		private System.Windows.Forms.TextBox txtLN1;
		private System.Windows.Forms.TextBox txtSN5;
		private System.Windows.Forms.TextBox txtSN4;
		private System.Windows.Forms.TextBox txtSN3;
		private System.Windows.Forms.TextBox txtSN2;
		private System.Windows.Forms.TextBox txtSN1;
		private System.Windows.Forms.Label lblHyphen4;
		private System.Windows.Forms.Label lblHyphen3;
		private System.Windows.Forms.Label lblHyphen2;
		private System.Windows.Forms.Label lblHyphen1;
		private System.Windows.Forms.Label lblHyphen8;
		private System.Windows.Forms.Label lblHyphen7;
		private System.Windows.Forms.Label lblHyphen6;
		private System.Windows.Forms.Label lblHyphen5;
		private System.Windows.Forms.Label lblPrompt;
		private System.Windows.Forms.Label lblHeader;
		
		/// <summary>
		/// Key checked by CheckHK. btnOK_Click sets it to the typed key and GetLicenseStatus sets
		/// it to the decrypted stored key, so whichever ran last decides what the timer checks.
		/// </summary>
		public static string ln = "";
		/// <summary>
		/// Passed on to CheckNumber. When true, btnOK_Click leaves the stored key value untouched
		/// and writes only the other values.
		/// </summary>
		private bool update = false;
		private System.ComponentModel.IContainer components = null;

		private void Translate()
		{
			btnCancel.Text = GlobalData.TranslateManager.Localize("licCancel");
			lblHeader.Text = GlobalData.TranslateManager.Localize("licHeader");
			lblLicenseNumber.Text = GlobalData.TranslateManager.Localize("licNumber");
			lblPrompt.Text = GlobalData.TranslateManager.Localize("licPrompt");
			lblSerialNumber.Text = GlobalData.TranslateManager.Localize("licSNumber");
		}

        /// <summary>
        /// Chaining to the parameterless constructor builds the controls first; the flag is read
        /// only later, in btnOK_Click.
        /// </summary>
        public LicenseForm(bool update)
            : this()
        {
            this.update = update;
        }

		public LicenseForm()
		{
			InitializeComponent();
			// Must follow InitializeComponent, because it writes localized text into controls
			// created there and replaces the resource text applied to them.
			Translate();
		}

        /// <summary>
        /// Rebuilds the user ID from two registry halves and derives the serial shown to the user.
        /// It then wires the per-box focus and key handlers.
        /// </summary>
        private void LicenseForm_Load(object sender, System.EventArgs e)
        {
            Licensing l = new Licensing();

            string LN = null;
            // CreateSubKey opens the key or creates it empty, so a missing key yields null values
            // instead of an exception.
            RegistryKey k = Registry.ClassesRoot.CreateSubKey(
                @"MSWM\Common\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
            RegistryKey k1 = Registry.ClassesRoot.CreateSubKey(
                @"MSWM\Common\{CF09A789-A168-400B-87B7-269FA26A0620}");
            // Both halves must exist. The encrypted record was cut at its midpoint when written,
            // so only the two halves joined in this order decrypt.
            if (k.GetValue("Callback") != null && k1.GetValue("Callback") != null)
            {
                try
                {
                    string s4 = k.GetValue("Callback").ToString() +
                        k1.GetValue("Callback").ToString();
                    // The code treats the result "Bad Data" as a failed decryption and leaves LN
                    // null in that case.
                    string s = Telbebex.Common.Crypto.DecryptText(s4);
                    if (s != "Bad Data")
                    {
                        // The prefix built here is 9 characters long. long.Parse only checks that
                        // the rest is numeric; a non-number throws into the empty catch and leaves
                        // LN null.
                        long.Parse(s.Substring(("LN" + "um" + "ber: ").Length));
                        LN = s.Substring(("LN" + "um" + "ber: ").Length);
                    }
                }
                catch
                {
                }
            }
            else
            {
                // Application.Exit returns to this method, so the Close calls and the serial step
                // below still run.
                MessageBox.Show("Invalid user ID", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }
            k.Close();
            k1.Close();
            
            try
            {
                // The split below needs at least 25 characters from GenTN; a shorter result or any
                // exception lands in the catch. For example, a 25-character result is cut into
                // groups at offsets 0, 5, 10, 15 and 20.
                string s2 = l.GenTN(LN);
                txtSN1.Text = s2.Substring(0, 5);
                txtSN2.Text = s2.Substring(5, 5);
                txtSN3.Text = s2.Substring(10, 5);
                txtSN4.Text = s2.Substring(15, 5);
                txtSN5.Text = s2.Substring(20, 5);
            }
            catch
            {
                MessageBox.Show("Invalid user ID", "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }
            

                
            // The serial boxes are read-only, and moving focus into one pushes it on to the OK
            // button.
            txtSN1.GotFocus += new System.EventHandler(txtLN_GotFocus);
            txtSN2.GotFocus += new System.EventHandler(txtLN_GotFocus);
            txtSN3.GotFocus += new System.EventHandler(txtLN_GotFocus);
            txtSN4.GotFocus += new System.EventHandler(txtLN_GotFocus);
            txtSN5.GotFocus += new System.EventHandler(txtLN_GotFocus);

            // Typing a fifth character into boxes 1 to 4 moves focus to the next box.
            // InitializeComponent also attaches txt_KeyDown to these boxes, so both KeyDown
            // handlers run for each key.
            txtLN1.TextChanged += new System.EventHandler(txtLN1_TextChanged);
            txtLN2.TextChanged += new System.EventHandler(txtLN2_TextChanged);
            txtLN3.TextChanged += new System.EventHandler(txtLN3_TextChanged);
            txtLN4.TextChanged += new System.EventHandler(txtLN4_TextChanged);

            // Backspace in an empty box moves focus back one box. Box 1 gets no such handler
            // because no box comes before it.
            txtLN2.KeyDown += new System.Windows.Forms.KeyEventHandler(txtLN2_KeyDown);
            txtLN3.KeyDown += new System.Windows.Forms.KeyEventHandler(txtLN3_KeyDown);
            txtLN4.KeyDown += new System.Windows.Forms.KeyEventHandler(txtLN4_KeyDown);
            txtLN5.KeyDown += new System.Windows.Forms.KeyEventHandler(txtLN5_KeyDown);
        }

        private void txtLN_GotFocus(object sender, System.EventArgs e)
        {
            btnOK.Focus();
        }

        private void txtLN1_TextChanged(object sender, System.EventArgs e)
        {
            if (txtLN1.Text.Length == 5)
                txtLN2.Focus();
        }

        private void txtLN2_TextChanged(object sender, System.EventArgs e)
        {
            if (txtLN2.Text.Length == 5)
                txtLN3.Focus();
        }

        private void txtLN3_TextChanged(object sender, System.EventArgs e)
        {
            if (txtLN3.Text.Length == 5)
                txtLN4.Focus();
        }

        private void txtLN4_TextChanged(object sender, System.EventArgs e)
        {
            if (txtLN4.Text.Length == 5)
                txtLN5.Focus();
        }

        private void txtLN2_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (txtLN2.Text.Length == 0 && e.KeyCode == System.Windows.Forms.Keys.Back)
                txtLN1.Focus();
        }

        private void txtLN3_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (txtLN3.Text.Length == 0 && e.KeyCode == System.Windows.Forms.Keys.Back)
                txtLN2.Focus();
        }

        private void txtLN4_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (txtLN4.Text.Length == 0 && e.KeyCode == System.Windows.Forms.Keys.Back)
            {
                txtLN3.Focus();
            }
        }

        private void txtLN5_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Return in the last box runs the OK logic directly, and the key is marked handled.
            if (e.KeyCode == System.Windows.Forms.Keys.Return)
            {
                e.Handled = true;
                btnOK.Focus();
                btnOK_Click(sender, new EventArgs());
            }
            else if (txtLN5.Text.Length == 0 && e.KeyCode == System.Windows.Forms.Keys.Back)
                txtLN4.Focus();
        }

        /// <summary>
        /// Filters keys for all ten boxes. Editing keys, navigation keys and any Control
        /// combination pass; every other key passes only if it is a digit.
        /// </summary>
        private void txt_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyData != Keys.Return &&
                e.KeyData != Keys.Escape &&
                e.KeyData != Keys.Back &&
                e.KeyData != Keys.Delete &&
                e.KeyData != Keys.Up &&
                e.KeyData != Keys.Down &&
                e.KeyData != Keys.Left &&
                e.KeyData != Keys.Right &&
                e.KeyData != Keys.Home &&
                e.KeyData != Keys.End &&
                e.KeyData != Keys.Insert &&
                !e.Control)
            {
                // KeyData includes modifier bits, so only an unmodified digit falls in 48-57 (the
                // top-row digit keys) or 96-105 (the keypad digits). Shift+5, for example, has a
                // larger value and is suppressed. Control combinations pass above, so pasted text
                // is not filtered here.
                if (((int)e.KeyData < 48 || (int)e.KeyData > 57)&&
                    ((int)e.KeyData < 96 || (int)e.KeyData > 105))
                {
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                }
            }
        }

        /// <summary>
        /// Validates the typed key with Licensing.CheckNumber and, if it is accepted, rewrites the
        /// registered-state values read by GetLicenseStatus.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            string key;
            key = "";
            key += txtLN1.Text.ToString();
            key += txtLN2.Text.ToString();
            key += txtLN3.Text.ToString();
            key += txtLN4.Text.ToString();
            key += txtLN5.Text.ToString();
            // Only the total length is checked. Five full boxes give 5 × 5 = 25, but boxes of 4,
            // 6, 5, 5 and 5 characters would also pass.
            if (key.Length != 25)
            {
				MessageBox.Show(GlobalData.TranslateManager.Localize("MB_INVALID_REG_NUMBER"), 
								GlobalData.TranslateManager.Localize("MBC_ATTENTION"), 
								MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else
            {
                Cursor.Current = Cursors.WaitCursor;
                Cursor.Show();
                Licensing l = new Licensing();
                // The serial is rebuilt from the read-only boxes filled in LicenseForm_Load, so it
                // matches what GenTN produced.
                string SN = txtSN1.Text.ToString() +
                            txtSN2.Text.ToString() +
                            txtSN3.Text.ToString() +
                            txtSN4.Text.ToString() +
                            txtSN5.Text.ToString();
                bool is_ok = false;
                try
                {
                    System.Threading.Thread.Sleep(100);
                    // The check succeeds only if CheckNumber returns the serial itself; any other
                    // value, or an exception, counts as failure.
                    is_ok = l.CheckNumber(key, SN, update) == SN;
                }
                catch
                {
                    is_ok = false;
                }
                if (is_ok)
                {
                    // Parent key for all the MSWM values below; each child key is closed right
                    // after it is written.
                    RegistryKey HKCR = Registry.ClassesRoot.CreateSubKey(@"MSWM");
                    RegistryKey reg = HKCR.CreateSubKey(@"MP3\CLSID");
                    reg.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
                    reg.Close();
                    string MegaString;
                    // Removing the first dot after index 3 turns "3.07.022" into "3.07022", so the
                    // marker ends "Registered v.3.07022". GetLicenseStatus builds the same string
                    // to compare against.
                    string StringToSave = "{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} " +
                        "Registered v." + "3.07.022".Remove(
                        "3.07.022".IndexOf('.', 3), 1);

                    string StringToEncrypt = Telbebex.Common.Crypto.EncryptText(StringToSave);
                    MegaString = StringToEncrypt;

                    reg = HKCR.CreateSubKey(@"AVI\CLSID");
                    reg.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
                    // The encrypted marker is cut at Length / 2: this value takes the second half
                    // and a value written further down takes the first. For example, a
                    // 45-character ciphertext splits into 22 and 23 characters, and
                    // GetLicenseStatus joins them first half, then second.
                    reg.SetValue("Manipulator", MegaString.Substring(MegaString.Length / 2));
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText("{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
                    reg = HKCR.CreateSubKey(@"Common\{A630AF48-50FA-4297-B9AC-94C224529A69}");
                    reg.SetValue("Callback", MegaString);
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText(key);
                    reg = HKCR.CreateSubKey(@"Common\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
                    // In update mode the key stored by the earlier registration is kept.
                    if (!update)
                        reg.SetValue("Callback", MegaString);
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText("{56CE3633-C66B-4614-B2BB-D566C00EDE9F}");
                    reg = HKCR.CreateSubKey(@"Common\{294936C7-955F-4026-A723-B9820AB929CC}");
                    reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText("{C8BEECF9-A21A-41D0-9342-7BD5D2AD9120}");
                    reg = HKCR.CreateSubKey(@"Common\{44004A91-B552-423F-8EAB-758878B65DDB}");
                    reg.SetValue("Callback", MegaString);
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText("{BE2B7460-C3B0-4413-B708-59DF1CC23AF1}");
                    reg = HKCR.CreateSubKey(@"Common\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
                    reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
                    reg.Close();

                    // First half of the same marker ciphertext whose second half went to
                    // Manipulator above.
                    MegaString = StringToEncrypt.Substring(0, StringToEncrypt.Length / 2);
                    reg = HKCR.CreateSubKey(@"Common\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
                    reg.SetValue("Callback", MegaString);
                    reg.Close();

                    MegaString = Telbebex.Common.Crypto.EncryptText("{F748CBC1-F046-4342-A2DA-2AE00F057C68}");
                    reg = HKCR.CreateSubKey(@"Common\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
                    reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
                    reg.Close();

                    // The result of ExtractUserID is stored behind the 9-character prefix that
                    // LicenseForm_Load and GetLicenseStatus strip off and parse as a number. The
                    // ciphertext is split across the two keys those methods read.
                    MegaString = Telbebex.Common.Crypto.EncryptText("LN" + "um" + "ber: " + l.ExtractUserID(key, SN));
                    reg = HKCR.CreateSubKey(@"Common\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
                    reg.SetValue("Callback", MegaString.Substring(0, MegaString.Length / 2));
                    reg.Close();
                    reg = HKCR.CreateSubKey(@"Common\{CF09A789-A168-400B-87B7-269FA26A0620}");
                    reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
                    reg.Close();

                    HKCR.Close();

                    // Re-encrypts the second half of the marker ciphertext. The five 2-character
                    // slices below start at offsets 0, 5, 7, 3 and 2, so MetaStrings must be at
                    // least 9 characters long. GetLicenseStatus only checks that Meta1 to Meta6
                    // exist.
                    string MetaStrings = Telbebex.Common.Crypto.EncryptText(
                        StringToEncrypt.Substring(StringToEncrypt.Length / 2));

                    RegistryKey HKLM = Registry.LocalMachine.CreateSubKey(@"Software\Telbebex\Utility Center");
                    HKLM.SetValue("ServerState", true, Microsoft.Win32.RegistryValueKind.DWord);
                    HKLM.SetValue("AutoStartServer", true, Microsoft.Win32.RegistryValueKind.DWord);
                    HKLM.SetValue("HiddenState", 3, Microsoft.Win32.RegistryValueKind.DWord);
                    HKLM.SetValue("Meta1", "ASH" + MetaStrings.Substring(0, 2));
                    HKLM.SetValue("Meta2", "BSH" + MetaStrings.Substring(5, 2));
                    HKLM.SetValue("Meta3", "FFH" + MetaStrings.Substring(7, 2));
                    HKLM.SetValue("Meta4", "GVC" + MetaStrings.Substring(3, 2));
                    HKLM.SetValue("Meta5", "EQS" + MetaStrings.Substring(2, 2));
                    HKLM.SetValue("Meta6", "AFRd+");
                    HKLM.Close();

                    // sqr starts as the current-culture string of π. Only if bLogSqr turns it into
                    // the current-culture string of 2π is the key kept in ln and the timer
                    // started.
                    string sqr = (Math.PI).ToString();
                    l.bLogSqr(key, ref sqr);
                    if (sqr == (2 * Math.PI).ToString())
                    {
                        // If the gate fails, ln keeps any value from an earlier GetLicenseStatus
                        // call.
                        ln = key;
                        if (!hkTimer.Enabled)
                        {
                            hkTimer.Interval = 900000;
                            hkTimer.Enabled = true;
                            hkTimer.Tick += new EventHandler(hkTimer_Tick);
                        }
                    }

					MessageBox.Show(GlobalData.TranslateManager.Localize("MB_REG_SUCCESSFUL"), 
									GlobalData.TranslateManager.Localize("MBC_INFORMATION"), 
									MessageBoxButtons.OK, MessageBoxIcon.Information);

                    // Setting DialogResult to OK lets a ShowDialog caller, such as CheckHK, see
                    // the success.
                    this.DialogResult = DialogResult.OK;
                    this.Close();
                }
                else
                {
					MessageBox.Show(GlobalData.TranslateManager.Localize("MB_INVALID_REG_NUMBER"), 
									GlobalData.TranslateManager.Localize("MBC_ATTENTION"), 
									MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                Cursor.Current = Cursors.Default;
                Cursor.Hide();
            }
        }

        /// <summary>
        /// Runs every 15 minutes once the timer is started. The result is discarded here because
        /// CheckHK itself prompts or exits on failure.
        /// </summary>
        private static void hkTimer_Tick(object sender, EventArgs e)
        {
            CheckHK();
        }

		/// <summary>
		/// Same status check for callers that do not need the user ID.
		/// </summary>
		public static int GetLicenseStatus()
		{
            string s = "";
            return GetLicenseStatus(ref s);
		}

		/// <summary>
		/// Reads the license values written by WriteDefaults or btnOK_Click and classifies the
		/// record. It returns -2 for partial, undecryptable, too old or unknown data, -1 for an
		/// expired trial, and 0 for a running or newly started trial. A registered record returns 1
		/// when CheckHK passes and 2 when it does not. On the registered paths, userID receives a
		/// reordered form of the stored user ID.
		/// </summary>
		public static int GetLicenseStatus(ref string userID)
		{
            RegistryKey HKLM = Registry.LocalMachine.CreateSubKey(@"Software\Telbebex\Utility Center");
            int ServerState;
            if (HKLM.GetValue("ServerState") != null)
            {
                ServerState = (int)HKLM.GetValue("ServerState");
            }
            
            int AutoStartServer;
            if (HKLM.GetValue("AutoStartServer") != null)
            {
                AutoStartServer = (int)HKLM.GetValue("AutoStartServer");
            }

            int HiddenState;
            if (HKLM.GetValue("HiddenState") != null)
            {
                HiddenState = (int)HKLM.GetValue("HiddenState");
            }
			string Meta1 = (string)HKLM.GetValue("Meta1");
			string Meta2 = (string)HKLM.GetValue("Meta2");
			string Meta3 = (string)HKLM.GetValue("Meta3");
			string Meta4 = (string)HKLM.GetValue("Meta4");
            string Meta5 = (string)HKLM.GetValue("Meta5");
            string Meta6 = (string)HKLM.GetValue("Meta6");
			HKLM.Close();

			// CreateSubKey creates any missing key empty, so the reads below return null instead
			// of throwing.
			RegistryKey HKR = Registry.ClassesRoot.CreateSubKey(@"MSWM");

			RegistryKey reg = HKR.CreateSubKey(@"MP3\CLSID");
			string S1 = (string)reg.GetValue("Ref");
			reg.Close();

			reg = HKR.CreateSubKey(@"AVI\CLSID");
			string S2 = (string)reg.GetValue("Ref");
			string S3 = (string)reg.GetValue("Manipulator");
			reg.Close();

			reg = HKR.CreateSubKey(@"Common\{A630AF48-50FA-4297-B9AC-94C224529A69}");
			string S4 = (string)reg.GetValue("Callback");
			reg.Close();

			reg = HKR.CreateSubKey(@"Common\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
			string S5 = (string)reg.GetValue("Callback");
			reg.Close();

			reg = HKR.CreateSubKey(@"Common\{294936C7-955F-4026-A723-B9820AB929CC}");
			string S6 = (string)reg.GetValue("Callback");
			reg.Close();

            reg = HKR.CreateSubKey(@"Common\{44004A91-B552-423F-8EAB-758878B65DDB}");
            string S7 = (string)reg.GetValue("Callback");
            reg.Close();

            reg = HKR.CreateSubKey(@"Common\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
			string S8 = (string)reg.GetValue("Callback");
			reg.Close();

			reg = HKR.CreateSubKey(@"Common\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
			string S9 = (string)reg.GetValue("Callback");
			reg.Close();

			reg = HKR.CreateSubKey(@"Common\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
			string S10 = (string)reg.GetValue("Callback");
			reg.Close();

			HKR.Close();

            // If all fifteen checked values are present, the record already exists. If only some
            // are present, the record is treated as damaged and -2 is returned. If none are
            // present, this is a first run: WriteDefaults writes a fresh trial and 0 is returned.
            if (Meta1 == null ||
                    Meta2 == null ||
                    Meta3 == null ||
                    Meta4 == null ||
                    Meta5 == null ||
                    Meta6 == null ||
                    S1 == null ||
                    S3 == null ||
                    S4 == null ||
                    S5 == null ||
                    S6 == null ||
                    S7 == null ||
                    S8 == null ||
                    S9 == null ||
                    S10 == null)
            {
                if (Meta1 != null ||
                    Meta2 != null ||
                    Meta3 != null ||
                    Meta4 != null ||
                    Meta5 != null ||
                    Meta6 != null ||
                    S1 != null ||
                    S3 != null ||
                    S4 != null ||
                    S5 != null ||
                    S6 != null ||
                    S7 != null ||
                    S8 != null ||
                    S9 != null ||
                    S10 != null)
                {
                    return -2;
                }
                else
                {
                    WriteDefaults();
                    return 0;
                }
            }
            else
            {
                // S9 holds the first half and S3 the second half of the same ciphertext, so they
                // are joined in that order before decrypting.
                string res = Telbebex.Common.Crypto.DecryptText(S9 + S3);
                // S5 holds the license key, encrypted whole by btnOK_Click.
                ln = Telbebex.Common.Crypto.DecryptText(S5);
                string date;
                // Must be built exactly as in btnOK_Click so that a record written by this version
                // compares equal.
                date = "{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} " +
                    "Registered v." + "3.07.022".Remove("3.07.022".IndexOf('.', 3), 1);

                if (res == "Bad Data")
                {
                    return -2;
                }
                else if (res == date)
                {
                    Licensing l = new Licensing();
                    RegistryKey KUN =
                        Registry.ClassesRoot.CreateSubKey(
                        @"MSWM\Common\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
                    RegistryKey KUN1 =
                        Registry.ClassesRoot.CreateSubKey(
                        @"MSWM\Common\{CF09A789-A168-400B-87B7-269FA26A0620}");
                    if (KUN.GetValue("Callback") != null &&
                        KUN1.GetValue("Callback") != null)
                    {
                        try
                        {
                            string s4 = KUN.GetValue("Callback").ToString() +
                                KUN1.GetValue("Callback").ToString();
                            string s = Telbebex.Common.Crypto.DecryptText(s4);
                            if (s != "Bad Data")
                            {
                                long.Parse(s.Substring(("LN" + "um" + "ber: ").Length));
                                userID = s.Substring(("LN" + "um" + "ber: ").Length);
                            }
                            // Reorders the six digits, taking positions 5, 2, 3, 0, 4 and 1, so
                            // "123456" becomes "634152". With fewer than six characters Substring
                            // throws into the empty catch, and userID keeps whatever was assigned
                            // before.
                            userID = userID.Substring(5, 1) +
                                userID.Substring(2, 1) +
                                userID.Substring(3, 1) +
                                userID.Substring(0, 1) +
                                userID.Substring(4, 1) +
                                userID.Substring(1, 1);
                        }
                        catch
                        {
                        }
                    }
                    KUN.Close();
                    KUN1.Close();

                    // ln equal to "Bad Data" means S5 did not decrypt, so the record counts as not
                    // registered.
                    if (ln == "Bad Data")
                        return 2;
                    
                    // Same π/2π gate as in btnOK_Click. Only when it passes is the timer started
                    // and CheckHK run at once, and CheckHK's result chooses between 1 and 2.
                    string ksqr = (Math.PI).ToString();
                    l.bLogSqr(ln, ref ksqr);
                    bool HKok = false;
                    if (ksqr == (2 * Math.PI).ToString())
                    {
                        if (!hkTimer.Enabled)
                        {
                            hkTimer.Interval = 900000;
                            hkTimer.Enabled = true;
                            hkTimer.Tick += new EventHandler(hkTimer_Tick);
                        }
                        HKok = CheckHK();
                    }
                    if (HKok)
                        return 1; //registered
                    else
                        return 2; //not registered
                }
                else if (res.IndexOf("{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} Registered v.") != -1)
                {
                    string s1 = res.Substring("{02D917E3-C6E1-4878-8ECF-6D2947E82F7E} ".Length + "Registered v.".Length);
                    double result1 = 0;
                    try
                    {
                        result1 = Double.Parse(s1, CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        // Return to error;
					}
					// A failed parse leaves result1 at 0, which is rejected.
					if (result1 == 0)
					{
						// error detected return to error
						return -2;
					}
					else
					{
                        // The minimum "3.07.001" becomes 3.07001. A stored 3.0605, for example,
                        // falls below it and returns -2, while 3.07022 passes.
                        if (result1 < Double.Parse("3.07.001".Remove("3.07.001".IndexOf('.', 3), 1), CultureInfo.InvariantCulture))
						{
							// Old program version return error
							return -2;
						}
						else
						{
							//return OK 
							RegistryKey KUN = 
								Registry.ClassesRoot.CreateSubKey(
								@"MSWM\Common\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
                            RegistryKey KUN1 =
                                Registry.ClassesRoot.CreateSubKey(
                                @"MSWM\Common\{CF09A789-A168-400B-87B7-269FA26A0620}");
							if (KUN.GetValue("Callback") != null &&
                                KUN1.GetValue("Callback") != null)
							{
								try
								{
                                    string s4 = KUN.GetValue("Callback").ToString() +
                                        KUN1.GetValue("Callback").ToString();
                                    string s =
                                        Telbebex.Common.Crypto.DecryptText(s4);
                                    if (s != "Bad Data")
									{
                                        long.Parse(s.Substring(("LN" + "um" + "ber: ").Length));
                                        userID = s.Substring(("LN" + "um" + "ber: ").Length);
									}
                                    // Same six-digit reordering as in the same-version branch;
                                    // short IDs fall into the empty catch.
                                    userID = userID.Substring(5, 1) +
                                        userID.Substring(2, 1) +
                                        userID.Substring(3, 1) +
                                        userID.Substring(0, 1) +
                                        userID.Substring(4, 1) +
                                        userID.Substring(1, 1);
                                }
								catch
								{
								}
							}
							KUN.Close();
                            KUN1.Close();

							// From here on this mirrors the same-version branch: a key that did
							// not decrypt gives 2, otherwise the π/2π gate and CheckHK decide.
							if (ln == "Bad Data")
								return 2; //not registered
							else
							{
								Licensing l = new Licensing();
								
								string sqr = (Math.PI).ToString();
								l.bLogSqr(ln, ref sqr);
								bool HKok = false;
								if (sqr == (2 * Math.PI).ToString())
								{
									if (!hkTimer.Enabled)
									{
                                        hkTimer.Interval = 900000;
										hkTimer.Enabled = true;
										hkTimer.Tick += new EventHandler(hkTimer_Tick);
									}
									HKok = CheckHK();
								}
								if (HKok)
									return 1; //registered
								else
									return 2; //not registered
							}
						}
					}
				}
				else if (res.IndexOf("Nolicense") != -1)
				{
					string date3;
					// Positions 3 and 12 hold the month digits, 15 and 29 the day digits, and 6,
					// 8, 32 and 26 the year digits, giving "MM/dd/yyyy". The invariant culture
					// reads it month first, so month 3 and day 7 produce a string starting
					// "03/07/". A text shorter than 33 characters makes Substring throw here,
					// outside any try, and the exception leaves this method.
					date3 = res.Substring(3, 1) + 
                        res.Substring(12, 1) + "/" + 
                        res.Substring(15,1) + 
                        res.Substring(29, 1) + "/" + 
                        res.Substring(6, 1) + 
                        res.Substring(8, 1) + 
                        res.Substring(32, 1) + 
                        res.Substring(26, 1);
                    DateTime dt;
                    try
                    {
                        dt = DateTime.Parse(date3, CultureInfo.InvariantCulture);
                    }
                    catch
                    {
                        return -2;
                    }

                    // Positions 11 and 21 hold the tens and units of the use counter.
                    // WriteDefaults starts it at "01", or at "61" for an expired trial.
                    date3 = res.Substring(11, 1) + res.Substring(21, 1);
                    int mngr;
                    try
                    {
                        mngr = int.Parse(date3);
                    }
                    catch
                    {
                        return -2;
                    }

                    // The trial stays open for 30 days from the stored date and while the counter
                    // is below 60. Starting from 1, the calls made at counts 1 to 59 succeed and
                    // the next one returns -1. Every successful call in this branch raises the
                    // counter, so it counts status checks rather than days.
                    if (DateTime.Now.Date <= dt.AddDays(30) && mngr < 60)
					{
                        mngr++;
                        // Works on a copy of the decrypted text so that only the two counter
                        // characters change.
                        StringBuilder sb = new StringBuilder(res);
                        // Writes the new count back as two digits; for example, 9 becomes 10,
                        // which puts '1' at position 11 and '0' at position 21.
                        sb[11] = (char)('0' + mngr / 10);
                        sb[21] = (char)('0' + mngr % 10);
                        // Re-encrypted and split at its midpoint into the same two values that S3
                        // and S9 are read from.
                        string temp = Telbebex.Common.Crypto.EncryptText(sb.ToString());

                        HKR = Registry.ClassesRoot.CreateSubKey(@"MSWM");
                        reg = HKR.CreateSubKey(@"AVI\CLSID");
                        reg.SetValue("Manipulator", temp.Substring(temp.Length / 2));
                        reg.Close();

                        reg = HKR.CreateSubKey(@"Common\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
                        reg.SetValue("Callback", temp.Substring(0, temp.Length / 2));
                        reg.Close();

                        // Resets Meta1 to Meta6 to the same fixed strings that WriteDefaults
                        // writes.
                        HKLM = Registry.LocalMachine.CreateSubKey(@"Software\Telbebex\Utility Center");
                        HKLM.SetValue("Meta1", "DFW12");
                        HKLM.SetValue("Meta2", "S+e41");
                        HKLM.SetValue("Meta3", "WjK2E");
                        HKLM.SetValue("Meta4", "q0L87");
                        HKLM.SetValue("Meta5", "DP3Yt");
                        HKLM.SetValue("Meta6", "Ao2F+");
                        HKLM.Close();

						return 0;
					}
					else //TIME OUT REACHED RETURN ERROR
					{
						// Reached when the 30 days have passed, when the counter has reached 60,
						// or when an expired default record (counter 61) was written.
						return -1;
					}
				}
                else
					return -2;
			}
		}

        /// <summary>
        /// Runs from hkTimer_Tick and from the registered branches of GetLicenseStatus, and reads
        /// the static ln.
        /// </summary>
        private static bool CheckHK()
        {
            bool AvirIT = false;
            Licensing l = new Licensing();
            try
			{
                // Passes only if CheckNumber returns the fixed value it was given. Otherwise the
                // user is asked: No exits the application, and Yes opens a new LicenseForm
                // modally, where Cancel also exits. Any exception leads to the same prompt in the
                // catch.
                if (l.CheckNumber(ln, "8965412345896541450268034") !=
                    "8965412345896541450268034")
                {
                    if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_NOHK"),
                        GlobalData.TranslateManager.Localize("MBC_ERROR"),
                        MessageBoxButtons.YesNo, MessageBoxIcon.Stop,
                        MessageBoxDefaultButton.Button1) == DialogResult.No)
                    {
                        Application.Exit();
                    }
                    else
                    {
                        // The new form's OK path updates ln and can start the timer; Cancel ends
                        // the application.
                        LicenseForm regf = new LicenseForm();
                        if (regf.ShowDialog() == DialogResult.Cancel)
                            Application.Exit();
                    }
                }
                // Extended is read from the same Licensing instance that ran CheckNumber.
                AvirIT = l.Extended;
            }
            catch
            {
                if (MessageBox.Show(GlobalData.TranslateManager.Localize("MB_NOHK"),
                    GlobalData.TranslateManager.Localize("MBC_ERROR"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Stop,
                    MessageBoxDefaultButton.Button1) == DialogResult.No)
                {
                    Application.Exit();
                }
                else
                {
                    LicenseForm regf = new LicenseForm();
                    if (regf.ShowDialog() == DialogResult.Cancel)
                        Application.Exit();
                }
                // After an exception the method returns false, whatever the dialog's outcome.
                return false;
            }
            return AvirIT;
        }

        /// <summary>
        /// Writes a fresh trial record that has not expired.
        /// </summary>
        public static void WriteDefaults()
        {
            WriteDefaults(false);
        }
       
        /// <summary>
        /// Writes every value that GetLicenseStatus requires, so its next call sees an existing
        /// record rather than a first run. With expired true the counter is stored as 61, which
        /// fails the below-60 test at once, so GetLicenseStatus returns -1.
        /// </summary>
        public static void WriteDefaults(bool expired)
        {
            RegistryKey HKR = Registry.ClassesRoot.CreateSubKey(@"MSWM");

            RegistryKey reg = HKR.CreateSubKey(@"MP3\CLSID");
            reg.SetValue("Ref", "{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
            reg.Close();

            string MegaString;
            // Positions 3, 6, 8, 11, 12, 15, 21, 26, 29 and 32 of this template are overwritten
            // with digits. All of them lie inside the first 38 characters, so the word Nolicense
            // that GetLicenseStatus looks for stays intact. GetLicenseStatus reads the date and
            // counter back from exactly these positions, so the template and both methods must
            // change together.
            StringBuilder sb =
            new StringBuilder("{E1AEA48A-EBAF-4A70-8734-3026E9AE00B3} Nolicense!");
            // For month 12 and day 5, positions 3 and 12 get '1' and '2', and positions 15 and 29
            // get '0' and '5'. The thousands, hundreds, tens and units of the year go to positions
            // 6, 8, 32 and 26.
            sb[3] = (char)('0' + DateTime.Now.Month / 10);
            sb[12] = (char)('0' + DateTime.Now.Month % 10);
            sb[15] = (char)('0' + DateTime.Now.Day / 10);
            sb[29] = (char)('0' + DateTime.Now.Day % 10);
            sb[6] = (char)('0' + DateTime.Now.Year / 1000 % 10);
            sb[8] = (char)('0' + DateTime.Now.Year / 100 % 10);
            sb[32] = (char)('0' + DateTime.Now.Year / 10 % 10);
            sb[26] = (char)('0' + DateTime.Now.Year % 10);
            // A new trial starts its counter at 01; 61 is already past the limit of 60 checked in
            // GetLicenseStatus.
            if (!expired)
            {
                sb[11] = '0';
                sb[21] = '1';
            }
            else
            {
                sb[11] = '6';
                sb[21] = '1';
            }
            string s = sb.ToString();

            string StringToEncrypt =
            Telbebex.Common.Crypto.EncryptText(s);
            MegaString = StringToEncrypt;

            // Same split as in btnOK_Click: the second half goes here and the first half to the
            // Common value below, and GetLicenseStatus rejoins them as S9 + S3.
            reg = HKR.CreateSubKey(@"AVI\CLSID");
            reg.SetValue("Ref", "{3D477F32-B4E9-406D-B441-027ABBD0E59F}");
            reg.SetValue("Manipulator", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{56CE3633-C66B-4614-B2BB-D566C00EDE9F}");
            reg = HKR.CreateSubKey(@"Common\{A630AF48-50FA-4297-B9AC-94C224529A69}");
            reg.SetValue("Callback", MegaString);
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{C8BEECF9-A21A-41D0-9342-7BD5D2AD9120}");
            reg = HKR.CreateSubKey(@"Common\{D2B338EC-1B82-45C7-9659-4EC14032CED4}");
            reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{8CFA0A46-ECBB-43FE-947B-BFD3F667D7BF}");
            reg = HKR.CreateSubKey(@"Common\{294936C7-955F-4026-A723-B9820AB929CC}");
            reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{F748CBC1-F046-4342-A2DA-2AE00F057C68}");
            reg = HKR.CreateSubKey(@"Common\{44004A91-B552-423F-8EAB-758878B65DDB}");
            reg.SetValue("Callback", MegaString);
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{BE2B7460-C3B0-4413-B708-59DF1CC23AF1}");
            reg = HKR.CreateSubKey(@"Common\{9D3E03C3-5094-4D5C-A57D-CFB53CA14672}");
            reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            MegaString = StringToEncrypt.Substring(0, StringToEncrypt.Length / 2);
            reg = HKR.CreateSubKey(@"Common\{08519776-CAE3-4FA2-9AFD-AD3DC2D7F63B}");
            reg.SetValue("Callback", MegaString);
            reg.Close();

            MegaString = Telbebex.Common.Crypto.EncryptText("{EE784EAB-3F79-4AAA-A1C5-99A588587059}");
            reg = HKR.CreateSubKey(@"Common\{16FDB2A1-3C6C-4130-990C-771AB1B1E1DA}");
            reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            // Default user-ID record with number 00001 behind the same 9-character prefix, split
            // across the two keys that LicenseForm_Load reads.
            MegaString = Telbebex.Common.Crypto.EncryptText("LN" + "um" + "ber: 00001");
            reg = HKR.CreateSubKey(@"Common\{3F7E31AD-F649-4EAC-9928-7F4DBB1F57D7}");
            reg.SetValue("Callback", MegaString.Substring(0, MegaString.Length / 2));
            reg.Close();
            reg = HKR.CreateSubKey(@"Common\{CF09A789-A168-400B-87B7-269FA26A0620}");
            reg.SetValue("Callback", MegaString.Substring(MegaString.Length / 2));
            reg.Close();

            HKR.Close();

            // Resets the LocalMachine flags and writes the same fixed Meta strings that the trial
            // branch of GetLicenseStatus rewrites.
            RegistryKey HKLM = Registry.LocalMachine.CreateSubKey(@"Software\Telbebex\Utility Center");
            HKLM.SetValue("ServerState", true, Microsoft.Win32.RegistryValueKind.DWord);
            HKLM.SetValue("AutoStartServer", true, Microsoft.Win32.RegistryValueKind.DWord);
            HKLM.SetValue("HiddenState", 3, Microsoft.Win32.RegistryValueKind.DWord); 
            HKLM.SetValue("Meta1", "DFW12");
            HKLM.SetValue("Meta2", "S+e41");
            HKLM.SetValue("Meta3", "WjK2E");
            HKLM.SetValue("Meta4", "q0L87");
            HKLM.SetValue("Meta5", "DP3Yt");
            HKLM.SetValue("Meta6", "Ao2F+");
            HKLM.Close();
        }

		/// <summary>
		/// A Cancel result makes CheckHK exit the application when CheckHK opened this form.
		/// </summary>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{	
			// Designer components are released only on explicit disposal, while base.Dispose runs
			// in both cases.
			if( disposing )
			{
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(JalreTia.LicenseForm));
			this.panel1 = new System.Windows.Forms.Panel();
			this.lblPrompt = new System.Windows.Forms.Label();
			this.lblHeader = new System.Windows.Forms.Label();
			this.panel2 = new System.Windows.Forms.Panel();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.contentPanel = new System.Windows.Forms.Panel();
			this.lblHyphen4 = new System.Windows.Forms.Label();
			this.lblHyphen3 = new System.Windows.Forms.Label();
			this.lblHyphen2 = new System.Windows.Forms.Label();
			this.lblHyphen1 = new System.Windows.Forms.Label();
			this.lblHyphen8 = new System.Windows.Forms.Label();
			this.lblHyphen7 = new System.Windows.Forms.Label();
			this.lblHyphen6 = new System.Windows.Forms.Label();
			this.lblHyphen5 = new System.Windows.Forms.Label();
			this.lblLicenseNumber = new System.Windows.Forms.Label();
			this.lblSerialNumber = new System.Windows.Forms.Label();
			this.txtLN5 = new System.Windows.Forms.TextBox();
			this.txtLN4 = new System.Windows.Forms.TextBox();
			this.txtLN3 = new System.Windows.Forms.TextBox();
			this.txtLN2 = new System.Windows.Forms.TextBox();
			this.txtLN1 = new System.Windows.Forms.TextBox();
			this.txtSN5 = new System.Windows.Forms.TextBox();
			this.txtSN4 = new System.Windows.Forms.TextBox();
			this.txtSN3 = new System.Windows.Forms.TextBox();
			this.txtSN2 = new System.Windows.Forms.TextBox();
			this.txtSN1 = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.contentPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.BackColor = System.Drawing.Color.White;
			resources.ApplyResources(this.panel1, "panel1");
			this.panel1.Controls.Add(this.lblPrompt);
			this.panel1.Controls.Add(this.lblHeader);
			this.panel1.MaximumSize = new System.Drawing.Size(544, 58);
			this.panel1.MinimumSize = new System.Drawing.Size(544, 58);
			this.panel1.Name = "panel1";
			// 
			// lblPrompt
			// 
			resources.ApplyResources(this.lblPrompt, "lblPrompt");
			this.lblPrompt.BackColor = System.Drawing.Color.Transparent;
			this.lblPrompt.Name = "lblPrompt";
			// 
			// lblHeader
			// 
			resources.ApplyResources(this.lblHeader, "lblHeader");
			this.lblHeader.BackColor = System.Drawing.Color.Transparent;
			this.lblHeader.Name = "lblHeader";
			// 
			// panel2
			// 
			resources.ApplyResources(this.panel2, "panel2");
			this.panel2.Controls.Add(this.btnOK);
			this.panel2.Controls.Add(this.btnCancel);
			this.panel2.Name = "panel2";
			// 
			// btnOK
			// 
			resources.ApplyResources(this.btnOK, "btnOK");
			this.btnOK.Name = "btnOK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			resources.ApplyResources(this.btnCancel, "btnCancel");
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// contentPanel
			// 
			this.contentPanel.BackColor = System.Drawing.SystemColors.Control;
			this.contentPanel.BackgroundImage = global::JalreTia.Properties.Resources.registr_form;
			resources.ApplyResources(this.contentPanel, "contentPanel");
			this.contentPanel.Controls.Add(this.lblHyphen4);
			this.contentPanel.Controls.Add(this.lblHyphen3);
			this.contentPanel.Controls.Add(this.lblHyphen2);
			this.contentPanel.Controls.Add(this.lblHyphen1);
			this.contentPanel.Controls.Add(this.lblHyphen8);
			this.contentPanel.Controls.Add(this.lblHyphen7);
			this.contentPanel.Controls.Add(this.lblHyphen6);
			this.contentPanel.Controls.Add(this.lblHyphen5);
			this.contentPanel.Controls.Add(this.lblLicenseNumber);
			this.contentPanel.Controls.Add(this.lblSerialNumber);
			this.contentPanel.Controls.Add(this.txtLN5);
			this.contentPanel.Controls.Add(this.txtLN4);
			this.contentPanel.Controls.Add(this.txtLN3);
			this.contentPanel.Controls.Add(this.txtLN2);
			this.contentPanel.Controls.Add(this.txtLN1);
			this.contentPanel.Controls.Add(this.txtSN5);
			this.contentPanel.Controls.Add(this.txtSN4);
			this.contentPanel.Controls.Add(this.txtSN3);
			this.contentPanel.Controls.Add(this.txtSN2);
			this.contentPanel.Controls.Add(this.txtSN1);
			this.contentPanel.Controls.Add(this.label1);
			this.contentPanel.Controls.Add(this.label2);
			this.contentPanel.Name = "contentPanel";
			// 
			// lblHyphen4
			// 
			resources.ApplyResources(this.lblHyphen4, "lblHyphen4");
			this.lblHyphen4.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen4.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen4.Name = "lblHyphen4";
			// 
			// lblHyphen3
			// 
			resources.ApplyResources(this.lblHyphen3, "lblHyphen3");
			this.lblHyphen3.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen3.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen3.Name = "lblHyphen3";
			// 
			// lblHyphen2
			// 
			resources.ApplyResources(this.lblHyphen2, "lblHyphen2");
			this.lblHyphen2.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen2.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen2.Name = "lblHyphen2";
			// 
			// lblHyphen1
			// 
			resources.ApplyResources(this.lblHyphen1, "lblHyphen1");
			this.lblHyphen1.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen1.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen1.Name = "lblHyphen1";
			// 
			// lblHyphen8
			// 
			resources.ApplyResources(this.lblHyphen8, "lblHyphen8");
			this.lblHyphen8.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen8.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen8.Name = "lblHyphen8";
			// 
			// lblHyphen7
			// 
			resources.ApplyResources(this.lblHyphen7, "lblHyphen7");
			this.lblHyphen7.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen7.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen7.Name = "lblHyphen7";
			// 
			// lblHyphen6
			// 
			resources.ApplyResources(this.lblHyphen6, "lblHyphen6");
			this.lblHyphen6.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen6.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen6.Name = "lblHyphen6";
			// 
			// lblHyphen5
			// 
			resources.ApplyResources(this.lblHyphen5, "lblHyphen5");
			this.lblHyphen5.BackColor = System.Drawing.Color.Transparent;
			this.lblHyphen5.ForeColor = System.Drawing.Color.Black;
			this.lblHyphen5.Name = "lblHyphen5";
			// 
			// lblLicenseNumber
			// 
			resources.ApplyResources(this.lblLicenseNumber, "lblLicenseNumber");
			this.lblLicenseNumber.BackColor = System.Drawing.Color.Transparent;
			this.lblLicenseNumber.ForeColor = System.Drawing.Color.Black;
			this.lblLicenseNumber.Name = "lblLicenseNumber";
			// 
			// lblSerialNumber
			// 
			resources.ApplyResources(this.lblSerialNumber, "lblSerialNumber");
			this.lblSerialNumber.BackColor = System.Drawing.Color.Transparent;
			this.lblSerialNumber.ForeColor = System.Drawing.Color.Black;
			this.lblSerialNumber.Name = "lblSerialNumber";
			// 
			// txtLN5
			// 
			resources.ApplyResources(this.txtLN5, "txtLN5");
			this.txtLN5.Name = "txtLN5";
			this.txtLN5.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtLN4
			// 
			resources.ApplyResources(this.txtLN4, "txtLN4");
			this.txtLN4.Name = "txtLN4";
			this.txtLN4.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtLN3
			// 
			resources.ApplyResources(this.txtLN3, "txtLN3");
			this.txtLN3.Name = "txtLN3";
			this.txtLN3.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtLN2
			// 
			resources.ApplyResources(this.txtLN2, "txtLN2");
			this.txtLN2.Name = "txtLN2";
			this.txtLN2.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtLN1
			// 
			resources.ApplyResources(this.txtLN1, "txtLN1");
			this.txtLN1.Name = "txtLN1";
			this.txtLN1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtSN5
			// 
			resources.ApplyResources(this.txtSN5, "txtSN5");
			this.txtSN5.Name = "txtSN5";
			this.txtSN5.ReadOnly = true;
			this.txtSN5.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtSN4
			// 
			resources.ApplyResources(this.txtSN4, "txtSN4");
			this.txtSN4.Name = "txtSN4";
			this.txtSN4.ReadOnly = true;
			this.txtSN4.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtSN3
			// 
			resources.ApplyResources(this.txtSN3, "txtSN3");
			this.txtSN3.Name = "txtSN3";
			this.txtSN3.ReadOnly = true;
			this.txtSN3.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtSN2
			// 
			resources.ApplyResources(this.txtSN2, "txtSN2");
			this.txtSN2.Name = "txtSN2";
			this.txtSN2.ReadOnly = true;
			this.txtSN2.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// txtSN1
			// 
			resources.ApplyResources(this.txtSN1, "txtSN1");
			this.txtSN1.Name = "txtSN1";
			this.txtSN1.ReadOnly = true;
			this.txtSN1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			// 
			// label1
			// 
			this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			// 
			// label2
			// 
			this.label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label2, "label2");
			this.label2.Name = "label2";
			// 
			// label3
			// 
			this.label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			resources.ApplyResources(this.label3, "label3");
			this.label3.Name = "label3";
			// 
			// LicenseForm
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ControlBox = false;
			this.Controls.Add(this.label3);
			this.Controls.Add(this.contentPanel);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.MinimizeBox = false;
			this.Name = "LicenseForm";
			this.Load += new System.EventHandler(this.LicenseForm_Load);
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			this.panel2.ResumeLayout(false);
			this.contentPanel.ResumeLayout(false);
			this.contentPanel.PerformLayout();
			this.ResumeLayout(false);

		}

		#endregion
	}
}
