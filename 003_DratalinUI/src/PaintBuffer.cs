/*
 * Double-buffers painting: callers draw on the Graphics property, which targets an off-screen
 * bitmap sized to the drawing rectangle. Flush then copies the bitmap onto the target at the
 * rectangle's X and Y. Drawing therefore uses bitmap coordinates, with (0, 0) at the rectangle's
 * top-left corner. The Init overloads let one instance be reused after a Flush.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Dratalin.UI
{
	public class PaintBuffer
	{
		private Graphics m_bufferedGraphics;
		private Graphics m_targetGraphics;
		private Rectangle m_drawingRectangle;
		private Bitmap m_bitmap;
		public PaintBuffer(PaintEventArgs e, Rectangle drawingRectangle)
		{
			m_targetGraphics = e.Graphics;
			m_drawingRectangle = drawingRectangle;
			// An empty or negative-size rectangle creates no bitmap. Drawing then goes straight to
			// the target, and Flush does nothing because m_bitmap is null.
			if (m_drawingRectangle.Width > 0 && m_drawingRectangle.Height > 0) 
			{
				m_bitmap = new Bitmap(m_drawingRectangle.Width , m_drawingRectangle.Height);
				m_bufferedGraphics = Graphics.FromImage(m_bitmap);
			} 
			else 
				m_bufferedGraphics = m_targetGraphics;
	
		}

        public PaintBuffer(Graphics g, Rectangle drawingRectangle)
        {
            m_targetGraphics = g;
            m_drawingRectangle = drawingRectangle;
            if (m_drawingRectangle.Width > 0 && m_drawingRectangle.Height > 0)
            {
                m_bitmap = new Bitmap(m_drawingRectangle.Width, m_drawingRectangle.Height);
                m_bufferedGraphics = Graphics.FromImage(m_bitmap);
            }
            else
                m_bufferedGraphics = m_targetGraphics;
        }

        /// <summary>
        /// Draws into a bitmap supplied by the caller, whose size is not checked against the
        /// rectangle. The parameterless Flush disposes that bitmap too.
        /// </summary>
        public PaintBuffer(PaintEventArgs e, Rectangle drawingRectangle, Bitmap bitmap)
        {
            m_targetGraphics = e.Graphics;
            m_drawingRectangle = drawingRectangle;
            m_bitmap = bitmap;
            m_bufferedGraphics = Graphics.FromImage(m_bitmap);
        }
        public void Init(Graphics g, Rectangle drawingRectangle)
        {
            m_targetGraphics = g;
            m_drawingRectangle = drawingRectangle;
            if (m_drawingRectangle.Width > 0 && m_drawingRectangle.Height > 0)
            {
                m_bitmap = new Bitmap(m_drawingRectangle.Width, m_drawingRectangle.Height);
                m_bufferedGraphics = Graphics.FromImage(m_bitmap);
            }
            else
                m_bufferedGraphics = m_targetGraphics;
        }

        public void Init(PaintEventArgs e, Rectangle drawingRectangle, Bitmap bitmap)
        {
            m_targetGraphics = e.Graphics;
            m_drawingRectangle = drawingRectangle;
            m_bitmap = bitmap;
            m_bufferedGraphics = Graphics.FromImage(m_bitmap);
        }
        public Graphics Graphics
		{
			get{return m_bufferedGraphics;}
            set { m_bufferedGraphics = value; }
		}

		/// <summary>
		/// After this call the buffered Graphics and the bitmap are disposed, so Init has to be
		/// called before drawing again.
		/// </summary>
		public void Flush()
		{
			if(m_bitmap != null && m_targetGraphics != null)
			{
				m_targetGraphics.DrawImage(m_bitmap, m_drawingRectangle.X, m_drawingRectangle.Y);
				if(m_bufferedGraphics != m_targetGraphics)
					m_bufferedGraphics.Dispose();
				m_bitmap.Dispose();
			}
		}
		/// <summary>
		/// Passing false keeps the bitmap for reuse with Init(e, rect, bitmap), which builds a new
		/// Graphics for it. The buffered Graphics is still disposed.
		/// </summary>
		public void Flush(bool flushBitmap)
		{
			if(m_bitmap != null && m_targetGraphics != null)
			{
				m_targetGraphics.DrawImage(m_bitmap, m_drawingRectangle.X, m_drawingRectangle.Y);
				if(m_bufferedGraphics != m_targetGraphics)
					m_bufferedGraphics.Dispose();
				if(flushBitmap)
					m_bitmap.Dispose();
			}
		}

        /// <summary>
        /// Copies the bitmap onto a different target from the one given at construction. The stored
        /// target is not used.
        /// </summary>
        public void Flush(Graphics targetGraphics)
        {
            if (m_bitmap != null && targetGraphics != null)
            {
                targetGraphics.DrawImage(m_bitmap, m_drawingRectangle.X, m_drawingRectangle.Y);
                if (m_bufferedGraphics != targetGraphics)
                    m_bufferedGraphics.Dispose();
                m_bitmap.Dispose();
            }
        }


        public Bitmap Bitmap
        {
            get { return m_bitmap; }
        }
    }

}
