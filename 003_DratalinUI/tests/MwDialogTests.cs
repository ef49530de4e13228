/*
 * Tests MwDialog in real forms. The first test shows the dialog modally over a parent and relies
 * on a Windows Forms timer. The timer ticks inside ShowDialog's message loop, records the dialog's
 * position and title, then clicks the second item to end the loop. The second test presses and
 * drags in the title bar through the list's protected mouse handlers.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace Dratalin.UI.Tests
{
    public class MwDialogTests
    {
        [Fact]
        public void ChoosingAnItemEndsShowDialogWithItsResultCentredOnTheParent()
        {
            Form parent = new Form();
            parent.StartPosition = FormStartPosition.Manual;
            parent.Location = new Point(40, 30);
            parent.Size = new Size(640, 480);
            parent.Show();
            MwDialog dialog = new MwDialog();
            dialog.Text = "Pump";
            dialog.DialogItems.Add(new DialogItem(new string[] { "Start", "Run the pump" }, null, DialogResult.Yes));
            dialog.DialogItems.Add(new DialogItem(new string[] { "Stop" }, null, DialogResult.No));
            Point shownAt = Point.Empty;
            string title = null;

            int ticks = 0;
            // This is the Windows Forms timer, so Tick runs on the UI thread inside the modal loop
            // that ShowDialog starts.
            Timer chooser = new Timer();
            chooser.Interval = 100;
            chooser.Tick += delegate
            {
                // The dialog's first child control is the MwList that holds the title bar and the
                // choices.
                MwList list = (MwList)dialog.Controls[0];
                // Under load the timer can fire before the list's first paint lays out its items;
                // after 5 s the dialog is ended with Abort so that the test fails, not hangs.
                if (list.ListItems[1].Rectangle.IsEmpty && ++ticks < 50)
                    return;
                // The timer is stopped before the click ends the dialog, so no later tick acts on
                // a closed dialog.
                chooser.Stop();
                shownAt = dialog.Location;
                title = dialog.Titlebar.Text;
                if (list.ListItems[1].Rectangle.IsEmpty)
                    dialog.DialogResult = DialogResult.Abort;
                else
                    Ui.Click(list, Ui.Centre(list.ListItems[1].Rectangle));
            };
            chooser.Start();

            DialogResult result = dialog.ShowDialog(parent);

            Assert.Equal(DialogResult.No, result);
            Assert.Equal("Pump", title);
            Rectangle client = parent.RectangleToScreen(parent.ClientRectangle);
            // The dialog must be centred on the parent's client area in screen coordinates: a 200
            // px wide dialog over a 624 px client sits 212 px in from the client's left edge.
            Assert.Equal(new Point(client.X + (client.Width - dialog.Width) / 2, client.Y + (client.Height - dialog.Height) / 2), shownAt);
            dialog.Dispose();
            parent.Dispose();
        }

        [Fact]
        public void DraggingTheTitlebarMovesTheDialogByTheOffsetUntilRelease()
        {
            MwDialog dialog = new MwDialog();
            dialog.Location = new Point(100, 50);
            dialog.Show();
            MwList list = (MwList)dialog.Controls[0];
            // The title bar runs across the top of the list, below its one-pixel border.
            Point grip = new Point(list.Width / 2, 5);

            // Press, move by (50, 30), then release: the dialog follows the offset from (100, 50)
            // to (150, 80).
            Ui.Press(list, grip);
            Ui.Move(list, new Point(grip.X + 50, grip.Y + 30));
            Point moved = dialog.Location;
            Ui.Release(list, new Point(grip.X + 50, grip.Y + 30));
            // A move after the release must not drag the dialog any further.
            Ui.Move(list, new Point(grip.X + 90, grip.Y + 90));

            Assert.Equal(new Point(150, 80), moved);
            Assert.Equal(new Point(150, 80), dialog.Location);
            dialog.Dispose();
        }
    }
}
