// Stand-in for the Microsoft.VisualBasic.PowerPacks shapes (not the real library): only the members
// that the tile control uses. A ShapeContainer fills its parent, draws its visible shapes and raises
// each shape's MouseEnter and MouseLeave as the pointer moves in and out of the shape's bounds.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.PowerPacks
{
    public enum BackStyle
    {
        Transparent,
        Opaque
    }

    public abstract class Shape
    {
        private bool visible = true;
        internal ShapeContainer Container;
        internal bool PointerInside;

        public string Name { get; set; }
        public event EventHandler MouseEnter;
        public event EventHandler MouseLeave;

        public bool Visible
        {
            get { return visible; }
            set { visible = value; Changed(); }
        }

        internal abstract Rectangle Bounds { get; }
        internal abstract void Draw(Graphics graphics);

        protected void Changed()
        {
            if (Container != null)
                Container.Invalidate();
        }

        internal void MovePointer(Point point)
        {
            bool inside = Bounds.Contains(point);
            if (inside == PointerInside)
                return;
            PointerInside = inside;
            EventHandler handler = inside ? MouseEnter : MouseLeave;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }
    }

    public class RectangleShape : Shape
    {
        private Color backColor = Color.Transparent, borderColor = Color.Black;
        private BackStyle backStyle = BackStyle.Transparent;
        private int borderWidth = 1;
        private Rectangle bounds = new Rectangle(0, 0, 75, 23);

        public Color BackColor { get { return backColor; } set { backColor = value; Changed(); } }
        public BackStyle BackStyle { get { return backStyle; } set { backStyle = value; Changed(); } }
        public Color BorderColor { get { return borderColor; } set { borderColor = value; Changed(); } }
        public int BorderWidth { get { return borderWidth; } set { borderWidth = value; Changed(); } }
        public Point Location { get { return bounds.Location; } set { bounds.Location = value; Changed(); } }
        public Size Size { get { return bounds.Size; } set { bounds.Size = value; Changed(); } }
        public int Width { get { return bounds.Width; } set { bounds.Width = value; Changed(); } }
        public int Height { get { return bounds.Height; } set { bounds.Height = value; Changed(); } }

        internal override Rectangle Bounds { get { return bounds; } }

        internal override void Draw(Graphics graphics)
        {
            if (backStyle == BackStyle.Opaque)
            {
                using (Brush brush = new SolidBrush(backColor))
                    graphics.FillRectangle(brush, bounds);
            }
            // The border lies inside the bounds, BorderWidth thick.
            using (Pen pen = new Pen(borderColor, borderWidth))
            {
                float inset = borderWidth / 2f;
                graphics.DrawRectangle(pen, bounds.X + inset, bounds.Y + inset, bounds.Width - borderWidth, bounds.Height - borderWidth);
            }
        }
    }

    public class ShapeCollection : List<Shape>
    {
        private readonly ShapeContainer owner;

        internal ShapeCollection(ShapeContainer owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Only this AddRange sets each shape's Container. Add and the other inherited
        /// List&lt;Shape&gt; members leave it null, so later property changes on such a shape do
        /// not repaint the container. The library's ShapeCollection.Add does attach the shape to
        /// its container.
        /// </summary>
        public new void AddRange(IEnumerable<Shape> shapes)
        {
            foreach (Shape shape in shapes)
            {
                shape.Container = owner;
                Add(shape);
            }
            owner.Invalidate();
        }
    }

    public class ShapeContainer : Control
    {
        public ShapeContainer()
        {
            Shapes = new ShapeCollection(this);
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true);
            BackColor = Color.Transparent;
            Dock = DockStyle.Fill;
        }

        public ShapeCollection Shapes { get; private set; }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            base.OnPaintBackground(e);
            // Controls below this one in the parent show through where no shape is drawn.
            if (Parent == null)
                return;
            for (int i = Parent.Controls.Count - 1; i > Parent.Controls.GetChildIndex(this); i--)
            {
                Control below = Parent.Controls[i];
                if (below.Visible && below.BackColor.A > 0)
                {
                    using (Brush brush = new SolidBrush(below.BackColor))
                        e.Graphics.FillRectangle(brush, new Rectangle(below.Left - Left, below.Top - Top, below.Width, below.Height));
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            foreach (Shape shape in Shapes)
            {
                if (shape.Visible)
                    shape.Draw(e.Graphics);
            }
            base.OnPaint(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            foreach (Shape shape in Shapes)
                shape.MovePointer(e.Location);
            base.OnMouseMove(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            foreach (Shape shape in Shapes)
                shape.MovePointer(new Point(-1, -1));
            base.OnMouseLeave(e);
        }
    }
}
