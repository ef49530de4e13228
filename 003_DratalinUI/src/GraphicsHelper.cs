/*
 * Draws and measures strings with a font scaled by one process-wide ratio, so text can grow or
 * shrink without changing each control's Font. Each scaled call builds a temporary font of size
 * font.Size times the ratio, uses it, and disposes it. When the ratio is exactly 1 the caller's
 * font is used directly. The Unscaled methods ignore the ratio.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Dratalin.UI
{
	/// <summary>
	/// Text helper functions.
	/// </summary>
	internal class GraphicsHelper
	{
		/// <summary>
		/// Static and shared by every caller, so SetFontRatio changes the text size for all later
		/// calls. A value of 1 skips creating temporary fonts.
		/// </summary>
		protected static float m_fontRatio = 1;
        public static void SetFontRatio(double ratio)
        {
            m_fontRatio = (float)ratio;
        }

        public static SizeF GetLabelSize(Graphics g, string label, Font font)
        {
            if(m_fontRatio != 1)
            {
                // The scaled font is created on every call and disposed after use. Example: a 10pt
                // font with ratio 1.5 is measured at 15pt.
                using (Font tmpFont = new Font(font.Name, font.Size * m_fontRatio, font.Style))
                    return g.MeasureString(label, tmpFont);
            }
            else
                return g.MeasureString(label, font);
        }

        public static void DrawString(Graphics g, string str, Font font, SolidBrush brush, float x, float y)
        {
            if (m_fontRatio != 1)
            {
                Font tmpFont = new Font(font.Name, font.Size * m_fontRatio, font.Style);
                g.DrawString(str, tmpFont, brush, x, y);
                tmpFont.Dispose();
            }
            else
                g.DrawString(str, font, brush, x, y);


        }

        /// <summary>
        /// Only the rectangle's top-left corner is used. Width and height do not clip or wrap the
        /// text.
        /// </summary>
        public static void DrawStringLeft(Graphics g, SolidBrush brush, RectangleF rect, string str, Font font)
        {
            if (m_fontRatio != 1)
            {
                Font tmpFont = new Font(font.Name, font.Size * m_fontRatio, font.Style);
                g.DrawString(str, tmpFont, brush, rect.X, rect.Y);
                tmpFont.Dispose();
            }
            else
                g.DrawString(str, font, brush, rect.X, rect.Y);
        }

        public static void DrawStringRight(Graphics g, SolidBrush brush, RectangleF rect, string str, Font font)
        {
            if (m_fontRatio != 1)
            {
                Font tmpFont = new Font(font.Name, font.Size * m_fontRatio, font.Style);
                // The text is measured with the same scaled font it is drawn with, so its right
                // edge meets the rectangle's right edge. Example: X 10, Width 100 and text 40 wide
                // give x = 70.
                float x = rect.X + (rect.Width - g.MeasureString(str, tmpFont).Width);
                g.DrawString(str, tmpFont, brush, x, rect.Y);
                tmpFont.Dispose();
            }
            else
            {
                float x = rect.X + (rect.Width - g.MeasureString(str, font).Width);
                g.DrawString(str, font, brush, x, rect.Y);
            }
        }

        public static void DrawStringCenter(Graphics g, SolidBrush brush, RectangleF rect, string str, Font font)
        {
            if (m_fontRatio != 1)
            {
                Font tmpFont = new Font(font.Name, font.Size * m_fontRatio, font.Style);
                // The rectangle's leftover width is split evenly on both sides. Example: X 10,
                // Width 100 and text 40 wide give x = 10 + 60 / 2 = 40. Text wider than the
                // rectangle gets x left of rect.X.
                float x = rect.X + (rect.Width - g.MeasureString(str, tmpFont).Width) / 2;
                g.DrawString(str, tmpFont, brush, x, rect.Y);
                tmpFont.Dispose();
            }
            else
            {
                float x = rect.X + (rect.Width - g.MeasureString(str, font).Width) / 2;
                g.DrawString(str, font, brush, x, rect.Y);
            }

        }

		/// <summary>
		/// Uses the font exactly as given, for text that must keep its size whatever ratio is set.
		/// </summary>
		public static void DrawUnscaledString(Graphics g, string str, Font font, SolidBrush brush, float x, float y)
		{
			g.DrawString(str,font, brush, x, y);
		}

		public static void DrawUnscaledStringRight(Graphics g, SolidBrush brush, Rectangle rect, string str, Font font)
		{
			float x = rect.X + (rect.Width - g.MeasureString(str, font).Width);
			g.DrawString(str, font, brush, x, rect.Y);
		}

		public static void DrawUnscaledStringCenter(Graphics g, SolidBrush brush, Rectangle rect, string str, Font font)
		{
			float x = rect.X + (rect.Width - g.MeasureString(str, font).Width) / 2;
			g.DrawString(str, font, brush, x, rect.Y);
		}
	}
}
