/*
 * Builds a Windows Forms window with receive and send CAN port pickers, two status lists, an RTR
 * checkbox and a Start/Stop button. The constructor fills both pickers with names can1 through
 * can255 and sets both device handles to -1. Small helpers prepend lines to the status lists,
 * relabel the button and toggle the pickers. Dispose calls close() before releasing the form.
 */
namespace can_event
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Threading;

	/// <summary>
	/// Form1 的摘要说明。
	/// </summary>
	public partial class Form1 : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ListBox LeftStatus;
		private System.Windows.Forms.ListBox RightStatus;
		private System.Windows.Forms.Button StartStop;
		private System.Windows.Forms.Label label3;

		/// <summary>
		/// Signature matches LeftListDelegate, RightListDelegate and ButtonDelegate.
		/// </summary>
		delegate void myDelegate(String aString);	//帧接收

		private System.Windows.Forms.ComboBox LeftCanPort;

		private System.Windows.Forms.ComboBox RightCanPort;
		private System.Windows.Forms.CheckBox RightRtr;

		/// <summary>
		/// Signature matches EnableCtl.
		/// </summary>
		private delegate void myEnable(bool enable);

		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.Container components = null;

		int m_bRun1;
		int m_bRun2;

		int LeftRtrFlag;
		int RightRtrFlag;

		unsafe void* hDevice1;
		unsafe void* hDevice2;

		ThreadStart threadStart1;
		ThreadStart threadStart2;

		Thread servicethread1;
		Thread servicethread2;

		public unsafe Form1()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			bool constructed = false;
			try
			{
				InitializeComponent();

				 int i;
				// i runs from 0 to 254, producing "can1" through "can255".
				for(i = 0; i < 255; i++)
				{
					string str = "can" + Convert.ToString(i+1, 10);
					LeftCanPort.Items.Add(str);
					RightCanPort.Items.Add(str);
				}

				LeftCanPort.Text  = "can1";
				RightCanPort.Text = "can2";

				hDevice1 = (void*)(-1);
				hDevice2 = (void*)(-1);
				constructed = true;
			}
			finally
			{
				// If any setup step throws, constructed stays false and only base.Dispose runs, so
				// close() is not reached.
				if( !constructed )
				{
					base.Dispose(true);
				}
			}

		}
		 void EnableCtl(bool enable)
		{

			LeftCanPort.Enabled = enable;
			RightCanPort.Enabled = enable;
			RightRtr.Enabled = enable;
			
		}


		 void LeftListDelegate(string aString)
		{
			 // Newest line goes first; at 10001 items the list is cleared entirely rather than
			 // trimmed.
			 LeftStatus.Items.Insert(0, aString);
			if (LeftStatus.Items.Count > 10000)
			{
				LeftStatus.Items.Clear();
			}
		}
		 void RightListDelegate(string aString)
		{
			RightStatus.Items.Insert(0, aString);
			if (RightStatus.Items.Count > 10000)
			{
				RightStatus.Items.Clear();
			}
		}
		 void ButtonDelegate(string aString)
		{
			StartStop.Text = aString;

		}

		
		
		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing)
		{
			if( disposing )
			{
				try
				{
					// The finally block still releases the base form if close() throws.
					close();
				}
				finally
				{

					base.Dispose( true );
				}

			}else
			{
			base.Dispose( false );
			}

		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.LeftStatus = new System.Windows.Forms.ListBox();
            this.RightStatus = new System.Windows.Forms.ListBox();
            this.StartStop = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.LeftCanPort = new System.Windows.Forms.ComboBox();
            this.RightCanPort = new System.Windows.Forms.ComboBox();
            this.RightRtr = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(9, 13);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(100, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "CAN Port (Receive)";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(236, 13);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(85, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "CAN Port (Send)";
            // 
            // LeftStatus
            // 
            this.LeftStatus.FormattingEnabled = true;
            this.LeftStatus.HorizontalScrollbar = true;
            this.LeftStatus.Location = new System.Drawing.Point(12, 60);
            this.LeftStatus.Name = "LeftStatus";
            this.LeftStatus.Size = new System.Drawing.Size(194, 147);
            this.LeftStatus.TabIndex = 5;
            // 
            // RightStatus
            // 
            this.RightStatus.FormattingEnabled = true;
            this.RightStatus.HorizontalScrollbar = true;
            this.RightStatus.Location = new System.Drawing.Point(239, 61);
            this.RightStatus.Name = "RightStatus";
            this.RightStatus.Size = new System.Drawing.Size(194, 147);
            this.RightStatus.TabIndex = 6;
            // 
            // StartStop
            // 
            this.StartStop.Location = new System.Drawing.Point(12, 213);
            this.StartStop.Name = "StartStop";
            this.StartStop.Size = new System.Drawing.Size(94, 31);
            this.StartStop.TabIndex = 7;
            this.StartStop.Text = "Start";
            this.StartStop.UseVisualStyleBackColor = true;
            this.StartStop.Click += new System.EventHandler(this.StartStop_Click);
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(12, 247);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(421, 36);
            this.label3.TabIndex = 9;
            this.label3.Text = "In the CAN port box you can enter the name of the CAN port you have installed,suc" +
    "h as can0 and can1 In other boxes you can use the default value or enter a new v" +
    "alue.";
            // 
            // LeftCanPort
            // 
            this.LeftCanPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.LeftCanPort.FormattingEnabled = true;
            this.LeftCanPort.Location = new System.Drawing.Point(12, 33);
            this.LeftCanPort.Name = "LeftCanPort";
            this.LeftCanPort.Size = new System.Drawing.Size(66, 21);
            this.LeftCanPort.TabIndex = 1;
            // 
            // RightCanPort
            // 
            this.RightCanPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.RightCanPort.FormattingEnabled = true;
            this.RightCanPort.Location = new System.Drawing.Point(239, 34);
            this.RightCanPort.Name = "RightCanPort";
            this.RightCanPort.Size = new System.Drawing.Size(66, 21);
            this.RightCanPort.TabIndex = 3;
            // 
            // RightRtr
            // 
            this.RightRtr.AutoSize = true;
            this.RightRtr.Location = new System.Drawing.Point(316, 36);
            this.RightRtr.Name = "RightRtr";
            this.RightRtr.Size = new System.Drawing.Size(49, 17);
            this.RightRtr.TabIndex = 4;
            this.RightRtr.Text = "RTR";
            this.RightRtr.UseVisualStyleBackColor = true;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(445, 284);
            this.Controls.Add(this.RightRtr);
            this.Controls.Add(this.RightCanPort);
            this.Controls.Add(this.LeftCanPort);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.StartStop);
            this.Controls.Add(this.RightStatus);
            this.Controls.Add(this.LeftStatus);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "Form1";
            this.Text = "CAN Event";
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion


	}
}
