/*
 * Menu item that turns on owner drawing only while an image is set, then sizes and paints itself:
 * a 16-pixel image at the left edge, the text 22 pixels in, and highlight colours when selected.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BeldeLix.Console.CommonControls
{
	/// <summary>
	/// Menu item that draws an image before its text once Icon is set.
	/// </summary>
	public class RichMenuItem : MenuItem
	{
		private Image _icon;

		public RichMenuItem()
		{
		}

		public RichMenuItem(string pText) : base(pText)
		{
		}

		public RichMenuItem(string pText, EventHandler pOnClick) : base(pText, pOnClick)
		{
		}

		public Image Icon
		{
			get { return _icon; }
			set
			{
				_icon = value;
				// OwnerDraw follows the image, so OnDrawItem is only reached while _icon holds an
				// image; a null Icon hands drawing back to the platform.
				this.OwnerDraw = (_icon != null);
			}
		}

		protected override void OnMeasureItem(MeasureItemEventArgs e)
		{
			base.OnMeasureItem(e);
			// At least 20 pixels high: a 13-pixel menu font gives Math.Max(20, 17) = 20.
			e.ItemHeight = Math.Max(20, SystemInformation.MenuFont.Height + 4);
			// 24 pixels are kept for the image and the gap before the text.
			e.ItemWidth = 24 + (int) e.Graphics.MeasureString(this.Text, SystemInformation.MenuFont).Width;
		}

		protected override void OnDrawItem(DrawItemEventArgs e)
		{
			base.OnDrawItem(e);
			bool selected = (e.State & DrawItemState.Selected) != 0;
			e.Graphics.FillRectangle(selected ? SystemBrushes.Highlight : SystemBrushes.Menu, e.Bounds);
			e.Graphics.DrawImage(_icon, e.Bounds.Left + 2, e.Bounds.Top + (e.Bounds.Height - 16) / 2, 16, 16);
			e.Graphics.DrawString(this.Text, SystemInformation.MenuFont,
				selected ? SystemBrushes.HighlightText : SystemBrushes.MenuText, e.Bounds.Left + 22, e.Bounds.Top + 2);
		}
	}
}
