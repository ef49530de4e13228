/*
 * Holds the font, colours, indent and alignment used for one text line. It lazily builds the
 * brushes and indent padding that drawing code reads, and discards each cached value when the
 * setting it depends on changes, so the value is rebuilt on next use.
 */
using System;
using System.Drawing;

namespace Dratalin.UI
{
	public class LineFormat 
	{
		private int m_Indent;
		private Font m_Font = new Font("Microsoft Sans Serif", 8.25f);
		private Color m_ForeColor = Color.Black;
		private Color m_SelectedForeColor = SystemColors.HighlightText;
		private TextAlignment m_Alignment;
		private SolidBrush m_FontBrush;
		private SolidBrush m_SelectedFontBrush;
		private string m_IndentString;

		public LineFormat ()
		{
		}

		public LineFormat (Font Font, Color ForeColor, Color SelectedForeColor, 
				int Indent, TextAlignment Alignment)
		{
			m_Font = Font;
			m_ForeColor = ForeColor;
			m_SelectedForeColor = SelectedForeColor;
			m_Indent = Indent;
			m_Alignment = Alignment;
		}

		public Font Font
		{
			get { return m_Font; }
			set { m_Font = value; }
		}

		public Color ForeColor
		{
			get { return m_ForeColor ; }
			set 
			{ 
				if (m_ForeColor != value)
				{
					m_ForeColor = value; 
					// The cached brush is disposed and dropped so the next FontBrush call builds
					// one with the new colour.
					if (m_FontBrush != null)
						m_FontBrush.Dispose();
					m_FontBrush = null;
				}
			}
		}

		public Color SelectedForeColor
		{
			get { return m_SelectedForeColor ; }
			set 
			{ 
				if (m_SelectedForeColor != value)
				{
					m_SelectedForeColor = value; 
					// Same rule as ForeColor: the stale selected brush is disposed, and a new one
					// is built on its next read.
					if (m_SelectedFontBrush != null)
						m_SelectedFontBrush.Dispose();
					m_SelectedFontBrush = null;
				}
			}
		}

		public int Indent
		{
			get { return m_Indent ; }
			set 
			{ 
				if (m_Indent != value)
				{
					m_Indent = value; 
					// Clearing the cached string makes IndentString rebuild it at the new width on
					// its next read.
					m_IndentString = null;
				}
			}
		}

		public TextAlignment Alignment
		{
			get { return m_Alignment; }
			set { m_Alignment = value; }
		}

		/// <summary>
		/// The brush is owned and reused by this format and the ForeColor setter disposes it, so
		/// callers draw with it but do not dispose it themselves.
		/// </summary>
		internal SolidBrush FontBrush
		{
			get 
			{ 
				if (m_FontBrush == null)
					m_FontBrush = new SolidBrush(ForeColor);
				return m_FontBrush ; 
			}
		}
		
		internal SolidBrush SelectedFontBrush
		{
			get 
			{ 
				if (m_SelectedFontBrush == null)
					m_SelectedFontBrush = new SolidBrush(SelectedForeColor);
				return m_SelectedFontBrush ; 
			}
		}
		
		/// <summary>
		/// One space per indent unit, built once and cached: Indent 3 gives three spaces, and zero
		/// or a negative indent gives an empty string.
		/// </summary>
		internal string IndentString
		{
			get 
			{ 
				if (m_IndentString == null)
				{
					if (m_Indent > 0)
						m_IndentString = new String(' ', m_Indent);
					else
						m_IndentString = "";
				}

				return m_IndentString ; 
			}
		}
	}
}
