/*
 * Tests ListItem.Draw on an off-screen 200 x 100 bitmap, without any list control. Each draw first
 * clears the bitmap to magenta, so any pixel the item did not paint stays magenta. One test
 * measures a line's height from a full draw and checks that only whole lines are drawn. The other
 * checks which image is chosen from Value, ImageOn and the ImageList indices.
 */
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace Dratalin.UI.Tests
{
    public class ListItemDrawingTests
    {
        private readonly Bitmap m_Bitmap = new Bitmap(200, 100);

        /// <summary>
        /// Draws with a default LineFormat, an empty format collection, white colours and no
        /// gradient into a box 200 wide and height tall. It returns the rectangle Draw reports as
        /// used.
        /// </summary>
        private RectangleF Draw(ListItem item, float height)
        {
            using (Graphics g = Graphics.FromImage(m_Bitmap))
            {
                g.Clear(Color.Magenta);
                return item.Draw(new LineFormat(), new LineFormatCollection(), Color.White, Gradient.None,
                    Color.White, false, 2, g, new RectangleF(0, 0, 200, height), false);
            }
        }

        private Color Pixel(Point p)
        {
            return m_Bitmap.GetPixel(p.X, p.Y);
        }

        [Fact]
        public void ALineThatDoesNotFitIsNotDrawn()
        {
            ListItem item = new ListItem(new string[] { "one", "two", "three" }, null);
            // A height of 100 fits all three lines, so a third of the used height is one line.
            float line = Draw(item, 100).Height / 3;

            // With room for 2.5 lines, the third line must be left out entirely: the used height
            // is two lines, and a pixel at 2.2 lines keeps the magenta.
            RectangleF drawn = Draw(item, 2.5f * line);

            Assert.Equal(2 * line, drawn.Height, 1);
            Assert.Equal(Color.Magenta.ToArgb(), Pixel(new Point(100, (int)(2.2f * line))).ToArgb());
            Assert.Equal(Color.White.ToArgb(), Pixel(new Point(100, (int)(1.8f * line))).ToArgb());
            // With less than one line of room, nothing is drawn and Draw returns RectangleF.Empty.
            Assert.Equal(RectangleF.Empty, Draw(item, line / 2));
        }

        [Fact]
        public void TheImageFollowsValueAndAnImageListIndexComesFirst()
        {
            ListItem item = new ListItem(new string[] { "Valve" }, null, Ui.Solid(Color.Red), false, Color.White);
            // With Value false the red Image shows; setting Value true switches to ImageOn.
            item.ImageOn = Ui.Solid(Color.Lime);

            Draw(item, 50);
            Assert.Equal(Color.Red.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());
            item.Value = true;
            Draw(item, 50);
            Assert.Equal(Color.Lime.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());

            ImageList images = new ImageList();
            // The ImageList default of 8-bit depth could alter the solid colours, so 32-bit keeps
            // Blue and Yellow exact for the pixel checks.
            images.ColorDepth = ColorDepth.Depth32Bit;
            images.Images.Add(Ui.Solid(Color.Blue));
            images.Images.Add(Ui.Solid(Color.Yellow));
            item.ImageList = images;
            // Once an ImageList index is set, it wins over the Image and ImageOn bitmaps.
            item.ImageIndex = 0;
            Draw(item, 50);
            Assert.Equal(Color.Blue.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());
            item.ImageOnIndex = 1;
            Draw(item, 50);
            Assert.Equal(Color.Yellow.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());
            item.Value = false;
            Draw(item, 50);
            Assert.Equal(Color.Blue.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());

            // An item with no text still draws its image and reports a non-empty rectangle.
            item.Text = null;
            Assert.NotEqual(RectangleF.Empty, Draw(item, 50));
            Assert.Equal(Color.Blue.ToArgb(), Pixel(Ui.Centre(item.ImageRectangle)).ToArgb());
        }
    }
}
