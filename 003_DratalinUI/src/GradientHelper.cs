/*
 * Draws a rectangle filled with a two-colour linear gradient by calling the native GradientFill
 * function, trying first the device library (Coredll.dll) and then the desktop one (Msimg32.dll).
 * FillGradientRectangle is the entry point: it picks the library, calls one of the two
 * GradientFillRect wrappers, and falls back to a solid fill in the start colour when the gradient
 * call fails. Each wrapper builds a two-vertex, one-rectangle mesh, borrows the Graphics' device
 * context for the native call and always releases it afterwards.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Dratalin.UI
{
	internal class GradientHelper
	{
		/// <summary>
		/// Field order and types follow the native vertex layout, since the struct is marshalled as
		/// is: two int coordinates, then four 16-bit colour channels.
		/// </summary>
		public struct TRIVERTEX
		{
			public int x;
			public int y;
			public ushort Red;
			public ushort Green;
			public ushort Blue;
			public ushort Alpha;

			public TRIVERTEX(int x, int y, Color color) :
				this(x, y, color.R, color.G, color.B, color.A)
			{
			}

			public TRIVERTEX(int x, int y, 
				ushort red, ushort green, ushort blue, ushort alpha)
			{
				this.x = x;
				this.y = y;

				// The native channels are 16-bit, so each 8-bit Color channel is moved into the
				// high byte. Example: 255 becomes 0xFF00 (65280) and 128 becomes 0x8000.
				Red = (ushort)(red << 8);
				Green = (ushort)(green << 8);
				Blue = (ushort)(blue << 8);
				Alpha = (ushort)(alpha << 8);
			}
		}

		/// <summary>
		/// Holds indices into the vertex array, naming the vertices used as the upper-left and
		/// lower-right corners of one gradient rectangle.
		/// </summary>
		public struct GRADIENT_RECT
		{
			public uint UpperLeft;
			public uint LowerRight;

			public GRADIENT_RECT(uint ul, uint lr)
			{
				this.UpperLeft = ul;
				this.LowerRight = lr;
			}
		}

		private const uint GRADIENT_FILL_RECT_H = 0x00000000;
		private const uint GRADIENT_FILL_RECT_V = 0x00000001;
		private const int GRADIENT_FILL_TRIANGLE = 0x00000002;
		private const int GRADIENT_FILL_OP_FLAG = 0x000000ff;
		private const int SRCCOPY = 0x00CC0020;

		/// <summary>
		/// Both imports share one signature and differ only in the library loaded, so the wrappers
		/// build identical arguments for either.
		/// </summary>
		[DllImport("Coredll.dll", EntryPoint = "GradientFill")]
		internal static extern bool GradientFill(
			IntPtr hdc,           
			TRIVERTEX[] pVertex, uint dwNumVertex,
			GRADIENT_RECT[] pMesh, uint dwNumMesh,
			uint dwMode
			);

        [DllImport("Msimg32.dll", EntryPoint = "GradientFill")]
        internal static extern bool GradientFill32(
            IntPtr hdc,
            TRIVERTEX[] pVertex, uint dwNumVertex,
            GRADIENT_RECT[] pMesh, uint dwNumMesh,
            uint dwMode
            );

		internal static bool GradientFillRect(Graphics Graphics, Rectangle Rectangle, Color StartColor, Color EndColor, bool Vertical)
		{
			// The end vertex sits at Right and Bottom, one past the last pixel. Example: a
			// rectangle at (10, 20) sized 100x50 gives vertices (10, 20) and (110, 70).
			TRIVERTEX[] v = new TRIVERTEX[] {new TRIVERTEX(Rectangle.X, Rectangle.Y, StartColor), 
													 new TRIVERTEX(Rectangle.Right, Rectangle.Bottom, EndColor)};

			// Indices 0 and 1 pick the two vertices as the rectangle's corners.
			GRADIENT_RECT[] g = new GRADIENT_RECT[] {new GRADIENT_RECT(0, 1)};

			try
			{

				// The DC is held only for the native call, and the finally releases it even when
				// the call throws. The Graphics object is then usable again.
				IntPtr hdc = Graphics.GetHdc();
				try
				{
					return GradientFill(hdc, v, (uint)v.Length, g, (uint)g.Length, Vertical == true?GRADIENT_FILL_RECT_V:GRADIENT_FILL_RECT_H);
				}
				finally
				{
					Graphics.ReleaseHdc(hdc);
				}
			}
			catch (DllNotFoundException)
			{
				// Off the device the caller's catch tries the desktop library instead.
				throw;
			}
			catch
			{
			}
			return false;
		}

        internal static bool GradientFillRect32(Graphics Graphics, Rectangle Rectangle, Color StartColor, Color EndColor, bool Vertical)
        {
            TRIVERTEX[] v = new TRIVERTEX[] {new TRIVERTEX(Rectangle.X, Rectangle.Y, StartColor), 
													 new TRIVERTEX(Rectangle.Right, Rectangle.Bottom, EndColor)};

            GRADIENT_RECT[] g = new GRADIENT_RECT[] {new GRADIENT_RECT(0, 1)};

            try
            {

                IntPtr hdc = Graphics.GetHdc();
                try
                {
                    return GradientFill32(hdc, v, (uint)v.Length, g, (uint)g.Length, Vertical == true ? GRADIENT_FILL_RECT_V : GRADIENT_FILL_RECT_H);
                }
                finally
                {
                    Graphics.ReleaseHdc(hdc);
                }
            }
            catch
            {
            }
            return false;
        }

		internal static void FillGradientRectangle(Graphics g, Rectangle rc, Color StartColor, Color EndColor, Gradient Gradient, bool DesignMode)
		{
			SolidBrush b = new SolidBrush(StartColor);
			if(Gradient == Gradient.None)
			{
				g.FillRectangle(b, rc);
			}
			else
			{
				// In design mode only the desktop library is tried. Otherwise the device library
				// is tried first. When a wrapper returns false, the rectangle is filled with
				// StartColor alone.
				if(DesignMode)
				{
                    if(!GradientFillRect32(g, rc, StartColor, EndColor, Gradient == Gradient.Vertical))
						g.FillRectangle(b, rc);
					
				}
				else
				{
					try
					{
						if(!GradientFillRect(g, rc, StartColor, EndColor, Gradient == Gradient.Vertical))
							g.FillRectangle(b, rc);
					}
					catch
					{
						// Reached when Coredll.dll is missing, which GradientFillRect lets
						// escape; the desktop helper catches its own exceptions.
						if(!GradientFillRect32(g, rc, StartColor, EndColor, Gradient == Gradient.Vertical))
							g.FillRectangle(b, rc);
					}
				}
			}
			b.Dispose();
		}
		
	}
}
