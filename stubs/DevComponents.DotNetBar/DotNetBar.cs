// Stand-in for DevComponents DotNetBar, a commercial Windows Forms library that no registry serves
// here: only the members the program's forms use, built on plain Windows Forms controls.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public enum eCornerType { Square }

    public enum eDotNetBarStyle { StyleManagerControlled }

    public enum eButtonStyle { ImageAndText }

    public enum eButtonColor { OrangeWithBackground }

    public class ElementStyle
    {
        public eCornerType CornerType { get; set; }
    }

    /// <summary>
    /// An item of a toolbar; the toolbar shows it and raises its Click.
    /// </summary>
    public class BaseItem : Component
    {
        private string _text;
        private bool _visible = true;
        private bool _enabled = true;

        public event EventHandler Click;

        internal event EventHandler Changed;

        public string Name { get; set; }

        public string Text
        {
            get { return _text; }
            set { _text = value; OnChanged(); }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; OnChanged(); }
        }

        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; OnChanged(); }
        }

        protected void OnChanged()
        {
            if (Changed != null) Changed(this, EventArgs.Empty);
        }

        internal void RaiseClick()
        {
            if (Click != null) Click(this, EventArgs.Empty);
        }
    }

    public class ButtonItem : BaseItem
    {
        private Image _image;
        private Size _fixedSize;

        public eButtonStyle ButtonStyle { get; set; }

        public Color ForeColor { get; set; }

        public bool HotFontUnderline { get; set; }

        public bool Stretch { get; set; }

        public Image Image
        {
            get { return _image; }
            set { _image = value; OnChanged(); }
        }

        public Size FixedSize
        {
            get { return _fixedSize; }
            set { _fixedSize = value; OnChanged(); }
        }
    }

    public class LabelX : Label
    {
        private readonly ElementStyle _backgroundStyle = new ElementStyle();

        public ElementStyle BackgroundStyle
        {
            get { return _backgroundStyle; }
        }

        public eDotNetBarStyle Style { get; set; }
    }

    public class ButtonX : Button
    {
        public eButtonColor ColorTable { get; set; }

        public eDotNetBarStyle Style { get; set; }
    }
}

namespace DevComponents.DotNetBar.Metro
{
    public class MetroForm : Form
    {
    }

    /// <summary>
    /// A toolbar that shows each of its items as a button with the item's text and image.
    /// </summary>
    public class MetroToolbar : FlowLayoutPanel
    {
        private readonly ElementStyle _backgroundStyle = new ElementStyle();
        private readonly ItemCollection _items;

        public MetroToolbar()
        {
            _items = new ItemCollection(this);
        }

        public ElementStyle BackgroundStyle
        {
            get { return _backgroundStyle; }
        }

        public bool ContainerControlProcessDialogKey { get; set; }

        public string LicenseKey { get; set; }

        public ItemCollection Items
        {
            get { return _items; }
        }

        public class ItemCollection : Collection<BaseItem>
        {
            private readonly MetroToolbar _owner;

            internal ItemCollection(MetroToolbar owner)
            {
                _owner = owner;
            }

            public void AddRange(BaseItem[] items)
            {
                foreach (BaseItem item in items)
                {
                    Add(item);
                }
            }

            /// <summary>
            /// Only insertion is mirrored into buttons: removing, replacing or clearing items
            /// leaves their buttons on the toolbar in this stub, whereas in DotNetBar an item taken
            /// out of Items also leaves the bar.
            /// </summary>
            protected override void InsertItem(int index, BaseItem item)
            {
                base.InsertItem(index, item);
                Button button = new Button();
                button.TextImageRelation = TextImageRelation.ImageAboveText;
                button.Click += delegate { item.RaiseClick(); };
                EventHandler show = delegate
                {
                    ButtonItem buttonItem = item as ButtonItem;
                    button.Text = item.Text;
                    button.Visible = item.Visible;
                    button.Enabled = item.Enabled;
                    if (buttonItem != null)
                    {
                        button.Image = buttonItem.Image;
                        button.Size = buttonItem.FixedSize.IsEmpty ? button.Size : buttonItem.FixedSize;
                    }
                };
                item.Changed += show;
                show(item, EventArgs.Empty);
                _owner.Controls.Add(button);
                _owner.Controls.SetChildIndex(button, index);
            }
        }
    }
}
