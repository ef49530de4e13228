/*
 * Shows twelve machines in a list, each with two text lines, two line formats and a 16 px circle
 * icon drawn in code. The constructor fills the list and hooks ItemClicked. The handler reads the
 * list's SelectedItem, then shows a modal MwDialog with three choices. It writes the item text and
 * the chosen DialogResult into the label, then disposes the dialog.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Dratalin.UI.Example
{
    /// <summary>
    /// A list of machines with small icons drawn in code; clicking one opens an MwDialog, and the
    /// choice is shown in the label below the list.
    /// </summary>
    public class ExampleForm : Form
    {
        private MwList m_List = new MwList();
        private Label m_Choice = new Label();

        public ExampleForm()
        {
            // At the screen's corner, as on the device.
            StartPosition = FormStartPosition.Manual;
            Location = Point.Empty;
            // 480 wide leaves 10 px on either side of the 460 px list and label; 400 high fits the
            // list (10 to 340) and the label (350 to 380).
            ClientSize = new Size(480, 400);
            Text = "DratalinUI example";

            m_List.Bounds = new Rectangle(10, 10, 460, 330);
            m_List.Titlebar = new Titlebar("Machines", new Font("Microsoft Sans Serif", 10F, FontStyle.Bold),
                Color.White, Color.Navy, Gradient.Vertical, Color.SteelBlue, TextAlignment.Center);
            // Each item below carries two strings, and two formats are added here: the first bold
            // at 10 pt, the second smaller and grey.
            m_List.LineFormats.Add(new LineFormat(new Font("Microsoft Sans Serif", 10F, FontStyle.Bold),
                Color.Black, Color.White, 0, TextAlignment.Left));
            m_List.LineFormats.Add(new LineFormat(new Font("Microsoft Sans Serif", 8F),
                Color.DimGray, Color.White, 2, TextAlignment.Left));
            Color[] colours = { Color.Green, Color.Orange, Color.Red };
            for (int i = 0; i < 12; i++)
                m_List.ListItems.Add(new ListItem(new string[] { "Machine " + (i + 1), "Line " + (i % 3 + 1) },
                    i, Icon(colours[i % 3]), true, Color.White));
            m_List.ItemClicked += new EventHandler(m_List_ItemClicked);

            m_Choice.Bounds = new Rectangle(10, 350, 460, 30);
            m_Choice.Text = "Click a machine";

            Controls.Add(m_List);
            Controls.Add(m_Choice);
        }

        /// <summary>
        /// Returns a new 16 x 16 white bitmap holding a filled circle inset by 1 px; the bitmap is
        /// not disposed here and stays with the list item it is given to.
        /// </summary>
        private static Image Icon(Color colour)
        {
            Bitmap bmp = new Bitmap(16, 16);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                using (SolidBrush b = new SolidBrush(colour))
                    g.FillEllipse(b, 1, 1, 14, 14);
            }
            return bmp;
        }

        private void m_List_ItemClicked(object sender, EventArgs e)
        {
            MwDialog dialog = new MwDialog();
            // SelectedItem is read here because the list's tests expect SelectedIndexChanged
            // before ItemClicked, so the clicked item is already selected.
            dialog.Text = m_List.SelectedItem.ToString();
            dialog.DialogItems.Add(new DialogItem(new string[] { "Start", "Run the machine" }, null, DialogResult.Yes));
            dialog.DialogItems.Add(new DialogItem(new string[] { "Stop", "Halt the machine" }, null, DialogResult.No));
            dialog.DialogItems.Add(new DialogItem(new string[] { "Cancel" }, null, DialogResult.Cancel));
            // ShowDialog with this as owner blocks until an item is chosen; choosing "Stop" puts
            // the item's text followed by ": No" in the label.
            DialogResult result = dialog.ShowDialog(this);
            m_Choice.Text = dialog.Text + ": " + result;
            // A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            // after its Text has been read.
            dialog.Dispose();
        }

        /// <summary>
        /// Windows Forms needs the UI thread to be single-threaded apartment.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.Run(new ExampleForm());
        }
    }
}
