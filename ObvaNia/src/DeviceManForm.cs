/*
 * Loads a point-of-service configuration XML into memory, shows each ServiceObject element as a
 * root of the tree with one child node per device, and edits the selected device through the
 * editor of the EditorContainer. Selecting a device routes it either to full editing, for devices
 * of the ObtaDexPrinter service object, or to name and port only, for every other one. A save
 * changes the in-memory document, writes it back to the same file and rebuilds the tree. It then
 * reselects the saved device, so the editor is refilled from the saved values.
 */
using System;
using System.Windows.Forms;
using System.Xml;

namespace ObvaNia
{
    /// <summary>
    /// The device manager's main window: the devices of a configuration file listed under their
    /// service objects, and the editor of the selected device. Every save writes the file.
    /// </summary>
    public class DeviceManForm : Form
    {
        /// <summary>
        /// Shown for a device element that has no LogicalName child; public and read by the tests
        /// to recognise such nodes.
        /// </summary>
        public const string undefinedLogicalDeviceNameString = "Undefined Logical Device Name";
        private const string raltefenServiceObjectName = "ObtaDexPrinter";
        private readonly string configurationFile;
        private readonly XmlDocument xmlDoc = new XmlDocument();
        /// <summary>
        /// Set by the New Device button and cleared by every device selection, including the one
        /// listDevices makes after a save; it decides whether a save creates a device or changes
        /// the selected one.
        /// </summary>
        private bool creatingNewDevice = false;
        public readonly TreeView deviceTree = new TreeView { Dock = DockStyle.Left, Width = 220, HideSelection = false };
        public readonly Button newDeviceButton = new Button { Text = "New Device", Dock = DockStyle.Bottom };
        public readonly EditorContainer editorContainer = new EditorContainer { Dock = DockStyle.Fill };

        public DeviceManForm(string configurationFile)
        {
            this.configurationFile = configurationFile;
            // Load throws on a missing or malformed file, so the form cannot be built without a
            // readable configuration.
            xmlDoc.Load(configurationFile);
            Text = "Device Manager: " + configurationFile;
            ClientSize = new System.Drawing.Size(860, 490);
            // The filling editor is added first because WinForms docks controls in reverse order
            // of addition, so it gets only the space the tree and button leave.
            Controls.Add(editorContainer);
            Controls.Add(deviceTree);
            Controls.Add(newDeviceButton);
            deviceTree.AfterSelect += deviceTree_AfterSelect;
            newDeviceButton.Click += newDeviceButton_Click;
            editorContainer.saveButton.Click += saveButton_Click;
            // listDevices(-1, -1) selects no node, so every field stays locked until a device is
            // chosen.
            editorContainer.editor.disableAllEditingControls();
            listDevices(-1, -1);
        }

        //List every device under its service object, and select the one at the given position
        private void listDevices(int serviceObjectIndex, int deviceIndex)
        {
            // The tree is rebuilt from scratch, so its node indexes always match element positions
            // in xmlDoc.
            deviceTree.Nodes.Clear();
            foreach (XmlNode serviceObject in xmlDoc.GetElementsByTagName("ServiceObject"))
            {
                // A ServiceObject element must carry a Name attribute, since its text labels the
                // node.
                TreeNode serviceObjectNode = deviceTree.Nodes.Add(serviceObject.Attributes["Name"].InnerText);
                // One tree node per child node of the service object keeps a device node's Index
                // equal to its position in ChildNodes, which saveButton_Click relies on.
                foreach (XmlNode device in serviceObject)
                {
                    XmlElement logicalName = device["LogicalName"];
                    // A device without LogicalName, like the COM5 device in the tests, gets the
                    // placeholder text.
                    serviceObjectNode.Nodes.Add(logicalName == null ? undefinedLogicalDeviceNameString : logicalName.GetAttribute("Name"));
                }
            }
            deviceTree.ExpandAll();
            if (serviceObjectIndex >= 0 && deviceIndex >= 0)
            {
                // Setting SelectedNode raises AfterSelect, which refills the editor and disables
                // the save button.
                deviceTree.SelectedNode = deviceTree.Nodes[serviceObjectIndex].Nodes[deviceIndex];
            }
        }

        private void deviceTree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (e.Node.Parent == null) //a service object, not a device
            {
                return;
            }
            // Any selection ends new-device mode, so a later save edits this device.
            creatingNewDevice = false;
            ServiceObjectFieldsEditor editor = editorContainer.editor;
            editor.clearTextBoxes();
            if (e.Node.Parent.Text == raltefenServiceObjectName)
            {
                editor.enableAllEditingControls();
                editor.populateFieldsFromLogicalDeviceName(xmlDoc, e.Node.Text);
            }
            else
            {
                editor.disableAllEditingControls();
                editor.enableNonRaltefenFields();
                editor.populateFromNonRaltefenDevice(xmlDoc, e.Node.Parent.Text, e.Node.Text);
            }
            // Filling the fields is no edit of the device.
            editorContainer.saveButton.Enabled = false;
        }

        private void newDeviceButton_Click(object sender, EventArgs e)
        {
            creatingNewDevice = true;
            editorContainer.editor.enableAllEditingControls();
            editorContainer.editor.clearTextBoxes();
        }

        private void saveButton_Click(object sender, EventArgs e)
        {
            TreeNode selected = deviceTree.SelectedNode;
            bool saved;
            if (creatingNewDevice)
            {
                saved = editorContainer.editor.createNewDeviceInXMLDocument(xmlDoc);
            }
            else if (selected != null && selected.Parent != null && selected.Parent.Text != raltefenServiceObjectName)
            {
                // The editor writes only ObtaDexPrinter devices; of another one only name and port can be edited.
                XmlElement device = (XmlElement)xmlDoc.GetElementsByTagName("ServiceObject")[selected.Parent.Index].ChildNodes[selected.Index];
                // The element was found by tree indexes, which match XML positions because
                // listDevices adds one node per child.
                device["LogicalName"].SetAttribute("Name", editorContainer.editor.logicalDeviceNameTextBox.Text);
                device.SetAttribute("HardwarePath", editorContainer.editor.comPortTextBox.Text);
                saved = true;
            }
            else
            {
                // With nothing selected, or a service object selected, saved is false; otherwise
                // the editor finds the device by its logical name and returns false when it
                // refuses the change.
                saved = selected != null && selected.Parent != null && editorContainer.editor.saveChangesToXmlDoc(xmlDoc, selected.Text);
            }
            if (!saved)
            {
                // A refused save leaves file and tree as they are, and creatingNewDevice stays set
                // so a corrected retry still creates the device.
                return;
            }
            // Written only once the document has accepted the change.
            xmlDoc.Save(configurationFile);
            if (creatingNewDevice)
            {
                // The new device is the last one of its service object.
                foreach (TreeNode serviceObjectNode in deviceTree.Nodes)
                {
                    if (serviceObjectNode.Text == raltefenServiceObjectName)
                    {
                        // Nodes.Count is read before the rebuild, so it is the index of the
                        // appended device: with three devices it is 3, the new fourth node.
                        listDevices(serviceObjectNode.Index, serviceObjectNode.Nodes.Count);
                        return;
                    }
                }
            }
            // Reselects the same position under its new text; renaming Label to Shelf leaves node
            // 0 under ObtaDexPrinter selected, showing Shelf.
            listDevices(selected.Parent.Index, selected.Index);
        }
    }
}
