using System;
using System.Windows.Forms;

namespace ObvaNia
{
    /// <summary>
    /// Holds the service object editor and the button that saves its device. Any edit in the
    /// editor marks the device changed, which is what allows it to be saved.
    /// </summary>
    public class EditorContainer : Panel
    {
        public readonly ServiceObjectFieldsEditor editor;
        public readonly Button saveButton = new Button { Text = "Save Changes", Dock = DockStyle.Bottom, Enabled = false };

        public EditorContainer()
        {
            editor = new ServiceObjectFieldsEditor(this) { Dock = DockStyle.Fill };
            Controls.Add(editor);
            Controls.Add(saveButton);
        }

        public void textBox_TextChanged(object sender, EventArgs e)
        {
            saveButton.Enabled = true;
        }
    }
}
