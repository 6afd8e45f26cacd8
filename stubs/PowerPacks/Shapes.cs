// Stand-in for the Visual Basic PowerPacks shapes (Microsoft.VisualBasic.PowerPacks), which are not
// on these machines: a container control that draws the lines it holds.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.PowerPacks
{
    public abstract class Shape
    {
        public string Name { get; set; }
        /// <summary>
        /// Anchor is only stored in this stub and never moves the line, unlike PowerPacks, where a
        /// shape's anchors reposition it when its container is resized.
        /// </summary>
        public AnchorStyles Anchor { get; set; } = AnchorStyles.Top | AnchorStyles.Left;
        public Color BorderColor { get; set; } = SystemColors.WindowText;
        internal ShapeContainer Parent;
        internal abstract void Draw(Graphics g);
    }

    public class LineShape : Shape
    {
        public int X1 { get; set; }
        public int Y1 { get; set; }
        public int X2 { get; set; }
        public int Y2 { get; set; }

        internal override void Draw(Graphics g)
        {
            using (var oPen = new Pen(BorderColor)) g.DrawLine(oPen, X1, Y1, X2, Y2);
        }
    }

    public class ShapeCollection
    {
        private readonly ShapeContainer moOwner;
        internal readonly List<Shape> List = new List<Shape>();
        internal ShapeCollection(ShapeContainer oOwner) { moOwner = oOwner; }
        public int Count => List.Count;

        public void AddRange(Shape[] aShapes)
        {
            foreach (Shape oShape in aShapes) { oShape.Parent = moOwner; List.Add(oShape); }
            moOwner.Invalidate();
        }
    }

    public class ShapeContainer : UserControl
    {
        public ShapeContainer()
        {
            Shapes = new ShapeCollection(this);
            Dock = DockStyle.Fill;
            BackColor = Color.Transparent;
        }

        public ShapeCollection Shapes { get; }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            foreach (Shape oShape in Shapes.List) oShape.Draw(e.Graphics);
        }
    }
}
