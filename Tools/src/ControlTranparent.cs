/*
 * A user control whose background image is loaded from its resources at construction and drawn by
 * an overridden background paint instead of the default fill. The designer code sets that image
 * and a size of 200 by 315. On every repaint the image is copied into a Bitmap and drawn at its
 * own size, with no scaling to the control.
 */
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Tools
{
	public class ControlTranparent : System.Windows.Forms.UserControl
	{
		private System.ComponentModel.IContainer components = null;
	
		public ControlTranparent()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ControlTranparent));
			this.SuspendLayout();
			// 
			// ControlTranparent
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
			this.Name = "ControlTranparent";
			this.Size = new System.Drawing.Size(200, 315);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// The base method is never called, so BackColor is never painted under the image.
		/// </summary>
		protected override void OnPaintBackground(PaintEventArgs pevent) 
		{
			//draw the background image on our transparent control!
			Image _img = this.BackgroundImage;

			Bitmap _copy =  new Bitmap(_img);

			Color topselect = _copy.GetPixel(0,0);

			pevent.Graphics.DrawImage(_copy, 0, 0, _copy.Width, _copy.Height);
			_copy.Dispose();
		}
	}
}
