/*
 * Lets a settings object tell its owning control that it changed. NotifyControl finds a public
 * method named SubComponentChanged on the control's runtime type by reflection and calls it with
 * this object's Type; nothing happens when there is no control or no such method.
 */
using System;
using System.Windows.Forms;
using System.Reflection;

namespace Dratalin.UI
{
	public class SubComponent 
	{
		private Control m_controlRef = null;

		public SubComponent()
		{
		}

		internal Control ControlRef 
		{
			get { return m_controlRef; }
			set { m_controlRef = value; }
		}
    
		internal void NotifyControl() 
		{
			if (m_controlRef != null) 
			{
				Type   controlType = m_controlRef.GetType();
				MethodInfo mi = controlType.GetMethod("SubComponentChanged");

				if (mi != null) 
					mi.Invoke(m_controlRef, new object[]{this.GetType()});
			}
		}
	}
}
