/*
 * An owner-drawn list control that draws a border, an optional title bar and its list items into a
 * kept bitmap, and scrolls with its own child scrollbar. Property setters store a value, often
 * copy it onto the scrollbar, and call Refresh; setting m_Repaint as well asks for a full layout
 * pass that redraws the border and title bar and recomputes m_ListRectangle. OnPaint either
 * redraws one item requested through DrawListItem or runs the full pass, where DrawListItems lays
 * items out from m_ScrollStartIndex downward and records which ones fit. The mouse handlers
 * hit-test against the item rectangles kept from the last paint, and dragging moves the scrollbar
 * Value, whose ValueChanged handler sets the first visible item.
 */
using System.Drawing;

namespace Dratalin.UI
{
    #region enums

    /// <summary>
    /// Selects a gradient fill for the list background and the scrollbar; None is 0, so a field
    /// left at its default has no gradient.
    /// </summary>
    public enum Gradient
    {
        None = 0,
        Horizontal = 1,
        Vertical = 2
    }

    #endregion

    public class MwList : System.Windows.Forms.Control
    {
        #region Event Handlers

        /// <summary>
        /// Raised with null event args from SetSelectedIndex, which the SelectedIndex setter, a
        /// mouse click and the Up and Down keys all reach.
        /// </summary>
        public event System.EventHandler SelectedIndexChanged;
        /// <summary>
        /// Raised on mouse up only when the press and the release fall on the same item and no
        /// drag-scroll happened in between.
        /// </summary>
        public event System.EventHandler ItemClicked;
        /// <summary>
        /// Raised after ItemClicked when the release point is also inside that item's
        /// ImageRectangle.
        /// </summary>
        public event System.EventHandler ItemImageClicked;

        #endregion

        #region Constructor

