/*
 * Shows a borderless modal dialog whose whole surface is one MwList, sized to the form, with a
 * title bar. Most properties pass straight through to that list. DialogItems shares its storage
 * with the list's items. Choosing an item copies that item's DialogResult to the form, which ends
 * the modal loop. Pressing and dragging on the list moves the form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Dratalin.UI
{
	public class MwDialog : System.Windows.Forms.Form
	{
		private DialogItemCollection m_Items = new DialogItemCollection();

		private bool m_InMove = false;
		private Point m_MousePosition;
		private MwList mwList1;

		public MwDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// The designer gives the list a different size from the form, so it is resized here to
			// cover the whole form.
			mwList1.Size = this.Size;

			// Both collections now refer to the same storage, so items added through DialogItems
			// appear in the list.
			m_Items.List = mwList1.ListItems.List;

		}
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			
			base.Dispose( disposing );
		}

               

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.mwList1 = new Dratalin.UI.MwList();
            this.mwList1.AutoExpand = false;
            this.mwList1.BackColor = System.Drawing.SystemColors.Window;
            this.mwList1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.mwList1.BorderSize = 1;
            this.mwList1.DividerColor = System.Drawing.Color.Black;
            this.mwList1.DividerWidth = 1;
            this.mwList1.LineFormats.Add(new LineFormat(new System.Drawing.Font("Microsoft Sans Serif", 10F, ((System.Drawing.FontStyle)(System.Drawing.FontStyle.Bold))), System.Drawing.Color.Black, System.Drawing.SystemColors.HighlightText, 0, Dratalin.UI.TextAlignment.Center));
            this.mwList1.LineFormats.Add(new LineFormat(new System.Drawing.Font("Microsoft Sans Serif", 8.25F, ((System.Drawing.FontStyle)(System.Drawing.FontStyle.Bold))), System.Drawing.Color.Black, System.Drawing.SystemColors.HighlightText, 0, Dratalin.UI.TextAlignment.Center));
            this.mwList1.Location = new System.Drawing.Point(0, 0);
            this.mwList1.SelectedColor = System.Drawing.SystemColors.Highlight;
            this.mwList1.SelectedIndex = -1;
            this.mwList1.Size = new System.Drawing.Size(304, 272);
            this.mwList1.Text = "mwDialog";
            this.mwList1.Titlebar = new Dratalin.UI.Titlebar(this.mwList1.Text, new System.Drawing.Font("Microsoft Sans Serif", 10F, ((System.Drawing.FontStyle)(System.Drawing.FontStyle.Bold))), System.Drawing.Color.White, System.Drawing.Color.Black, Dratalin.UI.Gradient.Vertical, System.Drawing.Color.WhiteSmoke, Dratalin.UI.TextAlignment.Center);
            this.mwList1.SelectedIndexChanged += new System.EventHandler(this.mwList1_SelectedIndexChanged);
            this.mwList1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.mwList1_MouseDown);
            this.mwList1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.mwList1_MouseMove);
            this.mwList1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.mwList1_MouseUp);
            // 
            // MwDialog
            // 
            this.ClientSize = new System.Drawing.Size(290, 320);
            this.ControlBox = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Controls.Add(this.mwList1);
            this.Text = "MwDialog";
        }
		#endregion

		public override string Text
		{
			get{return base.Text;}
			set
			{
				
				base.Text = value;
				// Keeps the title bar caption matching the form text. The list and its Titlebar
				// must already exist, which is why InitializeComponent sets the form's Text last.
				this.mwList1.Titlebar.Text = value;
			}
		}

		public BorderStyle BorderStyle
		{
			get{return mwList1.BorderStyle;}
			set{mwList1.BorderStyle = value;}
		}
		public Color BorderColor
		{
			get{return mwList1.BorderColor;}
			set{mwList1.BorderColor = value;}
		}

		public Color BorderShadowColor
		{
			get{return mwList1.BorderShadowColor;}
			set{mwList1.BorderShadowColor = value;}
		}

		public short BorderSize
		{
			get{return mwList1.BorderSize;}
			set{mwList1.BorderSize = value;}
		}

		public Color DividerColor
		{
			get{return mwList1.DividerColor;}
			set{mwList1.DividerColor = value;}
		}

		public int DividerWidth
		{
			get{return mwList1.DividerWidth;}
			set{mwList1.DividerWidth = value;}
		}

		public Gradient BackgroundGradient
		{
			get{return mwList1.BackgroundGradient;}
			set{mwList1.BackgroundGradient = value;}
		}

		public Color BackgroundGradientColor
		{
			get{return mwList1.BackgroundGradientColor;}
			set{mwList1.BackgroundGradientColor = value;}
		}


		public Titlebar Titlebar
		{
			get{return mwList1.Titlebar;}
			set{mwList1.Titlebar = value;}
		}
		public DialogItemCollection DialogItems
		{
			get{return m_Items;}
		}

		public LineFormatCollection LineFormats
		{
			get{return mwList1.LineFormats;}
		}

		public int Padding
		{
			get{return mwList1.Padding;}	
			set{mwList1.Padding = value;}
		}

		public int SelectedIndex
		{
			get{return mwList1.SelectedIndex;}
		}

		public ListItem SelectedItem
		{
			get{return mwList1.SelectedItem;}
		}

		public object SelectedValue
		{
			get{return mwList1.SelectedValue;}
		}

		public DialogResult ShowDialog(Control Parent)
		{
			// A location of (0, 0) is taken to mean unset, and only then is the dialog centered on
			// the parent's client area, wherever that is on screen.
			if(this.Location.X == 0)
			{
				// Example: a parent client area of 240x320 and a 200x100 dialog give client point
				// (20, 110), which is then converted to screen coordinates.
				if(this.Location.Y == 0 && Parent != null)
					this.Location = Parent.PointToScreen(new Point((Parent.ClientSize.Width - this.Width) / 2, (Parent.ClientSize.Height - this.Height) / 2));
			}
			return base.ShowDialog();
		}



		protected override void OnResize(EventArgs e)
		{
			// The list is resized before base.OnResize, so Resize handlers already see it at its
			// new size.
			mwList1.Size = this.Size;
			base.OnResize (e);
		}

		private void mwList1_MouseDown(object sender, MouseEventArgs e)
		{
			// The press point is stored in list coordinates. Moving the form by the mouse's offset
			// from that point keeps the same spot under the cursor while dragging.
			m_InMove = true;
			this.m_MousePosition = new Point(e.X, e.Y);
		}

		private void mwList1_MouseMove(object sender, MouseEventArgs e)
		{
			if(m_InMove)
			{
				this.Location = new Point(this.Location.X + (e.X - this.m_MousePosition.X), 
					this.Location.Y + (e.Y - this.m_MousePosition.Y));
			}
		}

		private void mwList1_MouseUp(object sender, MouseEventArgs e)
		{
			m_InMove = false;
		}

		private void mwList1_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Every item in the list has to be a DialogItem for this cast. Setting DialogResult on
			// a form shown with ShowDialog closes it.
			this.DialogResult = ((DialogItem)mwList1.SelectedItem).DialogResult;
		}
	}






}
