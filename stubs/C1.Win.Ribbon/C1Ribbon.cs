// Stand-in for ComponentOne's C1.Win.Ribbon (not served): a ribbon strip that lays its items out in a row and clicks them.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.Ribbon
{
    public class RibbonItem : Component
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public Control OwnerControl { get; internal set; }
        public event EventHandler Click;

        public void PerformClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
        }
    }

    public class RibbonButton : RibbonItem
    {
        public Collection<C1BitmapIcon> IconSet { get; } = new Collection<C1BitmapIcon>();
    }

    public class RibbonItemCollection : Collection<RibbonItem>
    {
        private readonly C1Ribbon owner;

        internal RibbonItemCollection(C1Ribbon owner)
        {
            this.owner = owner;
        }

        protected override void InsertItem(int index, RibbonItem item)
        {
            item.OwnerControl = owner;
            base.InsertItem(index, item);
            owner.Invalidate();
        }
    }

    public class C1Ribbon : Control
    {
        const int ItemWidth = 80;

        public RibbonItemCollection Items { get; }

        public C1Ribbon()
        {
            Items = new RibbonItemCollection(this);
            Dock = DockStyle.Top;
            Height = 60;
        }

        public RibbonItem GetItemByName(string name)
        {
            return Items.FirstOrDefault(i => i.Name == name);
        }

        public Rectangle GetItemBounds(RibbonItem item)
        {
            int i = Items.IndexOf(item);
            return i < 0 ? Rectangle.Empty : new Rectangle(Width - (Items.Count - i) * ItemWidth, 0, ItemWidth, Height);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            Items.FirstOrDefault(i => GetItemBounds(i).Contains(e.Location))?.PerformClick();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            foreach (RibbonItem item in Items)
            {
                Rectangle r = GetItemBounds(item);
                C1BitmapIcon icon = (item as RibbonButton)?.IconSet.FirstOrDefault();
                if (icon?.Image != null)
                    e.Graphics.DrawImage(icon.Image, r.X + (r.Width - 32) / 2, r.Y + 4, 32, 32);
                TextRenderer.DrawText(e.Graphics, item.Text, Font, new Rectangle(r.X, r.Bottom - 20, r.Width, 20), ForeColor);
            }
        }
    }
}

namespace C1.Framework
{
    public class C1BitmapIcon
    {
        public C1BitmapIcon(string name, Size size, Color transparentColor, Image image)
        {
            Name = name;
            Size = size;
            TransparentColor = transparentColor;
            Image = image;
        }

        public string Name { get; }
        public Size Size { get; }
        public Color TransparentColor { get; }
        public Image Image { get; }
    }
}
