// Stand-in for DevExpress.XtraEditors, DevExpress.Utils and DevExpress.Data of the chromatography
// data system: the repository items its bars and grid name, the validation arguments, the grid
// styles (look only) and the list-notification marker.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem : ISupportInitialize
    {
        public string Name { get; set; }
        public bool AutoHeight { get; set; } = true;
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class ComboBoxItemCollection : ArrayList { }

    public class RepositoryItemComboBox : RepositoryItem
    {
        public ComboBoxItemCollection Items { get; } = new ComboBoxItemCollection();
        public DevExpress.XtraBars.ItemList<DevExpress.XtraEditors.Controls.EditorButton> Buttons { get; } = new DevExpress.XtraBars.ItemList<DevExpress.XtraEditors.Controls.EditorButton>();
    }

    public class RepositoryItemProgressBar : RepositoryItem { }
}

namespace DevExpress.XtraEditors.Controls
{
    public enum ButtonPredefines { Combo, Ellipsis }

    public class EditorButton
    {
        public EditorButton(ButtonPredefines kind) { Kind = kind; }
        public ButtonPredefines Kind { get; }
    }

    public class BaseContainerValidateEditorEventArgs : EventArgs
    {
        public BaseContainerValidateEditorEventArgs(object value) { Value = value; }
        public object Value { get; set; }
        public string ErrorText { get; set; } = "";
        public bool Valid { get; set; } = true;
    }
    public delegate void BaseContainerValidateEditorEventHandler(object sender, BaseContainerValidateEditorEventArgs e);
}

namespace DevExpress.XtraEditors.Popup { internal class Namespace { } }
namespace DevExpress.XtraEditors { internal class Namespace { } }

namespace DevExpress.Utils
{
    [Flags]
    public enum StyleOptions { None = 0, StyleEnabled = 1, UseBackColor = 2, UseDrawFocusRect = 4, UseFont = 8, UseForeColor = 16, UseImage = 32 }

    public class ViewStyleEx
    {
        public ViewStyleEx(string name, string parent, Font font, StyleOptions options, Color backColor, Color foreColor, Color backColor2, LinearGradientMode mode)
        {
            // Only the name and font are kept. The real style also keeps the colors, gradient mode
            // and options it is given.
            Name = name;
            Font = font;
        }
        public string Name { get; }
        public Font Font { get; }
    }
}

namespace DevExpress.Data
{
    /// <summary>Marks a list that reports its changes (ListChanged).</summary>
    public interface IXtraListNotify { }
}

namespace DevExpress.Data.Filtering { internal class Namespace { } }
namespace DevExpress.XtraTab { internal class Namespace { } }
