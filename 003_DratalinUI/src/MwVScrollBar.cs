/*
 * Draws a vertical scroll bar as a custom control and turns mouse input into an integer Value
 * between Minimum and Maximum. On each paint, OnPaint rebuilds the rectangles for the up and down
 * buttons, the track between them and, unless a drag is under way, the thumb, which it places
 * according to Value. The mouse handlers hit-test against those stored rectangles, so clicks have
 * no effect until the control has painted once. Buttons step by SmallChange, the track steps by
 * LargeChange, and a drag moves the thumb by pointer deltas and maps its top edge back to a value.
 * BeginUpdate and EndUpdate hold off painting between them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Dratalin.UI
{
    public class MwVScrollBar : Control
    {
        #region | Constructor
        public MwVScrollBar()
        {
            this.ForeColor = SystemColors.WindowText;
            this.BackColor = SystemColors.ControlLight;
        }
        #endregion

        #region | Private Variables

        /// <summary>
        /// Off-screen buffer and its bitmap. Both are set up on the first paint. OnResize drops the
        /// bitmap, so the next paint calls the Init overload that takes no bitmap.
        /// </summary>
        private PaintBuffer m_paintBuffer;
        private Bitmap m_bitmap;

        private Gradient m_BackgroundGradient;
        private Color m_ButtonColor = SystemColors.Control;

        private Color m_BackgroundGradientColor = Color.WhiteSmoke;

        private BorderStyle m_BorderStyle = BorderStyle.FixedSingle;

        private Color m_BorderColor = Color.Black;
        private Color m_BorderShadowColor = Color.LightGray;
        private short m_BorderSize = 1;

        private int m_LargeChange = 10;
        private int m_Maximum = 100;
        private int m_Minimum = 1;
        private int m_SmallChange = 1;
        private int m_Value = 1;

        /// <summary>
        /// RECT_HEIGHT is the height in pixels of each arrow button. ARROW_HEIGHT and ARROW_WIDTH
        /// size the filled triangle drawn inside each button.
        /// </summary>
        private const int RECT_HEIGHT = 18;
        private const int ARROW_HEIGHT = 5;
        private const int ARROW_WIDTH = 9;

        /// <summary>
        /// Hit-test rectangles rebuilt by OnPaint. The thumb rectangle stays empty until the first
        /// paint, and SetScrollPosition moves it directly during a drag.
        /// </summary>
        private Rectangle m_UpScroll;
        private Rectangle m_DownScroll;
        private Rectangle m_ScrollPosition;

        /// <summary>
        /// Track between the two buttons, set by OnPaint. CalculateValue and SetScrollPosition both
        /// measure against it.
        /// </summary>
        private Rectangle m_BarRect = new Rectangle();
        /// <summary>
        /// Set from a mouse-down on the thumb until mouse-up. While it is set, OnPaint draws the
        /// thumb where the drag left it, not where Value would put it.
        /// </summary>
        private bool m_InScroll = false;
        /// <summary>
        /// Pointer Y that the next drag delta is measured from.
        /// </summary>
        private int m_ScrollStartY = 0;

        private bool m_SuspendLayout;
        #endregion

        #region | Paint

        /// <summary>
        /// The body is empty so the base class does not erase the background; OnPaint fills the
        /// whole client area itself.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {

        }


        protected override void OnPaint(PaintEventArgs e)
        {
            if (m_SuspendLayout)
                return;

            if (m_paintBuffer == null)
            {
                m_paintBuffer = new PaintBuffer(e, this.ClientRectangle);
                m_bitmap = m_paintBuffer.Bitmap;
            }

            // A null bitmap means this is the first paint or the control was resized, so the
            // buffer is set up from the Graphics and its bitmap is kept. Otherwise the kept bitmap
            // is reused.
            if (m_bitmap == null)
            {
                m_paintBuffer.Init(e.Graphics, this.ClientRectangle);
                m_bitmap = m_paintBuffer.Bitmap;
            }
            else
            {
                m_paintBuffer.Init(e, this.ClientRectangle, m_bitmap);
            }

            Graphics g = m_paintBuffer.Graphics;
            Rectangle ClientRect = this.ClientRectangle;

            GradientHelper.FillGradientRectangle(g, ClientRect, this.BackgroundGradientColor, this.BackColor, this.BackgroundGradient, this.DesignMode);
            Pen ForeColorPen = new Pen(this.ForeColor);
            SolidBrush ForeBrush = new SolidBrush(this.ForeColor);
            this.m_UpScroll = new Rectangle(ClientRect.X, ClientRect.Y, ClientRect.Width, RECT_HEIGHT);
            DrawUpScrollButton(g, this.m_UpScroll, ForeColorPen, ForeBrush, this.BackgroundGradientColor, this.ButtonColor, this.BackgroundGradient);

            this.m_DownScroll = new Rectangle(ClientRect.X, ClientRect.Bottom - RECT_HEIGHT, ClientRect.Width, RECT_HEIGHT);
            DrawDownScrollButton(g, this.m_DownScroll, ForeColorPen, ForeBrush, this.BackgroundGradientColor, this.ButtonColor, this.BackgroundGradient);

            // Shrinking the rectangle by RECT_HEIGHT at top and bottom leaves the track. For
            // example, a control 200 pixels high gets a track 164 pixels high starting at Y 18.
            ClientRect.Inflate(0, -RECT_HEIGHT);
            this.m_BarRect = ClientRect;

            if (this.m_InScroll == false)
                DrawScrollPosition(g, ClientRect, ForeColorPen, this.BackgroundGradientColor, this.ButtonColor, this.BackgroundGradient);
            else
                DrawScroll(g, this.m_ScrollPosition, ForeColorPen, this.BackgroundGradientColor, this.ButtonColor, this.BackgroundGradient);

            ForeColorPen.Dispose();
            ForeBrush.Dispose();

            m_paintBuffer.Flush(false);

            base.OnPaint(e);
        }
        /// <summary>
        /// Clearing the bitmap makes the next OnPaint rebuild the buffer at the new size, and
        /// Refresh repaints at once.
        /// </summary>
        protected override void OnResize(EventArgs e){
            // Destroy the background bitmap to force all the painting stuff to be reinitialized on paint
            if (m_bitmap != null)
            {
                this.m_bitmap.Dispose();
                this.m_bitmap = null;
            }
            base.OnResize(e);
            this.Refresh();
        }
        /// <summary>
        /// Hit tests run in this order: up button, down button, thumb, then the rest of the track.
        /// Each step is clamped to Minimum or Maximum with Math.Max or Math.Min.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e){
            if (this.m_UpScroll.Contains(e.X, e.Y))
            {
                if (this.m_Value > this.m_Minimum)
                {
                    // The Value setter raises ValueChanged when the value differs.
                    this.Value = Math.Max(this.m_Minimum, this.m_Value - this.m_SmallChange);
                }
            }
            else if (this.m_DownScroll.Contains(e.X, e.Y))
            {
                if (this.m_Value < this.m_Maximum)
                {
                    this.Value = Math.Min(this.m_Maximum, this.m_Value + this.m_SmallChange);
                }
            }
            else if (this.m_ScrollPosition.Contains(e.X, e.Y))
            {
                // Pressing the thumb only starts a drag; Value changes later, in OnMouseMove and
                // OnMouseUp.
                this.m_ScrollStartY = e.Y;
                this.m_InScroll = true;
            }
            else if (e.Y < this.m_ScrollPosition.Y && this.m_Value > this.m_Minimum)
            {
                this.Value = Math.Max(this.m_Minimum, this.m_Value - this.m_LargeChange);
            }
            else if (this.m_Value < this.m_Maximum)
            {
                this.Value = Math.Min(this.m_Maximum, this.m_Value + this.m_LargeChange);
            }

            base.OnMouseDown(e);
        }
        protected override void OnMouseMove(MouseEventArgs e){
            if (this.m_InScroll == true)
            {
                // Moves the thumb by the pointer delta, then converts the thumb's top edge into a
                // value.
                SetScrollPosition(e.Y);
                this.Value = CalculateValue(this.m_ScrollPosition.Y);
                // Redraws the thumb under the pointer also when the value stays the same.
                this.Refresh();
            }

            base.OnMouseMove(e);
        }
        protected override void OnMouseUp(MouseEventArgs e){
            if (this.m_InScroll == true)
            {
                // Applies the last pointer position before the drag ends.
                SetScrollPosition(e.Y);
                this.Value = CalculateValue(this.m_ScrollPosition.Y);
                this.m_InScroll = false;
                // Redraws the thumb at the position of the value.
                this.Refresh();
            }

            base.OnMouseUp(e);
        }

        #endregion

        #region | Public Events
        public event EventHandler ValueChanged;

        #endregion

        #region | Public Props

        /// <summary>
        /// Each setter stores the value and calls Refresh, which repaints synchronously unless
        /// BeginUpdate is in effect.
        /// </summary>
        public int LargeChange
        {
            get { return m_LargeChange; }
            set { m_LargeChange = value; Refresh(); }
        }
        public int Maximum
        {
            get { return m_Maximum; }
            set { m_Maximum = value; Refresh(); }
        }
        public int Minimum
        {
            get { return m_Minimum; }
            set { m_Minimum = value; Refresh(); }
        }
        public int SmallChange
        {
            get { return m_SmallChange; }
            set { m_SmallChange = value; Refresh(); }
        }
        public int Value
        {
            get { return m_Value; }
            set
            {
                // The setter does no range check; the mouse handlers clamp before they assign. It
                // repaints before it raises ValueChanged.
                if (m_Value != value)
                {
                    m_Value = value;
                    Refresh();
                    if (this.ValueChanged != null)
                        this.ValueChanged(this, null);
                }
            }
        }


        public Color ButtonColor
        {
            get { return m_ButtonColor; }
            set { m_ButtonColor = value; Refresh(); }
        }

        public BorderStyle BorderStyle
        {
            get { return m_BorderStyle; }
            set
            {
                m_BorderStyle = value;
                Refresh();
            }
        }
    
        public Color BorderColor
        {
            get { return m_BorderColor; }
            set { m_BorderColor = value; Refresh(); }
        }

        public Color BorderShadowColor
        {
            get { return m_BorderShadowColor; }
            set { m_BorderShadowColor = value; Refresh(); }
        }

        public short BorderSize
        {
            get { return m_BorderSize; }
            set { m_BorderSize = value; Refresh(); }
        }

        public Gradient BackgroundGradient
        {
            get { return m_BackgroundGradient; }
            set { m_BackgroundGradient = value; Refresh(); }
        }

        public Color BackgroundGradientColor
        {
            get { return m_BackgroundGradientColor; }
            set { m_BackgroundGradientColor = value; Refresh(); }
        }
    

        /// <summary>
        /// Sets the flag that OnPaint checks, so property changes made before EndUpdate do not
        /// draw. EndUpdate clears the flag and repaints once.
        /// </summary>
        public void BeginUpdate()
        {
            this.m_SuspendLayout = true;
        }

        public void EndUpdate()
        {
            this.m_SuspendLayout = false;
            this.Refresh();
        }

        private bool m_DesignMode;
        /// <summary>
        /// Hides Control.DesignMode. With no Site it returns the value last assigned; otherwise it
        /// returns the site's DesignMode. The result is passed on to GradientHelper.
        /// </summary>
        internal new bool DesignMode
        {
            get
            {
                if (this.Site == null)
                    return this.m_DesignMode;
                else
                    return (this.Site != null && this.Site.DesignMode);
            }
            set
            {
                this.m_DesignMode = value;
            }
        }
        #endregion

        #region | Private Funcs

        
        /// <summary>
        /// Draws a box in the current border style with a gradient inside it. It returns the inner
        /// rectangle, which the arrow methods use to place their triangles.
        /// </summary>
        private Rectangle DrawBorder(Graphics g, Rectangle Rect, Color BackColor, Color BackgroundGradientColor, Gradient BackgroundGradient, bool DesignMode)
        {
            // Fills the whole rect with the border colour, then shrinks it. With BorderSize 1, an
            // 18-pixel-high rect at Y 0 ends up with an inner area at Y 1 and height 15. The right
            // and bottom edges come out one pixel thicker than the left and top.
            if (this.m_BorderStyle == BorderStyle.FixedSingle)
            {
                SolidBrush BorderBrush = new SolidBrush(this.m_BorderColor);

                g.FillRectangle(BorderBrush, Rect);
                BorderBrush.Dispose();
                Rect.Width -= 1;
                Rect.Height -= 1;

                Rect.Inflate(-m_BorderSize, -m_BorderSize);
            }

            GradientHelper.FillGradientRectangle(g, Rect, BackColor, BackgroundGradientColor, BackgroundGradient, DesignMode);

            // Draws shadow strips on the top and left and border strips on the bottom and right,
            // over the gradient already filled, then shrinks the rect by BorderSize.
            if (this.m_BorderStyle == BorderStyle.Fixed3D)
            {
                SolidBrush BorderBrush = new SolidBrush(this.m_BorderShadowColor);

                g.FillRectangle(BorderBrush, Rect.Left, Rect.Top, Rect.Width, m_BorderSize);
                g.FillRectangle(BorderBrush, Rect.Left, Rect.Top, m_BorderSize, Rect.Height);

                BorderBrush.Dispose();
                BorderBrush = new SolidBrush(this.m_BorderColor);
                g.FillRectangle(BorderBrush, Rect.Left, Rect.Bottom - m_BorderSize, Rect.Width, m_BorderSize);
                g.FillRectangle(BorderBrush, Rect.Right - m_BorderSize, Rect.Top + 1, m_BorderSize, Rect.Height - 1);
                BorderBrush.Dispose();

                Rect.Inflate(-m_BorderSize, -m_BorderSize);
            }

            // For styles other than FixedSingle and Fixed3D the rect comes back unchanged.
            return Rect;
        }

        private void DrawUpScrollButton(Graphics g, Rectangle Rect, Pen ForeColorPen, SolidBrush ForeBrush, Color BackColor, Color BackgroundGradientColor, Gradient BackgroundGradient)
        {
            Rect = DrawBorder(g, Rect, BackColor, BackgroundGradientColor, BackgroundGradient, this.DesignMode);

            // Example: an inner rect at X 1, Y 1 with width 14 and height 15 gives x1 2, x2 12,
            // base Y 11, apex (7, 5). That is an upward triangle in the lower part of the button.
            int x1 = Rect.X - 1 + (Rect.Width - ARROW_WIDTH) / 2;
            int x2 = x1 + ARROW_WIDTH + 1;
            int bottom = Rect.Y - 1 + 3 * Rect.Height / 4;
            int top = bottom - ARROW_HEIGHT - 1;

            Point[] p = { new Point(x1, bottom), new Point(x2, bottom), new Point(x1 + ARROW_HEIGHT, top) };
            g.FillPolygon(ForeBrush, p);
        }

        private void DrawDownScrollButton(Graphics g, Rectangle Rect, Pen ForeColorPen, SolidBrush ForeBrush, Color BackColor, Color BackgroundGradientColor, Gradient BackgroundGradient)
        {
            Rect = DrawBorder(g, Rect, BackColor, BackgroundGradientColor, BackgroundGradient, this.DesignMode);

            // For the same 14-by-15 inner rect at X 1, x1 is 3, x2 12, the base sits 5 pixels
            // below Rect.Y and the apex is at X 7, five pixels lower.
            int x1 = Rect.X + (Rect.Width - ARROW_WIDTH) / 2;
            int x2 = x1 + ARROW_WIDTH;
            int top = Rect.Y + 2 + Rect.Height / 4;
            int bottom = top + ARROW_HEIGHT;

            Point[] p ={ new Point(x1, top), new Point(x2, top), new Point(x1 + ARROW_HEIGHT - 1, bottom) };
            g.FillPolygon(ForeBrush, p);
        }

        private void DrawScrollPosition(Graphics g, Rectangle Rect, Pen ForeColorPen, Color BackColor, Color BackgroundGradientColor, Gradient BackgroundGradient)
        {
            // The thumb height shrinks as the range grows relative to LargeChange. Example: range
            // 1 to 100, LargeChange 10 and a 200-pixel track give Range 9.9 and a thumb height of
            // 18. Value 50 then gives offset 49 times 182/99, which truncates to 90.
            double Range = (double)(this.m_Maximum - this.m_Minimum) / this.m_LargeChange;
            int ScrollHeight = (int)(Rect.Height / (Range + 1));

            int ActualValue = this.m_Value - this.m_Minimum;
            double ScrollPixelMove = (double)(Rect.Height - ScrollHeight) / (this.m_Maximum - this.m_Minimum);
            int y = Rect.Y + (int)(ActualValue * ScrollPixelMove);
            // Keeps rounding from pushing the thumb past the bottom of the track.
            if (y + ScrollHeight > Rect.Bottom)
                y = Rect.Bottom - ScrollHeight;

            this.m_ScrollPosition = new Rectangle(Rect.X, y, Rect.Width, ScrollHeight);

            DrawScroll(g, this.m_ScrollPosition, ForeColorPen, BackColor, BackgroundGradientColor, BackgroundGradient);
        }

        private void DrawScroll(Graphics g, Rectangle Rect, Pen ForeColorPen, Color BackColor, Color BackgroundGradientColor, Gradient BackgroundGradient)
        {
            // The inner rectangle returned by DrawBorder is not used; the thumb is just a bordered
            // box.
            DrawBorder(g, Rect, BackColor, BackgroundGradientColor, BackgroundGradient, this.DesignMode);
        }

        /// <summary>
        /// Inverse of the placement in DrawScrollPosition. With the numbers traced there, a thumb
        /// top 90 pixels into the track gives 1 plus the truncation of 90 times 99/182, which is
        /// 49.
        /// </summary>
        private int CalculateValue(int YPosition)
        {
            double ScrollPixelMove = (double)(this.m_Maximum - this.m_Minimum) / (this.m_BarRect.Height - this.m_ScrollPosition.Height);
            return this.m_Minimum + (int)(ScrollPixelMove * (YPosition - this.m_BarRect.Y));
        }

        /// <summary>
        /// Moves the thumb by the pointer's movement since m_ScrollStartY and keeps it inside the
        /// track. While the thumb is clamped, the start Y is not updated, so pointer movement past
        /// the end of the track is measured from the last unclamped position.
        /// </summary>
        private void SetScrollPosition(int MouseY)
        {
            int NewY = MouseY - this.m_ScrollStartY;
            this.m_ScrollPosition.Y += NewY;

            if (this.m_ScrollPosition.Y < this.m_BarRect.Top)
                this.m_ScrollPosition.Y = this.m_BarRect.Top;
            else if (this.m_ScrollPosition.Y > this.m_BarRect.Bottom - this.m_ScrollPosition.Height)
                this.m_ScrollPosition.Y = this.m_BarRect.Bottom - this.m_ScrollPosition.Height;
            else
                this.m_ScrollStartY = MouseY;
        }
        #endregion
    }
}
