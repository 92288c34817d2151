/*
 * Drop-down editor that shows an ADJ_TYPE value as two radio-button groups and two check boxes,
 * and converts between that value and the control states through the Value property. The
 * constructor builds the controls and then loads the given value. Resizing stretches both group
 * boxes to the control's width.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Lanvarel.alpha400Net.Editors
{
	public class AdjustmentControl : Lanvarel.alpha400Net.DropDownControl
	{
        private System.ComponentModel.IContainer components;

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		public override object Value
		{
			get
			{
				// Starts from 0 and ORs in one bit per checked option: discount 1, fixed 2,
				// percent 4, auth 8. For example, discount and percent checked give 1 | 4 = 5;
				// markup and amount add no bit.
				ADJ_TYPE tmp = (ADJ_TYPE)(byte)0;
				if (bDiscount.Checked)
					tmp = (ADJ_TYPE)(byte)((byte)tmp | 1);
				if (bPercent.Checked)
					tmp = (ADJ_TYPE)(byte)((byte)tmp | 4);
				if (chkFixed.Checked)
					tmp = (ADJ_TYPE)(byte)((byte)tmp | 2);
				if (chkAuth.Checked)
					tmp = (ADJ_TYPE)(byte)((byte)tmp | 8);
				return tmp;
			}
			set
			{
				ADJ_TYPE tmp = (ADJ_TYPE)value;
				bDiscount.Checked = tmp.IsDiscount;
				bMarkup.Checked = ! tmp.IsDiscount;
				bPercent.Checked = tmp.IsPercent;
				bAmount.Checked = ! tmp.IsPercent;
				chkAuth.Checked = tmp.IsAuth;
				chkFixed.Checked = tmp.IsFixed;
			}
		}
		private void InitializeComponent()
		{
            this.typeBox = new System.Windows.Forms.GroupBox();
            this.bAmount = new System.Windows.Forms.RadioButton();
            this.bPercent = new System.Windows.Forms.RadioButton();
            this.adjTypeBox = new System.Windows.Forms.GroupBox();
            this.bMarkup = new System.Windows.Forms.RadioButton();
            this.bDiscount = new System.Windows.Forms.RadioButton();
            this.chkAuth = new System.Windows.Forms.CheckBox();
            this.chkFixed = new System.Windows.Forms.CheckBox();
            this.typeBox.SuspendLayout();
            this.adjTypeBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // typeBox
            // 
            this.typeBox.Controls.Add(this.bAmount);
            this.typeBox.Controls.Add(this.bPercent);
            this.typeBox.Location = new System.Drawing.Point(3, 3);
            this.typeBox.Name = "typeBox";
            this.typeBox.Size = new System.Drawing.Size(118, 58);
            this.typeBox.TabIndex = 1;
            this.typeBox.TabStop = false;
            this.typeBox.Text = "Тип";
            // 
            // bAmount
            // 
            this.bAmount.AutoSize = true;
            this.bAmount.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.bAmount.Location = new System.Drawing.Point(3, 38);
            this.bAmount.Name = "bAmount";
            this.bAmount.Size = new System.Drawing.Size(112, 17);
            this.bAmount.TabIndex = 1;
            this.bAmount.TabStop = true;
            this.bAmount.Text = "Суммовая";
            this.bAmount.UseVisualStyleBackColor = true;
            // 
            // bPercent
            // 
            this.bPercent.AutoSize = true;
            this.bPercent.Dock = System.Windows.Forms.DockStyle.Top;
            this.bPercent.Location = new System.Drawing.Point(3, 16);
            this.bPercent.Name = "bPercent";
            this.bPercent.Size = new System.Drawing.Size(112, 17);
            this.bPercent.TabIndex = 0;
            this.bPercent.TabStop = true;
            this.bPercent.Text = "Процентная";
            this.bPercent.UseVisualStyleBackColor = true;
            // 
            // adjTypeBox
            // 
            this.adjTypeBox.Controls.Add(this.bMarkup);
            this.adjTypeBox.Controls.Add(this.bDiscount);
            this.adjTypeBox.Location = new System.Drawing.Point(3, 67);
            this.adjTypeBox.Name = "adjTypeBox";
            this.adjTypeBox.Size = new System.Drawing.Size(118, 58);
            this.adjTypeBox.TabIndex = 2;
            this.adjTypeBox.TabStop = false;
            this.adjTypeBox.Text = "Скидка/Наценка";
            // 
            // bMarkup
            // 
            this.bMarkup.AutoSize = true;
            this.bMarkup.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.bMarkup.Location = new System.Drawing.Point(3, 38);
            this.bMarkup.Name = "bMarkup";
            this.bMarkup.Size = new System.Drawing.Size(112, 17);
            this.bMarkup.TabIndex = 1;
            this.bMarkup.TabStop = true;
            this.bMarkup.Text = "Наценка";
            this.bMarkup.UseVisualStyleBackColor = true;
            // 
            // bDiscount
            // 
            this.bDiscount.AutoSize = true;
            this.bDiscount.Dock = System.Windows.Forms.DockStyle.Top;
            this.bDiscount.Location = new System.Drawing.Point(3, 16);
            this.bDiscount.Name = "bDiscount";
            this.bDiscount.Size = new System.Drawing.Size(112, 17);
            this.bDiscount.TabIndex = 0;
            this.bDiscount.TabStop = true;
            this.bDiscount.Text = "Скидка";
            this.bDiscount.UseVisualStyleBackColor = true;
            // 
            // chkAuth
            // 
            this.chkAuth.AutoSize = true;
            this.chkAuth.Location = new System.Drawing.Point(6, 131);
            this.chkAuth.Name = "chkAuth";
            this.chkAuth.Size = new System.Drawing.Size(108, 17);
            this.chkAuth.TabIndex = 3;
            this.chkAuth.Text = "С Авторизацией";
            this.chkAuth.UseVisualStyleBackColor = true;
            // 
            // chkFixed
            // 
            this.chkFixed.AutoSize = true;
            this.chkFixed.Location = new System.Drawing.Point(6, 154);
            this.chkFixed.Name = "chkFixed";
            this.chkFixed.Size = new System.Drawing.Size(109, 17);
            this.chkFixed.TabIndex = 4;
            this.chkFixed.Text = "Фиксированная";
            this.chkFixed.UseVisualStyleBackColor = true;
            // 
            // AdjustmentControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.chkFixed);
            this.Controls.Add(this.chkAuth);
            this.Controls.Add(this.typeBox);
            this.Controls.Add(this.adjTypeBox);
            this.Name = "AdjustmentControl";
            this.Size = new System.Drawing.Size(126, 215);
            this.Resize += new System.EventHandler(this.AdjustmentControl_Resize);
            this.typeBox.ResumeLayout(false);
            this.typeBox.PerformLayout();
            this.adjTypeBox.ResumeLayout(false);
            this.adjTypeBox.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		private GroupBox typeBox;
		private RadioButton bAmount;
		private RadioButton bPercent;
		private GroupBox adjTypeBox;
		private RadioButton bMarkup;
		private RadioButton bDiscount;
		private CheckBox chkAuth;
		private CheckBox chkFixed;

		public AdjustmentControl(ADJ_TYPE value)
		{
			// Must run before Value is set, because the setter writes to controls that are created
			// here.
			InitializeComponent();
			Value = value;
		}

		private void AdjustmentControl_Resize(object sender, EventArgs e)
		{
			Control ctrl = (Control) sender;
			// Keeps a 7-pixel margin, so a width of 126 gives group boxes 119 wide; their heights
			// stay unchanged.
			this.typeBox.Size = 
				new Size(ctrl.Width - 7, typeBox.Size.Height);
			this.adjTypeBox.Size = 
				new Size(ctrl.Width - 7, adjTypeBox.Size.Height);

		}
	}
}
