/*
 * Extends a list item with a DialogResult value, which defaults to OK and is otherwise taken from
 * whichever constructor supplies one. The text, value and image arguments pass unchanged to the
 * matching ListItem constructors.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Dratalin.UI
{
	public class DialogItem : ListItem 
	{
		/// <summary>
		/// Stays OK for items built with the parameterless constructor.
		/// </summary>
		private DialogResult m_DialogResult = DialogResult.OK;

		public DialogItem ()
		{
		}

		public DialogItem (string[] Text, object Value, ImageList ImageList, int ImageIndex, 
				bool Transparent, Color TransparentColor, 
				DialogResult DialogResult) 
				: base(Text, Value, ImageList, ImageIndex, 
						Transparent, TransparentColor)
		{
			m_DialogResult = DialogResult;
		}

		public DialogItem (string[] Text, object Value, Image Image, 
				bool Transparent, Color TransparentColor, 
				DialogResult DialogResult) 
				: base(Text, Value, Image, Transparent, TransparentColor)
		{
			m_DialogResult = DialogResult;
		}

		public DialogItem (string[] Text, object Value, DialogResult DialogResult) 
				: base(Text, Value)
		{
			m_DialogResult = DialogResult;
		}

		public DialogResult DialogResult
		{
			get { return m_DialogResult; }
			set { m_DialogResult = value; }
		}
	}
}
