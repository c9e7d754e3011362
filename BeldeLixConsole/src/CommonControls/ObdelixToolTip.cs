using System;
using System.Drawing;
using System.Windows.Forms;

using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.CommonControls
{
	/// <summary>
	/// Message band shown over the parameter grid: one line per message, each with its info or
	/// warning icon, and a close button that hides the band and raises CloseObdelixToolTip.
	/// </summary>
	public class ObdelixToolTip : UserControl
	{
		/// <summary>
		/// Icon indexes for AddMessage.
		/// </summary>
		public const int CST_NINFO = 0;
		public const int CST_NWARN = 1;

		private const int CST_LINE_HEIGHT = 18;

		private ImageList imgIcons;
		private PictureBox icoClose;
		private Panel panMessages;

		public event EventHandler CloseObdelixToolTip;

		public ObdelixToolTip()
		{
			this.imgIcons = new ImageList();
			this.imgIcons.ColorDepth = ColorDepth.Depth32Bit;
			this.imgIcons.ImageSize = new Size(16, 16);

			this.icoClose = new PictureBox();
			this.icoClose.Dock = DockStyle.Right;
			this.icoClose.Width = 16;
			this.icoClose.Cursor = Cursors.Hand;
			this.icoClose.SizeMode = PictureBoxSizeMode.CenterImage;
			this.icoClose.Click += new EventHandler(this.IcoCloseClick);

			this.panMessages = new Panel();
			this.panMessages.Dock = DockStyle.Fill;

			this.Controls.Add(this.panMessages);
			this.Controls.Add(this.icoClose);
			this.BorderStyle = BorderStyle.FixedSingle;
		}

		public void init(Config pConfig)
		{
			this.imgIcons.Images.Clear();
			this.imgIcons.Images.Add((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "info16.ico", pConfig));
			this.imgIcons.Images.Add((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "warning16.ico", pConfig));
			this.icoClose.Image = ((Icon) RessourceHelper.getResource(ResourceTypes.ICON, "close12.ico", pConfig)).ToBitmap();
		}

		public void NoMessages()
		{
			this.panMessages.Controls.Clear();
			this.Height = CST_LINE_HEIGHT + 4;
		}

		/// <summary>
		/// Adds a line below the earlier ones; pIcon is CST_NINFO or CST_NWARN.
		/// </summary>
		public void AddMessage(int pIcon, string pstrMessage)
		{
			Label line = new Label();
			line.Dock = DockStyle.Top;
			line.Height = CST_LINE_HEIGHT;
			line.ImageList = this.imgIcons;
			line.ImageIndex = pIcon;
			line.ImageAlign = ContentAlignment.MiddleLeft;
			line.TextAlign = ContentAlignment.MiddleLeft;
			line.Text = "     " + pstrMessage;
			this.panMessages.Controls.Add(line);
			line.BringToFront();
			this.Height = this.panMessages.Controls.Count * CST_LINE_HEIGHT + 4;
		}

		private void IcoCloseClick(object sender, EventArgs e)
		{
			this.Hide();
			if (this.CloseObdelixToolTip != null)
			{
				this.CloseObdelixToolTip(this, EventArgs.Empty);
			}
		}
	}
}
