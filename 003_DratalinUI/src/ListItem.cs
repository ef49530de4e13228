/*
 * Represents one entry of a list-like control: one or more text lines, a value and an optional
 * image, which the entry measures and paints itself. SetImage chooses the on or off image from the
 * value, preferring an in-range ImageList index over a direct Image, and runs at the start of each
 * draw. Draw lays out only the lines that fit and records the item and image bounds, while
 * DrawItem paints every line into a fixed rectangle. Changing Text or Value asks the owning
 * control, which the collection assigns, to refresh.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Dratalin.UI
{
	public class ListItem 
	{
        private string[] m_Text = new string[]{""};
		private object m_Value;
		/// <summary>
		/// m_Image is the image actually drawn and is derived by SetImage; m_ImageOff, m_ImageOn
		/// and the two indexes below are its sources.
		/// </summary>
		private Image m_Image ;
		private Image m_ImageOn;
		private Image m_ImageOff;
		private ImageList m_ImageList;
		/// <summary>
		/// -1 means no ImageList index; any negative or out-of-range index falls back to the direct
		/// images.
		/// </summary>
		private int m_ImageOffIndex = -1;
		private int m_ImageOnIndex = -1;
		private bool m_Transparent = true;
		private Color m_TransparentColor = Color.White;
		private Control m_Parent;
		private Rectangle m_Rectangle = Rectangle.Empty;
		private Rectangle m_ImageRectangle = Rectangle.Empty;
		private bool m_Expanded = true;

		public ListItem ()
		{
		}

		public ListItem (string[] Text, object Value, 
				ImageList ImageList, int ImageIndex, 
				bool Transparent, Color TransparentColor)
		{
			m_Text = Text;
			m_Value = Value;
            m_ImageList = ImageList;
            m_ImageOffIndex = ImageIndex;
            m_Transparent = Transparent;
            m_TransparentColor = TransparentColor;
		}

		public ListItem (string[] Text, object Value, Image Image, 
				bool Transparent, Color TransparentColor)
		{
			m_Text = Text;
			m_Value = Value;
			m_ImageOff = Image;
            m_Transparent = Transparent;
            m_TransparentColor = TransparentColor;
		}

		public ListItem (string[] Text, object Value)
		{
			m_Text = Text;
			m_Value = Value;
		}


		internal Control Parent
		{
			get { return m_Parent; }
			set { m_Parent = value; }
		}
		
        public string[] Text
        {
            get { return m_Text; }
            set
            {
                // Arrays compare by reference, so editing an element in place does not trigger
                // Refresh, but assigning a new array does.
                if (m_Text != value)
                {
                    m_Text = value;
                    Refresh();
                }
            }
        }

		public object Value
		{
			get { return m_Value; }
			set
			{
				// Object comparison is by reference, so assigning a freshly boxed value such as
				// true triggers Refresh even when it is equal in value.
				if (m_Value != value)
				{
					m_Value = value;
					Refresh();
				}
			}
		}

		public Image Image
		{
			get { return m_Image; }
			set
			{
				// The setter stores the off-state image, while the getter returns the chosen
				// image. A new value is read back only after SetImage runs, for example at the
				// next draw. A non-null image also drops the off index, so the direct image is
				// used.
				m_ImageOff = value;
				if (m_ImageOff != null)
					m_ImageOffIndex = -1;
			}
		}

		public Image ImageOn
		{
			get { return m_ImageOn; }
			set
			{
				m_ImageOn = value;
				if (m_ImageOn != null)
					m_ImageOnIndex = -1;
			}
		}
		
		public ImageList ImageList
		{
			get { return m_ImageList; }
			set
			{
				m_ImageList = value;
				SetImage();
			}
		}
		
		public int ImageIndex
		{
			get { return m_ImageOffIndex; }
			set
			{
				m_ImageOffIndex = value;
				SetImage();
			}
		}
		
		public int ImageOnIndex
		{
			get { return m_ImageOnIndex; }
			set
			{
				m_ImageOnIndex = value;
				SetImage();
			}
		}
		
		public bool Transparent
		{
			get { return m_Transparent; }
			set { m_Transparent = value; }
		}
		
		public Color TransparentColor
		{
			get { return m_TransparentColor; }
			set { m_TransparentColor = value; }
		}

		internal Rectangle Rectangle
		{
			get { return m_Rectangle; }
		}

		internal Rectangle ImageRectangle
		{
			get { return m_ImageRectangle; }
		}

		internal bool Expanded
		{
			get { return m_Expanded; }
			set { m_Expanded = value; }
		}

		public override string ToString()
		{
			if (m_Text != null && m_Text.Length > 0)
				return m_Text[0];

			return "";
		}


		private void SetImage()
		{
			int index;
			Image image;

			// Example: with Value true, ImageOnIndex -1, ImageOffIndex 2 and ImageOn set, index 2
			// is used if the ImageList holds at least 3 images; otherwise ImageOn is drawn.
			if (IsValueOn())
			{
				if (m_ImageOnIndex >= 0)
					index = m_ImageOnIndex;
				else
					index = m_ImageOffIndex;

				if (m_ImageOn != null)
					image = m_ImageOn;
				else
					image = m_ImageOff;
			}
			else
			{
				index = m_ImageOffIndex;
				image = m_ImageOff;
			}

			if (m_ImageList != null && index >= 0 && 
					index < m_ImageList.Images.Count)
			{
				m_Image = m_ImageList.Images[index];
			}
			else
				m_Image = image;
		}

		private bool IsValueOn()
		{
			// Only null and boolean false count as off; any other value, including 0 or an empty
			// string, counts as on.
			if (Value == null || (Value is bool && ! (bool) Value))
				return false;
			return true;
		}

		private void Refresh()
		{
			if (m_Parent != null)
				m_Parent.Refresh();
		}

		internal RectangleF Draw 
		(
			LineFormat DefaultFormat, 
			LineFormatCollection LineFormats, 
			Color BackColor, 
			Gradient BackgroundGradient,
			Color BackgroundGradientColor,
			bool Selected, 
			int Padding,
			Graphics g, 
			RectangleF Rect,
			bool DesignMode
		)
		{
			string DrawString ;
			int Lines;
			SizeF TextRect;
			float LineHeight = 0;
			float Height = 0;
			float BitmapHeight = 0;
			float X1 = Rect.X;
			float Y1 = Rect.Y;
			int LinesToDraw = 0;
			SolidBrush FontBrush;

			// Refreshes m_Image first, so the null checks and text offset below use the image for
			// the current value.
			SetImage();

			if (m_Image == null)
				m_ImageRectangle = Rectangle.Empty;

			if (Text == null && m_Image == null)
			{
				m_Rectangle = Rectangle.Empty;
				m_ImageRectangle = Rectangle.Empty;
				return RectangleF.Empty;
			}

			// An image without text is laid out on one empty line.
			string[] TextLines = Text == null ? new string[] { "" } : Text;
			Lines = TextLines.Length;

			Rect.X += Padding;
			if (m_Image != null)
				Rect.X += m_Image.Width + Padding;
			
			for (int LineIndex = 0;  LineIndex < Lines;  LineIndex++)
			{
				// Lines past the end of LineFormats reuse whichever format was last assigned to
				// DefaultFormat: with one format and three lines, all three use LineFormats[0].
				if (LineFormats.Count >= (LineIndex + 1))
					DefaultFormat = LineFormats[LineIndex];

				DrawString = DefaultFormat.IndentString + TextLines[LineIndex];
				TextRect   = GraphicsHelper.GetLabelSize(g, DrawString, 
						DefaultFormat.Font);

				LineHeight  = TextRect.Height + 2 * Padding;

				// Example: Rect.Height 50, Padding 2 and text height 13 give LineHeight 17. Lines
				// fit at 17 and 34, and a third would reach 51, so two lines are drawn. Because
				// the check uses >=, a line ending exactly at the bottom is dropped.
				if (Height + LineHeight >= Rect.Height)
					break;

				LinesToDraw++;
				Height += LineHeight;

				// A collapsed item measures and draws only its first line.
				if ( ! m_Expanded)
					break;
			}

			if (LinesToDraw == 0)
			{
				m_Rectangle = Rectangle.Empty;
				m_ImageRectangle = Rectangle.Empty;
				return RectangleF.Empty;
			}

			// The background starts at the original left edge and covers only the height of the
			// lines that fit.
			Rectangle re = new Rectangle((int) X1, (int) Rect.Y, (int) Rect.Width, (int) Height);

			GradientHelper.FillGradientRectangle(g, re, BackColor, BackgroundGradientColor, BackgroundGradient, DesignMode);

			for (int LineIndex = 0;  LineIndex < LinesToDraw;  LineIndex++)
			{
				if (LineFormats.Count >= (LineIndex + 1))
					DefaultFormat = LineFormats[LineIndex];

				DrawString = DefaultFormat.IndentString + TextLines[LineIndex];
				TextRect = GraphicsHelper.GetLabelSize(g, DrawString, 
						DefaultFormat.Font);

				LineHeight  = TextRect.Height + 2 * Padding;

				// The image is positioned against the first line's height, not the whole item's
				// height.
				if (BitmapHeight == 0)
					BitmapHeight = LineHeight;

				if (Selected)
				    FontBrush = DefaultFormat.SelectedFontBrush;
				else
				    FontBrush = DefaultFormat.FontBrush;
				
				Rect.Y += Padding;

				switch (DefaultFormat.Alignment)
				{
				case TextAlignment.Left:
					GraphicsHelper.DrawStringLeft(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				case TextAlignment.Center:
					GraphicsHelper.DrawStringCenter(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				case TextAlignment.Right:
					GraphicsHelper.DrawStringRight(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				}

				// Together with the Padding added above, this advances Y by exactly LineHeight, so
				// the returned rectangle starts directly below the last drawn line.
				Rect.Y += LineHeight - Padding;
			}

			Rect.Height = Height;
			Rect.X = X1;

			Rectangle r = new Rectangle((int)X1, (int)Y1, (int)Rect.Width, (int)BitmapHeight);

			DrawBitmap(g, r, Padding);

			// The stored bounds span the drawn lines from the original top; the returned
			// RectangleF instead starts below them, with Height set to the drawn height.
			m_Rectangle = new Rectangle((int) X1, (int) Y1, (int) Rect.Width, (int) Height);
			return Rect;
		}

		internal void DrawItem
		(
			LineFormat DefaultFormat, 
			LineFormatCollection LineFormats, 
			Color BackColor, 
			Gradient BackgroundGradient,
			Color BackgroundGradientColor,
			bool Selected, 
			int Padding,
			Graphics g, 
			RectangleF Rect,
			bool DesignMode
		)
		{
			string DrawString;
			int Lines;
			SizeF TextRect;
			float LineHeight = 0;
			float Height;
			float BitmapHeight = 0;
			float X1;
			float Y1;
			SolidBrush FontBrush;

			SetImage();

			if (Text == null && m_Image == null)
				return;

			string[] TextLines = Text == null ? new string[] { "" } : Text;
			Lines = TextLines.Length;
			// Unlike Draw, this fills the whole given height, draws every line with no fit check
			// and leaves m_Rectangle unchanged.
			Height = Rect.Height;
			X1 = Rect.X;
			Y1 = Rect.Y;

			Rect.X += Padding;
			if (m_Image != null)
				Rect.X += m_Image.Width + Padding;
			
			Rectangle r = new Rectangle((int) X1, (int) Rect.Y, (int) Rect.Width, (int) Height);

			GradientHelper.FillGradientRectangle(g, r, BackColor, BackgroundGradientColor, BackgroundGradient, DesignMode);

			for (int LineIndex = 0;  LineIndex < Lines;  LineIndex++)
			{
				if (LineFormats.Count >= (LineIndex + 1))
					DefaultFormat = LineFormats[LineIndex];

				DrawString = DefaultFormat.IndentString + TextLines[LineIndex];
				TextRect = GraphicsHelper.GetLabelSize(g, DrawString, 
						DefaultFormat.Font);

				LineHeight = TextRect.Height + 2 * Padding;

				if (BitmapHeight == 0)
					BitmapHeight = LineHeight;

				if (Selected)
				    FontBrush = DefaultFormat.SelectedFontBrush;
				else
				    FontBrush = DefaultFormat.FontBrush;
				
				Rect.Y += Padding;

				switch (DefaultFormat.Alignment)
				{
				case TextAlignment.Left:
					GraphicsHelper.DrawStringLeft(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				case TextAlignment.Center:
					GraphicsHelper.DrawStringCenter(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				case TextAlignment.Right:
					GraphicsHelper.DrawStringRight(g, FontBrush, Rect, 
							DrawString, DefaultFormat.Font);
					break;
				}

				Rect.Y += LineHeight - Padding;
			}

			Rect.Height = Height;
			Rect.X = X1;

			Rectangle r1 = new Rectangle((int)X1, (int)Y1, (int)Rect.Width, (int)BitmapHeight);

			DrawBitmap(g, r1, Padding);
		}

		private void DrawBitmap(Graphics g, Rectangle Rect, int Padding)
		{
			int x, y;

			if (m_Image == null)
				return ;

			x = Rect.X + Padding;
			y = Rect.Y + Padding;

			// The image is centred vertically only when the row leaves more than the padding on
			// both sides. For a row of 30, an image of 16 and Padding 2, 30 > 20, so y = top + 7;
			// otherwise the image sits at top plus padding.
			if (Rect.Height > m_Image.Height + 2*Padding)
				y = Rect.Y + (Rect.Height - m_Image.Height) / 2;

			// The colour key makes every pixel of exactly TransparentColor transparent.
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
					// The copy is made again on every draw, since SetImage restores m_Image.
					using (Bitmap bmp = new Bitmap(m_Image))
						g.DrawImage(bmp, r, 0, 0, m_Image.Width, m_Image.Height, 
								GraphicsUnit.Pixel, imageAttributes);
				}
				imageAttributes.Dispose();
			}
			else
				g.DrawImage(m_Image, x, y);


			// Set only when an image is drawn; with no image, Draw clears it to Empty instead.
			m_ImageRectangle = new Rectangle(x, y, m_Image.Width, m_Image.Height);
		}
	}
}
