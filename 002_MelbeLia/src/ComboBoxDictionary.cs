using System.Collections.Generic;
using System.Windows.Forms;

namespace MelbeLia
{
    /// <summary>
    /// Derived class that adds 2 methods for easy data binding to combobox controls.
    /// </summary>
    public class ComboBoxDictionary<T> : Dictionary<string, T>
    {
        /// <summary>
        /// Binds the listcontrol to a dictionary.
        /// </summary>
        /// <param name="cbo">The cbo.</param>
        public void BindComboBox(ListControl cbo) {
            // Binding a dictionary yields KeyValuePair items. The list shows each Value, and
            // SelectedValue returns the string Key.
            cbo.DataSource = new BindingSource(this, null);
            cbo.DisplayMember = "Value";
            cbo.ValueMember = "Key";
        }
        /// <summary>
        /// Binds a Toolstrip combobox to a dictionary
        /// </summary>
        /// <param name="cbo">The cbo.</param>
        public void BindToolStripComboBox(ToolStripComboBox cbo)
        {
            BindComboBox(cbo.ComboBox);
        }
     }
}
