/*
 * Drives controls from tests by calling their protected mouse and key handlers through reflection,
 * so no real input or focus is needed. It also gives the centre of a rectangle and a solid-colour
 * bitmap. The assembly attribute makes the tests run one at a time.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

// The controls are shown in real forms under Xvfb; one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Dratalin.UI.Tests
{
    /// <summary>
    /// Drives a control through its own protected mouse and key handlers.
    /// </summary>
    static class Ui
    {
        public static void Call(Control c, string handler, EventArgs e)
        {
            // The MethodInfo comes from Control, and invoking it dispatches virtually to the
            // override in c's own class.
            typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
        }

        public static void Press(Control c, Point p)
        {
            // Press and release carry a click count of 1; Move carries 0 but keeps the left button
            // down, so the handlers see a drag.
            Call(c, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
        }

        public static void Move(Control c, Point p)
        {
            Call(c, "OnMouseMove", new MouseEventArgs(MouseButtons.Left, 0, p.X, p.Y, 0));
        }

        public static void Release(Control c, Point p)
        {
            Call(c, "OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
        }

        public static void Click(Control c, Point p)
        {
            Press(c, p);
            Release(c, p);
        }

        public static void Key(Control c, Keys key)
        {
            Call(c, "OnKeyDown", new KeyEventArgs(key));
        }

        public static Point Centre(Rectangle r)
        {
            // Integer division rounds down: a rectangle at (10, 20) sized 5 x 7 gives (12, 23).
            return new Point(r.X + r.Width / 2, r.Y + r.Height / 2);
        }

        public static Bitmap Solid(Color colour)
        {
            // An 8 x 8 bitmap of one colour; the caller owns it.
            Bitmap bmp = new Bitmap(8, 8);
            using (Graphics g = Graphics.FromImage(bmp))
                g.Clear(colour);
            return bmp;
        }
    }
}
