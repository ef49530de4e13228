/*
 * Tests MwList inside a shown 300 x 200 form, with a new form, list and event log made for each
 * test and disposed afterwards. The three list events append their names to m_Events in the order
 * they fire, so tests can check both order and count. Item and image rectangles are set when the
 * list paints, so tests refresh before reading them. They drive the list through the Ui helpers to
 * cover selection, keys, scrolling, dragging, partial redraw, toggle mode and auto-expand.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace Dratalin.UI.Tests
{
    public class MwListTests : IDisposable
    {
        private readonly Form m_Form = new Form();
        private readonly MwList m_List = new MwList();
        private readonly List<string> m_Events = new List<string>();

        public MwListTests()
        {
            m_Form.ClientSize = new Size(300, 200);
            m_List.Bounds = new Rectangle(0, 0, 200, 150);
            m_List.SelectedIndexChanged += delegate { m_Events.Add("SelectedIndexChanged"); };
            m_List.ItemClicked += delegate { m_Events.Add("ItemClicked"); };
            m_List.ItemImageClicked += delegate { m_Events.Add("ItemImageClicked"); };
            m_Form.Controls.Add(m_List);
            m_Form.Show();
        }

        public void Dispose()
        {
            m_Form.Dispose();
        }

        private void AddItems(int count)
        {
            for (int i = 0; i < count; i++)
                m_List.ListItems.Add(new ListItem(new string[] { "Item " + i, "detail " + i }, null));
            // Refresh paints at once, laying out item rectangles before a test reads them; each
            // call adds to the items already there.
            m_List.Refresh();
        }

        private MwVScrollBar ScrollBar
        {
            // The list's first child control is its vertical scroll bar.
            get { return (MwVScrollBar)m_List.Controls[0]; }
        }

        private Point ItemCentre(int index)
        {
            return Ui.Centre(m_List.ListItems[index].Rectangle);
        }

        [Fact]
        public void ClickOnItemSelectsItThenRaisesItemClicked()
        {
            AddItems(2);

            Ui.Click(m_List, ItemCentre(1));

            Assert.Equal(1, m_List.SelectedIndex);
            // The selection must change before ItemClicked fires, so a handler can read the
            // clicked item.
            Assert.Equal(new[] { "SelectedIndexChanged", "ItemClicked" }, m_Events);
        }

        [Fact]
        public void DownAndUpMoveSelectionAndClearItPastEitherEnd()
        {
            AddItems(2);

            // From no selection, Down selects 0, the next Down selects 1, and a Down past the last
            // item clears the selection to -1.
            Ui.Key(m_List, Keys.Down);
            Ui.Key(m_List, Keys.Down);
            Assert.Equal(1, m_List.SelectedIndex);
            Ui.Key(m_List, Keys.Down);
            Assert.Equal(-1, m_List.SelectedIndex);

            Ui.Key(m_List, Keys.Down);
            // Down from -1 selects 0, and Up from 0 clears the selection again.
            Ui.Key(m_List, Keys.Up);
            Assert.Equal(-1, m_List.SelectedIndex);
        }

        [Fact]
        public void ScrollBarShowsOnlyWhenItemsOverflowAndItsValueSetsTheFirstItem()
        {
            // Items that fit: a full repaint must end, with the scroll bar hidden.
            AddItems(2);
            Assert.False(ScrollBar.Visible);

            // This adds to the first two, making ten items; Maximum 9 is the last index.
            AddItems(8);
            Assert.True(ScrollBar.Visible);
            Assert.Equal(9, ScrollBar.Maximum);
            int top = m_List.ListItems[0].Rectangle.Y;

            // A value of 3 puts item 3 where item 0 was drawn.
            ScrollBar.Value = 3;

            Assert.Equal(top, m_List.ListItems[3].Rectangle.Y);
        }

        [Fact]
        public void SelectingAnItemBelowTheViewScrollsToIt()
        {
            AddItems(10);
            int top = m_List.ListItems[0].Rectangle.Y;
            // Items below the view have empty rectangles, so this counts down to the number shown:
            // if six fit, below ends at 6, the index of the first hidden item.
            int below = m_List.ListItems.Count;
            while (m_List.ListItems[below - 1].Rectangle.IsEmpty)
                below--;

            // Down onto every shown item, then onto the first one below the view.
            for (int i = 0; i <= below; i++)
                Ui.Key(m_List, Keys.Down);

            // below + 1 presses select index below, and the list must scroll so that item sits at
            // the top.
            Assert.Equal(below, ScrollBar.Value);
            Assert.Equal(top, m_List.ListItems[below].Rectangle.Y);
        }

        [Fact]
        public void DraggingOverTheItemsScrollsWithoutAClick()
        {
            AddItems(10);
            // Item 3 is now at the top; pressing on item 4 and moving to item 5 drags the content
            // down one item, to value 2.
            ScrollBar.Value = 3;

            Ui.Press(m_List, ItemCentre(4));
            Ui.Move(m_List, ItemCentre(5));
            Ui.Release(m_List, ItemCentre(5));

            Assert.Equal(2, ScrollBar.Value);
            // A press and release with a drag between them must not count as a click.
            Assert.DoesNotContain("ItemClicked", m_Events);
        }

        [Fact]
        public void DrawListItemRedrawsOnlyThatItemAfterAFullPaint()
        {
            AddItems(2);
            int paints = 0;
            // The counter is attached after AddItems' full paint, so only paints caused by
            // DrawListItem are counted.
            m_List.Paint += delegate { paints++; };
            Exception error = null;
            // Exceptions thrown while handling a message go to Application.ThreadException rather
            // than to the test, so they are caught here and asserted null.
            System.Threading.ThreadExceptionEventHandler onError = delegate(object o, System.Threading.ThreadExceptionEventArgs e) { error = e.Exception; };
            Application.ThreadException += onError;

            m_List.DrawListItem(1);

            Application.ThreadException -= onError;
            Assert.Null(error);
            Assert.Equal(1, paints);
        }

        [Fact]
        public void ToggleModeClickOnIconFlipsValue()
        {
            // In toggle mode, each click on an item's icon flips its Value and raises
            // ItemImageClicked.
            m_List.SelectMode = SelectMode.Toggle;
            ListItem item = new ListItem(new string[] { "Pump" }, null, Ui.Solid(Color.Red), false, Color.White);
            m_List.ListItems.Add(item);
            m_List.Refresh();

            Ui.Click(m_List, Ui.Centre(item.ImageRectangle));
            Assert.Equal(true, item.Value);
            Ui.Click(m_List, Ui.Centre(item.ImageRectangle));
            Assert.Equal(false, item.Value);

            Assert.Equal(2, m_Events.FindAll(e => e == "ItemImageClicked").Count);
        }

        [Fact]
        public void AutoExpandShowsOnlyTheFirstLineOfUnselectedItems()
        {
            AddItems(2);
            // The height with both text lines shown, before auto-expand.
            int full = m_List.ListItems[0].Rectangle.Height;

            m_List.AutoExpand = true;
            int collapsed = m_List.ListItems[0].Rectangle.Height;
            // Selecting item 1 expands it to full height, while the unselected item 0 stays on its
            // first line.
            Ui.Click(m_List, ItemCentre(1));

            Assert.True(collapsed < full);
            Assert.Equal(collapsed, m_List.ListItems[0].Rectangle.Height);
            Assert.Equal(full, m_List.ListItems[1].Rectangle.Height);
        }
    }
}
