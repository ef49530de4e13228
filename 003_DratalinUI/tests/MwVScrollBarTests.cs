/*
 * Tests the scroll bar's arrow and track presses and its thumb drag on a 200 px bar in a shown
 * form, counting ValueChanged in m_Changes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace Dratalin.UI.Tests
{
    public class MwVScrollBarTests : IDisposable
    {
        private readonly Form m_Form = new Form();
        private readonly MwVScrollBar m_Bar = new MwVScrollBar();
        private int m_Changes;

        // A 200 px bar: 18 px arrows at either end, range 0 to 10 with LargeChange 4 gives a
        // 46 px thumb over a 164 px track, 11.8 px a step.
        public MwVScrollBarTests()
        {
            m_Bar.Bounds = new Rectangle(0, 0, 20, 200);
            m_Bar.Minimum = 0;
            m_Bar.Maximum = 10;
            m_Bar.Value = 0;
            m_Bar.SmallChange = 1;
            m_Bar.LargeChange = 4;
            m_Bar.ValueChanged += delegate { m_Changes++; };
            m_Form.Controls.Add(m_Bar);
            m_Form.Show();
            m_Bar.Refresh();
        }

        public void Dispose()
        {
            m_Form.Dispose();
        }

        [Fact]
        public void ArrowAndTrackClicksStepTheValueUpToMaximum()
        {
            // 195 lies in the bottom arrow (182 to 200), which adds SmallChange: 0 to 1.
            Ui.Press(m_Bar, new Point(10, 195));
            Assert.Equal(1, m_Bar.Value);
            Assert.True(m_Changes > 0);

            // At value 1 the thumb spans 29.8 to 75.8, so 150 is track below it and adds
            // LargeChange: 1 to 5. At 5 the thumb spans 77 to 123, so 175 gives 9.
            Ui.Press(m_Bar, new Point(10, 150));
            Assert.Equal(5, m_Bar.Value);
            Ui.Press(m_Bar, new Point(10, 175));
            Assert.Equal(9, m_Bar.Value);
            // At 9 the thumb spans 124.2 to 170.2, so 179 adds 4 more, and the value stops at
            // Maximum 10.
            Ui.Press(m_Bar, new Point(10, 179));
            Assert.Equal(10, m_Bar.Value);
        }

        [Fact]
        public void DraggingTheThumbSetsTheValue()
        {
            // At value 0 the thumb spans 18 to 64, so 40 grabs it.
            Ui.Press(m_Bar, new Point(10, 40));
            Ui.Move(m_Bar, new Point(10, 70));
            Ui.Release(m_Bar, new Point(10, 70));

            // 30 px of thumb travel is 2.54 steps.
            Assert.Equal(2, m_Bar.Value);
            Assert.True(m_Changes > 0);
        }
    }
}
