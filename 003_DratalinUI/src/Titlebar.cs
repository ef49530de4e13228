/*
 * Holds the text, font, colours, gradient, alignment and optional image of a control's title
 * strip. Each setter notifies the owning control through NotifyControl, while ForeColor and
 * BackColor do so only when the value differs. Draw paints the strip at the top of a given
 * rectangle, sized to the text height plus padding, and returns the area left below it for the
 * rest of the control.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace Dratalin.UI
{
	public class Titlebar : SubComponent 
	{
		private string m_Text = "";
		private Font m_Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold);
		private Color m_ForeColor = Color.White;
		private Color m_BackColor = Color.DarkGray;
		private Gradient m_BackgroundGradient;
		private Color m_BackgroundGradientColor = Color.WhiteSmoke;
		private TextAlignment m_Alignment;
		private Image m_Image;
		private bool m_Transparent = true;
		private Color m_TransparentColor = Color.White;
		private Rectangle m_Rectangle = Rectangle.Empty;

		public Titlebar()
		{
		}

		public Titlebar(string Text, Font Font, Color ForeColor, Color BackColor, 
				Gradient BackgroundGradient, Color BackgroundGradientColor, 
				TextAlignment Alignment, Image Image, bool Transparent, Color TransparentColor)
		{
			m_Text = Text;
			m_Font = Font;
			m_ForeColor = ForeColor;
			m_BackColor = BackColor;
			m_BackgroundGradient = BackgroundGradient;
			m_BackgroundGradientColor = BackgroundGradientColor;
			m_Alignment = Alignment;
			m_Image = Image;
			m_Transparent = Transparent;
			m_TransparentColor = TransparentColor;
		}

		public Titlebar(string Text, Font Font, Color ForeColor, Color BackColor, 
				Gradient BackgroundGradient, Color BackgroundGradientColor, 
				TextAlignment Alignment)
		{
			m_Text = Text;
			m_Font = Font;
			m_ForeColor = ForeColor;
			m_BackColor = BackColor;
			m_BackgroundGradient = BackgroundGradient;
			m_BackgroundGradientColor = BackgroundGradientColor;
			m_Alignment = Alignment;
		}

		public string Text
		{
			get { return m_Text; }
			set 
			{
				m_Text = value; 
				NotifyControl();
			}
		}

		public Font Font
		{
			get { return m_Font; }
			set 
			{
				m_Font = value; 
				NotifyControl();
			}
		}

		public Color ForeColor
		{
			get { return m_ForeColor ; }
			set 
			{ 
				if (m_ForeColor != value)
				{
					m_ForeColor = value; 
					NotifyControl();
				}
			}
		}

		public Color BackColor
		{
			get { return m_BackColor ; }
			set 
			{ 
				if (m_BackColor != value)
				{
					m_BackColor = value; 
					NotifyControl();
				}
			}
		}

		public Gradient BackgroundGradient
		{
			get { return m_BackgroundGradient ; }
			set 
			{ 
				m_BackgroundGradient = value; 
				NotifyControl();
			}
		}
		
		public Color BackgroundGradientColor
		{
			get { return m_BackgroundGradientColor ; }
			set 
			{ 
				m_BackgroundGradientColor = value; 
				NotifyControl();
			}
		}
		
		public TextAlignment Alignment
		{
			get { return m_Alignment; }
			set 
			{ 
				m_Alignment = value;
				NotifyControl();
			}
		}

		public Image Image
		{
			get { return m_Image ; }
			set 
			{ 
				m_Image = value;
				NotifyControl();
			}
		}

		public bool Transparent
		{
			get { return m_Transparent ; }
			set 
			{ 
				m_Transparent = value;
				NotifyControl();
			}
		}
		
		public Color TransparentColor
		{
			get { return m_TransparentColor ; }
			set 
			{ 
				m_TransparentColor = value;
				NotifyControl();
			}
		}

		internal Rectangle Rectangle
		{
			get { return m_Rectangle ; }
		}


		internal Rectangle Draw(int Padding, Graphics g, 
				Rectangle Rect, bool DesignMode)
		{
			SizeF TextRect;
			int TitlebarHeight = 0;
			int X1 = Rect.X;
			int Y1 = Rect.Y;
			int RectHeight = Rect.Height;
			// Created per call and disposed after the text is drawn, unlike LineFormat, which
			// caches its brushes.
			SolidBrush FontBrush = new SolidBrush(m_ForeColor);

			TextRect        = GraphicsHelper.GetLabelSize(g, m_Text, m_Font);
			// Example: text height 13.6 and Padding 4 give 13 + 8 = 21 pixels, because the text
			// height is truncated before the padding is added.
			TitlebarHeight  = (int) TextRect.Height + 2 * Padding;

			Rectangle re = new Rectangle(X1, Rect.Y, Rect.Width, TitlebarHeight);

			GradientHelper.FillGradientRectangle(g, 
					re, 
					m_BackColor, 
					m_BackgroundGradientColor, 
					m_BackgroundGradient, 
					DesignMode);

			// Rect is a struct copy, so these adjustments stay local until the final rectangle is
			// returned.
			Rect.Y += Padding;

			switch (m_Alignment)
			{
			case TextAlignment.Left:
				// Only left-aligned text is shifted past the image; centred and right-aligned text
				// is positioned over the full width, image included.
				if (m_Image != null)
					Rect.X += m_Image.Width +  2 * Padding;
				GraphicsHelper.DrawStringLeft(g, FontBrush, Rect, m_Text, 
						m_Font);
				break;
			case TextAlignment.Center:
				GraphicsHelper.DrawStringCenter(g, FontBrush, Rect, m_Text, 
						m_Font);
				break;
			case TextAlignment.Right:
				GraphicsHelper.DrawStringRight(g, FontBrush, Rect, m_Text, 
						m_Font);
				break;
			}

			FontBrush.Dispose();

			Rect.X = X1;
			Rect.Y = Y1;
			// The image is centred against the strip's height, not the remaining area.
			Rect.Height = TitlebarHeight;

			DrawBitmap(g, Rect, Padding);

			// Example: Rect (0, 0, 200, 150) with TitlebarHeight 21 returns (0, 21, 200, 129) for
			// the area below.
			Rect.Y += TitlebarHeight;
			Rect.Height = RectHeight - TitlebarHeight;

			return Rect;
		}

		private void DrawBitmap(Graphics g, Rectangle Rect, int Padding)
		{
			int x, y;

			if (m_Image == null)
				return ;

			x = Rect.X + Padding;
			y = Rect.Y + Padding;

			// With a strip height of 21, an image of 16 and Padding 4, 21 is not above 24, so the
			// image is placed at top + 4 rather than centred.
			if (Rect.Height > m_Image.Height + 2*Padding)
				y = Rect.Y + (Rect.Height - m_Image.Height) / 2;

			if (m_Transparent)
			{
				ImageAttributes imageAttributes = new ImageAttributes();
				imageAttributes.SetColorKey(m_TransparentColor, 
						m_TransparentColor);

				Rectangle r = new Rectangle(x, y, m_Image.Width, m_Image.Height);

				try
				{
					g.DrawImage(m_Image, r, 0, 0, m_Image.Width, m_Image.Height, 
							GraphicsUnit.Pixel, imageAttributes);
				}
				catch
				{
					// Unlike ListItem, the copy replaces m_Image, so the Image property returns
					// the copy afterwards and later draws use it directly.
					Bitmap bmp = new Bitmap(m_Image);
					m_Image = bmp;
					g.DrawImage(m_Image, r, 0, 0, m_Image.Width, m_Image.Height, 
							GraphicsUnit.Pixel, imageAttributes);
				}
				imageAttributes.Dispose();
			}
			else
				g.DrawImage(m_Image, x, y);
		}
	}
}