        public MwList()
        {
            // Field initializers have already run, so the scrollbar exists here; its updates stay
            // held until the first OnPaint calls EndUpdate on it.
            m_VScroll.BeginUpdate();
            // Goes through the BackColor override, so the scrollbar gets the same color.
            BackColor = SystemColors.Window;
            SetupScrollBar();
            m_Titlebar.ControlRef = this;
            m_ListItems.Parent = this;
            m_ListItems.CollectionChanged += new System.EventHandler(m_ListItems_CollectionChanged);
            m_LineFormats.CollectionChanged += new System.EventHandler(m_LineFormats_CollectionChanged);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Copies the color onto the scrollbar so both areas match.
        /// </summary>
        public override Color BackColor
        {
            get { return base.BackColor; }
            set
            {
                m_VScroll.BackColor = value;
                base.BackColor = value;
            }
        }

        public override Color ForeColor
        {
            get { return base.ForeColor; }
            set
            {
                m_VScroll.ForeColor = value;
                base.ForeColor = value;
            }
        }

        /// <summary>
        /// Border changes set m_Repaint because the border decides the inner rectangle that the
        /// list and scrollbar are laid out in.
        /// </summary>
        public System.Windows.Forms.BorderStyle BorderStyle
        {
            get { return m_BorderStyle; }
            set
            {
                m_BorderStyle = value;
                m_VScroll.BorderStyle = m_BorderStyle;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color BorderColor
        {
            get { return m_BorderColor; }
            set
            {
                m_BorderColor = value;
                m_VScroll.BorderColor = m_BorderColor;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color BorderShadowColor
        {
            get { return m_BorderShadowColor; }
            set
            {
                m_BorderShadowColor = value;
                m_VScroll.BorderShadowColor = m_BorderShadowColor;
                m_Repaint = true;
                Refresh();
            }
        }

        /// <summary>
        /// Width in pixels that DrawBorder takes off each side; DrawListItems also uses it to find
        /// the lowest row items may reach.
        /// </summary>
        public short BorderSize
        {
            get { return m_BorderSize; }
            set
            {
                m_BorderSize = value;
                m_Repaint = true;
                Refresh();
            }
        }

        /// <summary>
        /// These scrollbar styling setters only pass the value to m_VScroll and force a full
        /// repaint.
        /// </summary>
        public System.Windows.Forms.BorderStyle ScrollbarBorderStyle
        {
            get { return m_VScroll.BorderStyle; }
            set
            {
                m_VScroll.BorderStyle = value;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color ScrollbarBorderColor
        {
            get { return m_VScroll.BorderColor; }
            set
            {
                m_VScroll.BorderColor = value;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color ScrollbarBorderShadowColor
        {
            get { return m_VScroll.BorderShadowColor; }
            set
            {
                m_VScroll.BorderShadowColor = value;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color ScrollbarButtonColor
        {
            get { return m_VScroll.ButtonColor; }
            set
            {
                m_VScroll.ButtonColor = value;
                m_Repaint = true;
                Refresh();
            }
        }

        /// <summary>
        /// Sets only Refresh, not m_Repaint; the scrollbar draws its own gradient.
        /// </summary>
        public Gradient ScrollbarBackgroundGradient
        {
            get { return m_VScroll.BackgroundGradient; }
            set
            {
                m_VScroll.BackgroundGradient = value;
                Refresh();
            }
        }

        public Color ScrollbarBackgroundGradientColor
        {
            get { return m_VScroll.BackgroundGradientColor; }
            set
            {
                m_VScroll.BackgroundGradientColor = value;
                Refresh();
            }
        }

        /// <summary>
        /// A full repaint is needed so PositionScrollBar moves the bar's Left edge to match the new
        /// width.
        /// </summary>
        public int ScrollbarWidth
        {
            get { return m_VScroll.Width; }
            set
            {
                m_VScroll.Width = value;
                m_Repaint = true;
                Refresh();
            }
        }

        public Color DividerColor
        {
            get { return m_DividerColor; }
            set
            {
                m_DividerColor = value;
                Refresh();
            }
        }

        /// <summary>
        /// Number of one-pixel divider lines drawn above each item; 0 draws none.
        /// </summary>
        public int DividerWidth
        {
            get { return m_DividerWidth; }
            set
            {
                m_DividerWidth = value;
                Refresh();
            }
        }

        public Gradient BackgroundGradient
        {
            get { return m_BackgroundGradient; }
            set
            {
                m_BackgroundGradient = value;
                Refresh();
            }
        }

        public Color BackgroundGradientColor
        {
            get { return m_BackgroundGradientColor; }
            set
            {
                m_BackgroundGradientColor = value;
                Refresh();
            }
        }

        public Color SelectedGradientColor
        {
            get { return m_SelectedGradientColor; }
            set
            {
                m_SelectedGradientColor = value;
                Refresh();
            }
        }

        /// <summary>
        /// The value must not be null, because the setter writes ControlRef on it right away.
        /// </summary>
        public Titlebar Titlebar
        {
            get { return m_Titlebar; }
            set
            {
                m_Titlebar = value;
                m_Titlebar.ControlRef = this; 
                m_Repaint = true;
                Refresh();
            }
        }

        public ListItemCollection ListItems
        {
            get { return m_ListItems; }
        }

        /// <summary>
        /// With Toggle, a click on an item's image flips that item's Value; the setter does not
        /// redraw.
        /// </summary>
        public SelectMode SelectMode
        {
            get { return m_SelectMode; }
            set { m_SelectMode = value; }
        }

        public LineFormatCollection LineFormats
        {
            get { return m_LineFormats; }
        }

        public int Padding
        {
            get { return m_Padding; }
            set
            {
                m_Padding = value;
                Refresh();
            }
        }

        /// <summary>
        /// -1 means nothing is selected; the setter applies the range and scroll rules of
        /// SetSelectedIndex.
        /// </summary>
        public int SelectedIndex
        {
            get { return m_SelectedIndex; }
            set { SetSelectedIndex(value); }
        }

        /// <summary>
        /// Returns null when nothing is selected or the stored index is no longer below the item
        /// count.
        /// </summary>
        public ListItem SelectedItem
        {
            get
            {
                if (m_SelectedIndex > -1 && SelectedIndex < ListItems.Count)
                    return ListItems[m_SelectedIndex];
                else
                    return null;
            }
        }

        public object SelectedValue
        {
            get
            {
                if (m_SelectedIndex > -1 && SelectedIndex < ListItems.Count)
                    return ListItems[m_SelectedIndex].Value;
                else
                    return null;
            }
        }

        public Color SelectedColor
        {
            get { return m_SelectedColor; }
            set
            {
                m_SelectedColor = value;
                Refresh();
            }
        }

        /// <summary>
        /// When true, only the selected item is left expanded; SetExpansion applies the rule to
        /// every item at once.
        /// </summary>
        public bool AutoExpand
        {
            get { return m_AutoExpand; }
            set
            {
                m_AutoExpand = value;
                SetExpansion();
                Refresh();
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Marks one item for a quick redraw on the next paint. The request is ignored before the
        /// first paint has created the buffer, and for indexes outside the list.
        /// </summary>
        public void DrawListItem(int ItemIndex)
        {
            if (m_paintBuffer == null)
                return;

            if (ItemIndex < 0 || ItemIndex >= ListItems.Count)
                return;

            m_ItemToDraw = ItemIndex;
            m_QuickDraw = true;
            Refresh();
        }

        /// <summary>
        /// Painting stays off until EndUpdate. No count is kept, so one EndUpdate resumes painting
        /// after any number of BeginUpdate calls.
        /// </summary>
        public void BeginUpdate()
        {
            m_SuspendLayout = true;
            m_VScroll.BeginUpdate();
        }

        public void EndUpdate()
        {
            m_SuspendLayout = false;
            m_VScroll.EndUpdate();
            Refresh();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Sets the first visible item; values outside the list are ignored. The list area is
        /// cleared and redrawn without a full repaint.
        /// </summary>
        private void SetScrollIndex(int NewIndex)
        {
            if (NewIndex < 0 || NewIndex >= ListItems.Count)
                return;

            m_ScrollStartIndex = NewIndex;
            Refresh();
        }

        /// <summary>
        /// Examples with 5 items: from 2 to 7, the index is out of range, so the selection is
        /// cleared to -1 and the event fires; from -1 to 7 nothing changes; from 0 to -1 the
        /// selection is cleared.
        /// </summary>
        private void SetSelectedIndex(int NewIndex)
        {
            bool IndexChanged = (NewIndex != SelectedIndex);

            if (!IndexChanged)
                return;

            if (NewIndex < -1 || NewIndex >= ListItems.Count)
            {
                // Nothing was selected either, so nothing changes.
                if (SelectedIndex == -1)
                    return;
                NewIndex = -1;
            }
            else if (NewIndex != -1)
            {
                // An item outside the range that was visible at the last paint becomes the first
                // visible item, and the scrollbar Value is moved to match.
                if (NewIndex < m_ScrollStartIndex || NewIndex > m_ScrollEndIndex)
                {
                    m_ScrollStartIndex = NewIndex;
                    m_VScroll.Value = m_ScrollStartIndex;
                }
            }

            // The index must be stored before SetExpansion, which reads SelectedIndex to choose
            // the item to keep expanded.
            m_SelectedIndex = NewIndex;
            SetExpansion();
            Refresh();

            if (IndexChanged && SelectedIndexChanged != null)
                SelectedIndexChanged(this, null);
        }
        /// <summary>
        /// With AutoExpand off, every item is expanded. With it on, only the selected item is
        /// expanded, so all items collapse when the index is -1.
        /// </summary>
        private void SetExpansion()
        {
            int Index = 0;
            foreach (ListItem ListItem in ListItems)
            {
                if (m_AutoExpand && Index != SelectedIndex)
                {
                    ListItem.Expanded = false;
                }
                else
                {
                    ListItem.Expanded = true;
                }
                Index++;
            }
        }

        /// <summary>
        /// Draws the border and background and returns the rectangle left inside them. For
        /// FixedSingle, a 100x50 rectangle with size 1 is filled with the border color and then
        /// shrunk to 98x48 at (1,1) before the BackColor fill. Fixed3D fills BackColor first, draws
        /// the top and left strips in the border color and the bottom and right strips in the
        /// shadow color, then shrinks. Any other style just fills BackColor with no inset.
        /// </summary>
        private Rectangle DrawBorder(Graphics g, Rectangle Rect)
        {
            SolidBrush BorderBrush;

            if (m_BorderStyle == System.Windows.Forms.BorderStyle.FixedSingle)
            {
                BorderBrush = new SolidBrush(m_BorderColor);
                g.FillRectangle(BorderBrush, Rect);
                Rect.Inflate(-m_BorderSize, -m_BorderSize);
                // Each brush is disposed before the variable is pointed at a new one, and the last
                // one is disposed at the end.
                BorderBrush.Dispose();
            }

            BorderBrush = new SolidBrush(BackColor);
            g.FillRectangle(BorderBrush, Rect);

            if (m_BorderStyle == System.Windows.Forms.BorderStyle.Fixed3D)
            {
                BorderBrush.Dispose();
                BorderBrush = new SolidBrush(m_BorderColor);
                g.FillRectangle(BorderBrush, Rect.Left, Rect.Top,
                    Rect.Right, Rect.Top + m_BorderSize);
                g.FillRectangle(BorderBrush, Rect.Left, Rect.Top,
                    Rect.Left + m_BorderSize, Rect.Bottom);

                BorderBrush.Dispose();
                BorderBrush = new SolidBrush(m_BorderShadowColor);
                g.FillRectangle(BorderBrush, Rect.Left, Rect.Bottom - m_BorderSize,
                    Rect.Right, Rect.Bottom);
                g.FillRectangle(BorderBrush, Rect.Right - m_BorderSize, Rect.Top + m_BorderSize,
                    Rect.Right, Rect.Bottom);

                Rect.Inflate(-m_BorderSize, -m_BorderSize);
            }

            BorderBrush.Dispose();

            return Rect;
        }

        /// <summary>
        /// Draws items from m_ScrollStartIndex down the remaining area, using the first LineFormat
        /// (or a new default one) as the base format. It records the last item that fit in
        /// m_ScrollEndIndex and shows the scrollbar when the list is scrolled or does not fit.
        /// </summary>
        private void DrawListItems(Graphics g, Rectangle Rect)
        {
            LineFormat Format;

            if (LineFormats == null || LineFormats.Count < 1)
                Format = new LineFormat();
            else
                Format = LineFormats[0];

            // Once scrolled away from the top, the scrollbar stays visible even if every remaining
            // item fits.
            bool ShowScrollBar = (m_ScrollStartIndex != 0);

            // Float coordinates carry the running top edge; each ListItem.Draw returns a rectangle
            // whose Y is where the next item starts.
            RectangleF NonIntRect = new RectangleF(Rect.X, Rect.Y, Rect.Width, Rect.Height);
            Pen DividerPen = new Pen(m_DividerColor);

            for (int ItemIndex = m_ScrollStartIndex; ItemIndex < ListItems.Count; ItemIndex++)
            {
                ListItem ListItem = ListItems[ItemIndex];

                // With DividerWidth 2, lines are drawn at Y and Y+1, and the item then starts at
                // Y+2.
                for (int DivWidth = 0; DivWidth < m_DividerWidth; DivWidth++)
                {
                    g.DrawLine(DividerPen, Rect.X,
                        (int)NonIntRect.Y, Rect.Right - 1, (int)NonIntRect.Y);
                    NonIntRect.Y += 1;
                    NonIntRect.Height -= 1;
                }

                if (ItemIndex == m_SelectedIndex)
                {
                    NonIntRect.Y = ListItem.Draw(Format, LineFormats, m_SelectedColor, m_BackgroundGradient,
                                    m_SelectedGradientColor, true, m_Padding, g, NonIntRect, DesignMode).Y;
                }
                else
                {
                    NonIntRect.Y = ListItem.Draw(Format, LineFormats, BackColor,
                        m_BackgroundGradient, m_BackgroundGradientColor,
                        false, m_Padding, g, NonIntRect, DesignMode).Y;
                }

                // An item that comes back with an empty Rectangle did not fit, so the previous
                // item is the last visible one.
                if (ListItem.Rectangle == Rectangle.Empty)
                {
                    m_ScrollEndIndex = ItemIndex - 1;
                    ShowScrollBar = true;
                    break;
                }

                m_ScrollEndIndex = ItemIndex;

                //If we dont have any height left we're done
                if (NonIntRect.Y >= (this.ClientRectangle.Bottom - m_BorderSize))
                {
                    ShowScrollBar = true;
                    break;
                }

                // Keeps the remaining height from reaching past the bottom limit, so the next item
                // is drawn only within the visible area.
                NonIntRect.Height = NonIntRect.Height - ListItem.Rectangle.Height;
                if (NonIntRect.Bottom > (this.ClientRectangle.Bottom - m_BorderSize))
                    NonIntRect.Height = this.ClientRectangle.Bottom - m_BorderSize - NonIntRect.Y;
            }

            DividerPen.Dispose();

            if (ShowScrollBar)
                m_VScroll.Visible = true;
            else
                m_VScroll.Visible = false;
        }

        /// <summary>
        /// Redraws the item at m_ItemToDraw inside the rectangle it got in the last full pass, with
        /// selected or normal colors. The index is the one DrawListItem checked against the list.
        /// </summary>
        private void DrawItem()
        {
            ListItem ItemToDraw = ListItems[m_ItemToDraw];
            Graphics g = m_paintBuffer.Graphics;
            LineFormat Format;

            if (LineFormats == null || LineFormats.Count < 1)
                Format = new LineFormat();
            else
                Format = LineFormats[0];

            RectangleF Rect = ItemToDraw.Rectangle;

            if (m_ItemToDraw == m_SelectedIndex)
                ItemToDraw.DrawItem(Format, LineFormats, m_SelectedColor, m_BackgroundGradient,
                                    m_SelectedGradientColor, true, m_Padding, g, Rect, DesignMode);
            else
                ItemToDraw.DrawItem(Format, LineFormats, BackColor,m_BackgroundGradient,
                                    m_BackgroundGradientColor, false, m_Padding, g, Rect, DesignMode);
        }

        /// <summary>
        /// The scrollbar Value counts items: a change of 1 scrolls one item, and Minimum 0 is the
        /// top. The bar starts hidden, and PositionScrollBar later sets its final place and size.
        /// </summary>
        private void SetupScrollBar()
        {
            m_VScroll.Visible = false;
            m_VScroll.Width = 20;

            m_VScroll.BorderColor = m_BorderColor;
            m_VScroll.BorderShadowColor = m_BorderShadowColor;
            m_VScroll.BorderStyle = m_BorderStyle;
            m_VScroll.Top = this.Top;
            m_VScroll.Left = this.Right - m_VScroll.Width;
            m_VScroll.LargeChange = 1;
            m_VScroll.SmallChange = 1;
            m_VScroll.Minimum = 0;
            m_VScroll.Value = 0;

            m_VScroll.ValueChanged += new System.EventHandler(m_VScroll_ValueChanged);

            // Added as a child control, so the scrollbar handles its own painting and input.
            Controls.Add(m_VScroll);
        }

        /// <summary>
        /// Places the bar along the right edge of the list rectangle, inside the border and below
        /// the title bar. Maximum is the last item index; an empty list gets Minimum + 1, which is
        /// 1 here.
        /// </summary>
        private void PositionScrollBar(bool Visible, System.Drawing.Rectangle Rectangle)
        {
            m_VScroll.Top = Rectangle.Top;
            m_VScroll.Left = Rectangle.Right - m_VScroll.Width;
            m_VScroll.Height = Rectangle.Height;
            if (ListItems.Count > 0)
            {
                m_VScroll.Maximum = ListItems.Count - 1;
            }
            else
            {
                m_VScroll.Maximum = m_VScroll.Minimum + 1;
            }
            m_VScroll.Visible = Visible;
        }

        #endregion

        #region Overriden Methods

        /// <summary>
        /// Left empty so the background is not erased separately; OnPaint covers the client area
        /// through the kept bitmap.
        /// </summary>
        protected override void OnPaintBackground(System.Windows.Forms.PaintEventArgs e)
        {
        }

        /// <summary>
        /// Skips painting entirely between BeginUpdate and EndUpdate. The EndUpdate on the
        /// scrollbar here pairs with the BeginUpdate in the constructor.
        /// </summary>
        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (m_SuspendLayout)
                return;

            m_VScroll.DesignMode = DesignMode;
            m_VScroll.EndUpdate();

            // Redraws only m_ItemToDraw into the kept bitmap, bound to this paint, and skips the
            // full pass. It uses the rectangle that item kept from the last full pass.
            if (m_QuickDraw)
            {
                m_QuickDraw = false;
                m_paintBuffer.Init(e, this.ClientRectangle, m_bitmap);
                DrawItem();
                m_paintBuffer.Flush(false);
                base.OnPaint(e);
                return;
            }

            // On the first paint, a buffer and its bitmap are created, and a full repaint is
            // forced because the new bitmap holds nothing yet.
            if (m_paintBuffer == null)
            {
                m_paintBuffer = new PaintBuffer(e, this.ClientRectangle);
                m_bitmap = m_paintBuffer.Bitmap;
                m_Repaint = true;
            }

            // m_bitmap is null after a resize, so a new bitmap sized to the client area is made
            // and fully repainted. Otherwise the old bitmap is reused with the border and title
            // bar it already holds.
            if (m_bitmap == null)
            {
                m_paintBuffer.Init(e.Graphics, this.ClientRectangle);
                m_bitmap = m_paintBuffer.Bitmap;
                m_Repaint = true;
            }
            else
            {
                m_paintBuffer.Init(e, this.ClientRectangle, m_bitmap);
            }

            Graphics g = m_paintBuffer.Graphics;
            Rectangle Rect = this.ClientRectangle;

            // A full pass recomputes m_ListRectangle from the border and the title bar. Otherwise
            // only the list area is cleared to BackColor before the items are drawn again.
            if (m_Repaint)
            {
                m_ListRectangle = DrawBorder(g, Rect);

                if (m_Titlebar != null)
                    m_ListRectangle = m_Titlebar.Draw(m_Padding, g, m_ListRectangle, DesignMode);

                PositionScrollBar(m_VScroll.Visible, m_ListRectangle);
            }
            else
            {
                SolidBrush dirtyBrush = new SolidBrush(this.BackColor);
                g.FillRectangle(dirtyBrush, m_ListRectangle);
                dirtyBrush.Dispose();
            }

            DrawListItems(g, m_ListRectangle);

            m_paintBuffer.Flush(false);

            base.OnPaint(e);
            // Cleared only after a completed pass, so a suspended or quick paint leaves a pending
            // full repaint in place.
            m_Repaint = false;
        }

        /// <summary>
        /// Drops the bitmap so the next paint builds one that matches the new size.
        /// </summary>
        protected override void OnResize(System.EventArgs e)
        {
            if (m_bitmap != null)
            {
                m_bitmap.Dispose();
                m_bitmap = null;
            }

            base.OnResize(e);
            m_Repaint = true;
            Refresh();
        }

        /// <summary>
        /// Finds the item under the press, starting at the first visible item and using the
        /// rectangles from the last paint. A drag is tracked only when the press lands on an item,
        /// and Focus lets the arrow keys reach OnKeyDown.
        /// </summary>
        protected override void OnMouseDown(System.Windows.Forms.MouseEventArgs e)
        {
            m_MouseDownIndex = -1;
            for (int Index = m_ScrollStartIndex; Index < ListItems.Count; Index++)
            {
                ListItem ListItem = ListItems[Index];

                if (ListItem.Rectangle.Contains(e.X, e.Y))
                {
                    m_MouseDownIndex = Index;
                    break;
                }
            }

            if (m_MouseDownIndex != -1)
                m_MouseDown = true;

            base.OnMouseDown(e);
            Focus();
        }

        /// <summary>
        /// While a press that started on an item is held, moving the mouse scrolls the list by
        /// changing the scrollbar Value, kept within 0 to Count-1.
        /// </summary>
        protected override void OnMouseMove(System.Windows.Forms.MouseEventArgs e)
        {
            if (m_MouseDown)
            {
                int LastItemIndex = 0;
                int NewIndex = -1;
                for (int Index = m_ScrollStartIndex; Index < ListItems.Count; Index++)
                {
                    ListItem ListItem = ListItems[Index];

                    if (ListItem.Rectangle != Rectangle.Empty)
                        LastItemIndex = Index;

                    // Each hit area reaches one pixel above and below the item, so a one-pixel
                    // divider between items still counts as a hit.
                    Rectangle Rect = new Rectangle(ListItem.Rectangle.X,
                        (ListItem.Rectangle.Y - 1),
                        ListItem.Rectangle.Width, (ListItem.Rectangle.Height + 2));

                    if (Rect.Contains(e.X, e.Y))
                    {
                        NewIndex = Index;
                        break;
                    }
                }

                // Below the last drawn item the Value goes down by one, and above the list top it
                // goes up by one. m_InScroll stops the release from selecting an item.
                if (NewIndex == -1 && e.Y > ListItems[LastItemIndex].Rectangle.Bottom)
                {
                    m_InScroll = true;
                    int NextIndex = m_VScroll.Value - 1;
                    NextIndex = System.Math.Max(0, System.Math.Min(NextIndex, ListItems.Count - 1));
                    m_VScroll.Value = NextIndex;
                }
                else if (NewIndex == -1 && e.Y < m_ListRectangle.Top)
                {
                    m_InScroll = true;
                    int NextIndex = m_VScroll.Value + 1;
                    NextIndex = System.Math.Max(0, System.Math.Min(NextIndex, ListItems.Count - 1));
                    m_VScroll.Value = NextIndex;
                }
                else if (NewIndex != -1 && NewIndex != m_MouseDownIndex)
                {
                    m_InScroll = true;
                    // The offset is taken from the item first pressed. For example, if item 3 was
                    // pressed, the pointer is now over item 5, and the Value is 2, the new Value
                    // is 2 - (5 - 3) = 0.
                    int NextIndex = m_VScroll.Value - (NewIndex - m_MouseDownIndex);
                    NextIndex = System.Math.Max(0, System.Math.Min(NextIndex, ListItems.Count - 1));
                    m_VScroll.Value = NextIndex;
                }
            }

            base.OnMouseMove(e);
        }

        /// <summary>
        /// When no drag-scroll happened, an item is selected only if the release falls on the same
        /// item that was pressed. The drag state is reset before the events are raised.
        /// </summary>
        protected override void OnMouseUp(System.Windows.Forms.MouseEventArgs e)
        {
            bool ItemClick = false;
            bool ItemImageClick = false;

            if (!m_InScroll)
            {
                for (int Index = m_ScrollStartIndex; Index < ListItems.Count; Index++)
                {
                    ListItem ListItem = ListItems[Index];

                    Rectangle Rect = ListItem.Rectangle;
                    if (Rect.Contains(e.X, e.Y))
                    {
                        if (Index != m_MouseDownIndex)
                            break;

                        SetSelectedIndex(Index);
                        ItemClick = true;

                        if (ListItem.ImageRectangle.Contains(e.X, e.Y))
                        {
                            ItemImageClick = true;
                            // In Toggle mode, a click on the image also flips the item's Value.
                            if (m_SelectMode == SelectMode.Toggle)
                                ToggleItemValue(ListItem);
                        }

                        break;
                    }
                }
            }

            m_InScroll = false;
            m_MouseDown = false;
            base.OnMouseUp(e);

            if (ItemClick && ItemClicked != null)
                ItemClicked(this, null);

            if (ItemImageClick && ItemImageClicked != null)
                ItemImageClicked(this, null);
        }

        /// <summary>
        /// Arrow keys move the selection by one. With 5 items, Down from index 4 gives 5, which is
        /// out of range, so the selection is cleared; Up from 0 gives -1, which also clears it.
        /// </summary>
        protected override void OnKeyDown(System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == System.Windows.Forms.Keys.Down)
            {
                SetSelectedIndex(SelectedIndex + 1);
            }
            else if (e.KeyCode == System.Windows.Forms.Keys.Up)
            {
                SetSelectedIndex(SelectedIndex - 1);
            }

            base.OnKeyDown(e);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The scrollbar Value is the index of the first visible item.
        /// </summary>
        private void m_VScroll_ValueChanged(object sender, System.EventArgs e)
        {
            SetScrollIndex(m_VScroll.Value);
        }

        /// <summary>
        /// Ignores the type argument and forces a full repaint.
        /// </summary>
        public void SubComponentChanged(System.Type type)
        {
            m_Repaint = true;
            Refresh();
        }

        private void m_ListItems_CollectionChanged(object sender, System.EventArgs e)
        {
            // A full repaint sets the scrollbar's Maximum to the new count.
            m_Repaint = true;
            // New items get the same expansion rule that AutoExpand sets for the rest.
            SetExpansion();
            Refresh();
        }

        private void m_LineFormats_CollectionChanged(object sender, System.EventArgs e)
        {
            Refresh();
        }

        /// <summary>
        /// A null Value becomes true, and any other Value is cast to bool and negated, so a
        /// non-bool Value throws InvalidCastException.
        /// </summary>
        private void ToggleItemValue(ListItem ListItem)
        {
            if (ListItem.Value == null)
            {
                ListItem.Value = true;
            }
            else
            {
                ListItem.Value = !(bool)ListItem.Value;
            }
        }

        #endregion

        #region Private Member Variables

        /// <summary>
        /// Kept between paints so the border and title bar need not be redrawn each time; set to
        /// null on resize.
        /// </summary>
        System.Drawing.Bitmap m_bitmap;
        /// <summary>
        /// Null until the first paint; DrawListItem checks it to ignore requests made before then.
        /// </summary>
        PaintBuffer m_paintBuffer;
        /// <summary>
        /// The area inside the border and below the title bar, as measured by the last full
        /// repaint.
        /// </summary>
        Rectangle m_ListRectangle;

        bool m_Repaint = true;
        Gradient m_BackgroundGradient;
        Color m_BackgroundGradientColor = Color.WhiteSmoke;

        private Titlebar m_Titlebar = new Titlebar();
        private LineFormatCollection m_LineFormats = new LineFormatCollection();
        private LineFormat m_DefaultLineFormat = new LineFormat();
        private ListItemCollection m_ListItems = new ListItemCollection();
        private int m_Padding = 2;
        private int m_SelectedIndex = -1;
        private Color m_SelectedColor = SystemColors.Highlight;
        private Color m_SelectedGradientColor = Color.WhiteSmoke;
        private Color m_SelectedBackColor = Color.Black;
        private SelectMode m_SelectMode = SelectMode.Normal;
        private bool m_AutoExpand = false;

        private System.Windows.Forms.BorderStyle m_BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
        private Color m_BorderColor = Color.Black;
        private Color m_BorderShadowColor = Color.LightGray;
        private short m_BorderSize = 1;

        //Scrollbar
        MwVScrollBar m_VScroll = new MwVScrollBar();
        /// <summary>
        /// The first visible item and the last item that fit at the last paint; SetSelectedIndex
        /// uses them to decide whether to scroll.
        /// </summary>
        private int m_ScrollStartIndex;
        private int m_ScrollEndIndex;

        private int m_DividerWidth = 1;
        private Color m_DividerColor = Color.Black;

        private int m_ItemToDraw = -1;
        /// <summary>
        /// Set when a drag has moved the scrollbar, so the following release does not select an
        /// item.
        /// </summary>
        bool m_InScroll = false;
        bool m_MouseDown = false;
        /// <summary>
        /// Index of the item under the last press, or -1 when the press missed every item.
        /// </summary>
        int m_MouseDownIndex;
        bool m_QuickDraw = false;
        bool m_SuspendLayout = false;

        #endregion

    }

    /// <summary>
    /// Toggle makes a click on an item's image flip that item's Value.
    /// </summary>
    public enum SelectMode
    {
        Normal,
        Toggle
    }

    public enum TextAlignment
    {
        Left = 0,
        Center = 1,
        Right = 2
    }
}
