/*
 * Backs a WinForms editor for one printer entry of an XML point-of-service configuration. It
 * copies a Device element's HardwarePath, LogicalName and Property values into the controls, and
 * writes them back or builds a new Device once duplicate names and ports have been ruled out.
 * propertyControlDictionary ties each XML property name to its control. The same key,value pairs
 * also drive the paper presets, the per-tab save files and the file loader. Every edit is
 * forwarded to the owning EditorContainer; paper-parameter edits drop the preset back to Custom,
 * and presenter dropdown changes re-run the interlocks that enable controls and set the take-label
 * timeout minimum.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.IO.Ports;
using System.IO;

namespace ObvaNia
{
    public partial class ServiceObjectFieldsEditor : UserControl
    {
        /// <summary>
        /// Maps each XML Property Name to the control that shows its value. setTextBoxFromProperty,
        /// setPropertyFromTextBox, saveChangesToXmlDoc, createNewDeviceInXMLDocument, the presets
        /// and the saved tab files all go through this one table, so a key added here is read,
        /// written, saved and loaded everywhere at once. Keys are inserted with Add, so each must
        /// be unique.
        /// </summary>
        public Dictionary<string, Control> propertyControlDictionary = new Dictionary<string, Control>();
        /// <summary>
        /// Shown by enableNonRaltefenFields; disableAllEditingControls and enableAllEditingControls
        /// put back the other text.
        /// </summary>
        private const string nonRaltefenPortLabelText = "Port: ";
        private const string raltefenPortLabelText = "COM Port: ";
        /// <summary>
        /// Separates key from value in every preset line and saved configuration line, e.g.
        /// "gapHeight,0.155". populatePaperConfig splits on it and getTabToFileText writes it.
        /// </summary>
        private const char entrySeparator = ',';
        /// <summary>
        /// Receives every change notification forwarded by textBox_TextChanged.
        /// </summary>
        private EditorContainer container;
        /// <summary>
        /// True only while commonPaperConfigurationsDropDown_SelectedIndexChanged writes a preset
        /// into the controls, so the change events those writes raise do not send the dropdown back
        /// to Custom.
        /// </summary>
        bool textBoxChangedFromCommonConfigurationsDropDown = false;
        /// <summary>
        /// Presets use the same key,value line format as saved files. Entry n belongs to dropdown
        /// item n+1 because item 0 is "Custom", and loaded files are appended to both lists
        /// together to keep that pairing. These entries set only the five paper-parameter keys, so
        /// the other controls keep their values.
        /// </summary>
        private List<string[]> commonPaperConfigurationsList = new List<string[]>
        {
            new string[] {"labelWidth," + "4.00",
                          "labelHeight," + "1.50",
                          "gapHeight," + "0.155",
                          "distanceToRegistrationMark," + "0.813",
                          "detectionMethod," + "Black Line"},

            new string[] {"labelWidth," + "3.30",
                          "labelHeight," + "1.91",
                          "gapHeight," + "0.125",
                          "distanceToRegistrationMark," + "1.06",
                          "detectionMethod," + "Black Line"},

            new string[] {"labelWidth," + "4.00",
                          "labelHeight," + "1.06",
                          "gapHeight," + "0.155",
                          "distanceToRegistrationMark," + "0.00",
                          "detectionMethod," + "Die-Cut"},

            new string[] {"labelWidth," + "3.00",
                          "labelHeight," + "6.00",
                          "gapHeight," + "0.00",
                          "distanceToRegistrationMark," + "0.00",
                          "detectionMethod," + "None/Continuous"},

            new string[] {"labelWidth," + "4.00",
                          "labelHeight," + "6.00",
                          "gapHeight," + "0.00",
                          "distanceToRegistrationMark," + "0.00",
                          "detectionMethod," + "None/Continuous"},

            new string[] {"labelWidth," + "2.00",
                          "labelHeight," + "5.50",
                          "gapHeight," + "0.50",
                          "distanceToRegistrationMark," + "1.19",
                          "detectionMethod," + "Black Line"}
        };

        /// <summary>
        /// Builds the controls and registers the key for every editable setting; the keys are the
        /// Name attributes of the Property elements in the XML.
        /// </summary>
        public ServiceObjectFieldsEditor(EditorContainer container)
        {
            // The controls must exist before their references can be stored in the dictionary.
            InitializeComponent();
            this.container = container;
            propertyControlDictionary.Add("dpi", dpiDropDown);
            propertyControlDictionary.Add("labelWidth", labelWidthUpDown);
            propertyControlDictionary.Add("labelHeight", labelHeightUpDown);
            propertyControlDictionary.Add("gapHeight", gapHeightUpDown);
            propertyControlDictionary.Add("distanceToRegistrationMark", distanceToRegistrationMarkUpDown);
            propertyControlDictionary.Add("speed", speedUpDown);
            propertyControlDictionary.Add("detectionMethod", detectionMethodDropDown);
            propertyControlDictionary.Add("xOffset", xOffsetUpDown);
            propertyControlDictionary.Add("yOffset", yOffsetUpDown);
            propertyControlDictionary.Add("cutterMode", cutterModeDropDown);
            propertyControlDictionary.Add("presenterMode", presenterModeDropDown);
            propertyControlDictionary.Add("labelLooping", labelLoopingDropDown);
            propertyControlDictionary.Add("presenterPaperPath", presenterPaperPathDropDown);
            propertyControlDictionary.Add("ejectWaitFor", ejectWaitForDropDown);
            propertyControlDictionary.Add("presenterTakeLabelTimeout", takeLabelTimeoutUpDown);
            propertyControlDictionary.Add("maximumPresentDistance", maximumPresentDistanceUpDown);
            propertyControlDictionary.Add("loopLength", loopLengthUpDown);
            propertyControlDictionary.Add("prefeedSpeed", prefeedSpeedUpDown);
            propertyControlDictionary.Add("presentSpeed", presentSpeedUpDown);
            propertyControlDictionary.Add("retractSpeed", retractSpeedUpDown);
        }

        /// <summary>
        /// Blanks every text and dropdown control and resets check boxes and up-downs, walking
        /// nested containers so that controls inside tab pages and group boxes are reached as well.
        /// </summary>
        public void clearTextBoxes()
        {
            Control current;
            List<Control> controlsToBeCleared = new List<Control>();
            for (int i = 0; i < Controls.Count; i++) //Parse out the TextBoxes, ComboBoxes, and any other readily clearable items (do this first, because it's easier to add after)
            {
                current = Controls[i];
                if (current is TextBox || current is ComboBox)
                {
                    // Blanking raises the controls' change events, which reach the container
                    // through the shared handlers.
                    current.Text = "";
                }
                else if (current is NumericUpDown)
                {
                    ((NumericUpDown)current).Value = 0;
                }
                else if (current is CheckBox)
                {
                    ((CheckBox)current).Checked = false;
                }
                else
                {
                    // Containers, labels and other controls are queued for the level-by-level pass
                    // below.
                    controlsToBeCleared.Add(current);
                }
            }
            while (controlsToBeCleared.Count > 0) //Parse through the nested controls to clear the TextBoxes and Combo Boxes
            {
                // The list works as a queue: the head is handled, its children are appended, and
                // it is removed at the end, so nesting of any depth is visited. Example:
                // tabControl yields its three tab pages, the paper tab yields
                // paperParametersGroupBox, and the group box yields its up-downs, which are set to
                // their Minimum here.
                current = controlsToBeCleared[0];
                if (current is TextBox || current is ComboBox)
                {
                    current.Text = "";
                }
                else if (current is NumericUpDown)
                {
                    ((NumericUpDown)current).Value = ((NumericUpDown)current).Minimum;
                }
                else if (current is CheckBox)
                {
                    ((CheckBox)current).Checked = false;
                }
                else
                {
                    // Direct TextBox and ComboBox children are blanked at once; every other child,
                    // including up-downs, is queued and handled by the branches above on a later
                    // turn.
                    Control child;
                    for (int i = 0; i < current.Controls.Count; i++)
                    {
                        child = current.Controls[i];
                        if (child is TextBox || child is ComboBox)
                        {
                            child.Text = "";
                        }
                        else
                        {
                            controlsToBeCleared.Add(child);
                        }
                    }
                }
                // Removing the head only after its children are queued keeps the loop running
                // until no container is left.
                controlsToBeCleared.RemoveAt(0);
            }
        }

        //Set the text of the control that belongs to an xml property node
        public void setTextBoxFromProperty(XmlNode property)
        {
            // Properties whose Name has no dictionary entry are ignored. The node must carry a
            // Name attribute, and a Value attribute when the name matches; the value is written as
            // the control's text.
            Control textBox = null;
            if (propertyControlDictionary.TryGetValue(property.Attributes["Name"].InnerText, out textBox))
            {
                textBox.Text = property.Attributes["Value"].InnerText;
            }
        }

        /// <summary>
        /// Reverse of setTextBoxFromProperty: the control's current text replaces the node's
        /// existing Value attribute.
        /// </summary>
        public void setPropertyFromTextBox(XmlNode property)
        {
            Control textBox = null;
            if (propertyControlDictionary.TryGetValue(property.Attributes["Name"].InnerText, out textBox))
            {
                property.Attributes["Value"].InnerText = textBox.Text;
            }
        }

        /// <summary>
        /// Looks only inside the ObtaDexPrinter service object and stops at the first device whose
        /// LogicalName matches, or at the first unnamed device when the placeholder name is asked
        /// for.
        /// </summary>
        public void populateFieldsFromLogicalDeviceName(XmlDocument xmlDoc, String logicalDeviceName) //populates the form with the information of the device selected in the tree view
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode node in xmlNodes)
            {
                if ((node.Attributes["Name"].InnerText) == "ObtaDexPrinter")
                {
                    // Not reset between devices, but the loop breaks on the first match, so it
                    // only ever marks the selected device.
                    Boolean logicalNameMatch = false;

                    foreach (XmlNode device in node)
                    {
                        bool hasLogicalName = false;
                        foreach (XmlNode child in device)
                        {
                            if (child.Name == "LogicalName")
                            {
                                hasLogicalName = true;
                                if (child.Attributes["Name"].InnerText == logicalDeviceName)
                                {
                                    logicalNameMatch = true;
                                    logicalDeviceNameTextBox.Text = child.Attributes["Name"].InnerText;
                                    comPortTextBox.Text = (device).Attributes["HardwarePath"].InnerText;
                                    break;
                                }
                            }
                        }
                        // A device with no LogicalName child matches only when the caller passes
                        // DeviceManForm's placeholder name; the logical-name box is then left as
                        // it was.
                        if (!hasLogicalName && logicalDeviceName == DeviceManForm.undefinedLogicalDeviceNameString)
                        {
                            logicalNameMatch = true;
                            comPortTextBox.Text = (device).Attributes["HardwarePath"].InnerText;
                        }
                        if (logicalNameMatch)
                        {
                            // Every child goes through setTextBoxFromProperty, the LogicalName
                            // element included; children whose Name is not a dictionary key change
                            // nothing.
                            foreach (XmlNode child in device)
                            {
                                setTextBoxFromProperty(child);
                            }
                            // On Mono a dropdown given back the item it showed before it was
                            // cleared raises no TextChanged, so the interlocks are applied here.
                            setControlSettingsBasedOnConfiguration(false, false);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Disables every control in the tree, then re-enables only the port refresh button and the
        /// port list, so ports can still be browsed while nothing else can be edited.
        /// </summary>
        public void disableAllEditingControls() //Make all of the fields/buttons/etc uneditable
        {
            List<Control> toParse = new List<Control>();
            for (int i = 0; i < Controls.Count; i++)
            {
                toParse.Add(Controls[i]);
            }
            Control current;
            // Same queue walk as clearTextBoxes, so controls inside tab pages and the group box
            // are disabled too.
            while (toParse.Count > 0)
            {
                current = toParse[0];
                current.Enabled = false;
                for (int i = 0; i < current.Controls.Count; i++)
                {
                    toParse.Add(current.Controls[i]);
                }
                toParse.RemoveAt(0);
            }
            // enableNonRaltefenFields switches this label back to "Port: ", so it must run after
            // this call for that label to show.
            comPortLabel.Text = raltefenPortLabelText;
            refreshCOMPortsButton.Enabled = true;
            comPortsListBox.Enabled = true;
        }

        /// <summary>
        /// Turns every control back on, including presenter and loop-length controls that the
        /// interlocks had grayed; those stay on until a presenter dropdown changes or a device is
        /// populated.
        /// </summary>
        public void enableAllEditingControls()
        {
            List<Control> toParse = new List<Control>();
            for (int i = 0; i < Controls.Count; i++)
            {
                toParse.Add(Controls[i]);
            }
            Control current;
            while (toParse.Count > 0)
            {
                current = toParse[0];
                current.Enabled = true;
                for (int i = 0; i < current.Controls.Count; i++)
                {
                    toParse.Add(current.Controls[i]);
                }
                toParse.RemoveAt(0);
            }
            comPortLabel.Text = raltefenPortLabelText;
        }

        /// <summary>
        /// Turns on only these four controls and disables nothing, so what else can be edited
        /// depends on the call made before it.
        /// </summary>
        public void enableNonRaltefenFields() //The two fields that can be edited for non raltefen select device types are Logical Device Name and port
        {
            logicalDeviceNameLabel.Enabled = true;
            logicalDeviceNameTextBox.Enabled = true;
            comPortLabel.Enabled = true;
            comPortTextBox.Enabled = true;
            comPortLabel.Text = nonRaltefenPortLabelText;
        }

        /// <summary>
        /// Searches the service object named by the caller instead of ObtaDexPrinter, and matches
        /// any grandchild whose Name attribute equals the logical name. There is no break, so if
        /// several nodes match, the last one visited sets the fields; when none matches, the fields
        /// keep their previous text.
        /// </summary>
        public void populateFromNonRaltefenDevice(XmlDocument xmlDoc, String serviceObjectName, String logicalDeviceName)
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode serviceObject in xmlNodes)
            {
                if ((serviceObject.Attributes["Name"].InnerText) == serviceObjectName)
                {
                    foreach (XmlNode node in serviceObject)
                    {
                        foreach (XmlNode child in node)
                        {
                            if ((child.Attributes["Name"].InnerText) == logicalDeviceName)
                            {
                                logicalDeviceNameTextBox.Text = child.Attributes["Name"].InnerText;
                                comPortTextBox.Text = node.Attributes["HardwarePath"].InnerText;
                            }
                        }
                    }
                }
            }
        }

        public Boolean isLogicalDeviceNameChangeValid(XmlDocument xmlDoc, String oldLogicalDeviceName) //Verifies that no Logical Device Name is being renamed in a way that results in a duplicate Logical Device Name
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode node in xmlNodes)
            {
                if (node.Attributes["Name"].InnerText.Equals("ObtaDexPrinter"))
                {
                    foreach (XmlNode device in node)
                    {
                        foreach (XmlNode child in device)
                        {
                            // Example: renaming "A" to "B" fails if any device under the printer
                            // already has a child named "B". Keeping "A" passes, because the
                            // device's own entry equals oldLogicalDeviceName.
                            if ((child.Attributes["Name"].InnerText) == logicalDeviceNameTextBox.Text && (child.Attributes["Name"].InnerText) != oldLogicalDeviceName) //if Logical Device Name already exists, but the old one isn't the same
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Compares the HardwarePath of each device directly under the printer service object; the
        /// device being edited passes as long as its path equals oldCOMPort.
        /// </summary>
        public Boolean isCOMPortChangeValid(XmlDocument xmlDoc, String oldCOMPort) //Verifies that no COM Port is being changed in a way that results in a duplicate COM Port
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode node in xmlNodes)
            {
                if (node.Attributes["Name"].InnerText.Equals("ObtaDexPrinter"))
                {
                    foreach (XmlNode child in node)
                    {
                        if ((child.Attributes["HardwarePath"].InnerText) == comPortTextBox.Text && (child.Attributes["HardwarePath"].InnerText) != oldCOMPort) //if COM Port already exists, but the old one isn't the same
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// There is no old value to exclude, so any existing equal name fails, including a name
        /// that belongs to no device yet shown in the form.
        /// </summary>
        public Boolean isNewLogicalDeviceNameValid(XmlDocument xmlDoc) //Verifies that no duplicate Logical Device Name is being added
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode node in xmlNodes)
            {
                if (node.Attributes["Name"].InnerText.Equals("ObtaDexPrinter"))
                {
                    foreach (XmlNode device in node)
                    {
                        foreach (XmlNode child in device)
                        {
                            if ((child.Attributes["Name"].InnerText) == logicalDeviceNameTextBox.Text) //if Logical Device Name already exists
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Any device under the printer with the same HardwarePath fails the check.
        /// </summary>
        public Boolean isNewCOMPortValid(XmlDocument xmlDoc) //Verifies that no duplicate COM Port is being added
        {
            XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
            foreach (XmlNode node in xmlNodes)
            {
                if (node.Attributes["Name"].InnerText.Equals("ObtaDexPrinter"))
                {
                    foreach (XmlNode child in node)
                    {
                        if ((child.Attributes["HardwarePath"].InnerText) == comPortTextBox.Text) //if COM Port already exists
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        //save any textbox changes to the xml node they refer to
        public bool saveChangesToXmlDoc(XmlDocument xmlDoc, String oldLogicalDeviceName)
        {
            // First flags that the old name was found in the document, then is reset and reused to
            // flag that the device was updated.
            Boolean hasBeenSaved = false;
            string oldCOMPort = "";

            //get original comport from the xml node with the corresponding logical device name
            XmlNodeList xmlLogicalDevicesList = xmlDoc.GetElementsByTagName("LogicalName");
            // Scans LogicalName elements in the whole document, not only the printer service
            // object; with no break, the last match supplies the port.
            foreach (XmlNode logicalDevice in xmlLogicalDevicesList)
            {
                if (logicalDevice.Attributes["Name"].InnerText.Equals(oldLogicalDeviceName))
                {
                    oldCOMPort = logicalDevice.ParentNode.Attributes["HardwarePath"].InnerText;
                    hasBeenSaved = true;
                }
            }

            //if the original logical device name is undefined
            if (!hasBeenSaved && oldLogicalDeviceName == DeviceManForm.undefinedLogicalDeviceNameString)
            {
                // For the placeholder name, the old port comes from the first Device element in
                // the document that has no LogicalName child.
                XmlNodeList xmlDevices = xmlDoc.GetElementsByTagName("Device");
                foreach (XmlNode xmlDevice in xmlDevices)
                {
                    if (xmlDevice["LogicalName"] == null)
                    {
                        oldCOMPort = xmlDevice.Attributes["HardwarePath"].InnerText;
                        break;
                    }
                }
            }

            hasBeenSaved = false;

            // Both checks read the new values from the text boxes and exclude the device's own old
            // name and port, so saving with an unchanged name and port passes.
            if (isLogicalDeviceNameChangeValid(xmlDoc, oldLogicalDeviceName) && isCOMPortChangeValid(xmlDoc, oldCOMPort)) //Verifies that no duplicate Logical Device Names will be created by renaming
            {
                XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("ServiceObject");
                foreach (XmlNode node in xmlNodes)
                {
                    if (node.Attributes["Name"].InnerText.Equals("ObtaDexPrinter"))
                    {
                        foreach (XmlNode device in node)
                        {
                            Boolean hasLogicalName = false;
                            //find the correct node
                            foreach (XmlNode child in device) 
                            {
                                //if the node is labeled as having a logical device name
                                if (child.Name == "LogicalName")
                                {
                                    hasLogicalName = true;
                                    if (child.Attributes["Name"].InnerText.Equals(oldLogicalDeviceName))
                                    {
                                        // Name and port are replaced in place on the first device
                                        // whose LogicalName equals the old name.
                                        hasBeenSaved = true;
                                        //set the logical device name attribute
                                        child.Attributes["Name"].InnerText = logicalDeviceNameTextBox.Text;

                                        //set the com port attribute
                                        device.Attributes["HardwarePath"].InnerText = comPortTextBox.Text;
                                        break;
                                    }
                                }
                            }

                            //if the node doesn't have a logical device name, but it's supposed to
                            if (!hasLogicalName && oldLogicalDeviceName == DeviceManForm.undefinedLogicalDeviceNameString)
                            {
                                // An unnamed device takes the new name as a freshly appended
                                // LogicalName element and gets the new port.
                                hasBeenSaved = true;

                                //set the logical device name attribute
                                XmlElement logicalDeviceNameNode = device.OwnerDocument.CreateElement("LogicalName");
                                logicalDeviceNameNode.SetAttribute("Name", logicalDeviceNameTextBox.Text);
                                device.AppendChild(logicalDeviceNameNode);

                                //set the com port attribute
                                device.Attributes["HardwarePath"].InnerText = comPortTextBox.Text;
                            }

                            // Properties are written only for the first device that matched, and
                            // the method returns true at once.
                            if (hasBeenSaved)
                            {
                                //handles property nodes
                                foreach (KeyValuePair<string, Control> prop in propertyControlDictionary)
                                {
                                    XmlNode propertyNode = null;
                                    // Finds an existing Property by its Name attribute. A key with
                                    // no matching node is appended below, so a device that lacks
                                    // some keys gains a Property element for each of them.
                                    foreach (XmlNode child in device)
                                    {
                                        if (child.Attributes["Name"].InnerText == prop.Key)
                                        {
                                            propertyNode = child;
                                            break;
                                        }
                                    }
                                    if (propertyNode != null)
                                    {
                                        // Writes the control's text as shown, e.g. the up-down's
                                        // formatted number or the dropdown's selected text.
                                        propertyNode.Attributes["Value"].InnerText = prop.Value.Text;
                                    }
                                    else
                                    {
                                        XmlElement xmlProp = xmlDoc.CreateElement("", "Property", "");
                                        xmlProp.SetAttribute("Name", prop.Key);
                                        xmlProp.SetAttribute("Value", prop.Value.Text);
                                        device.AppendChild(xmlProp);
                                    }
                                }
                                return true;
                            }
                        }
                    }
                }
                // Reached when both checks pass but no device under the printer matched the old
                // name or, for the placeholder, had no name at all.
                if (!hasBeenSaved)
                {
                    MessageBox.Show("Error Saving Changes: No Logical Device Name Matched the Selected Device", "Error: Logical Device Name Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                MessageBox.Show("Error Saving Changes: Either the Logical Device Name Or the COM Port Entered Is a Duplicate", "Error: Duplicate Information", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            // Returned after either error message and when no printer service object exists.
            return false;
        }

        /// <summary>
        /// Adds a Device with the form's port and name, plus one Property for every dictionary key,
        /// to the first root child whose Name is ObtaDexPrinter and Type is PosPrinter. It returns
        /// true only when such a child exists and neither the name nor the port is already used.
        /// </summary>
        public bool createNewDeviceInXMLDocument(XmlDocument xmlDoc)
        {
            XmlElement xmlRoot = xmlDoc.DocumentElement;
            XmlElement rootNode;
            // An empty document gets a fresh root. That root has no ObtaDexPrinter/PosPrinter
            // child, though, so the loop below finds nothing and the method returns false with no
            // message.
            if (xmlRoot == null)
            {
                rootNode = xmlDoc.CreateElement(string.Empty, "PointOfServiceConfig", string.Empty);
                rootNode.SetAttribute("Version", "1.0");
                xmlDoc.AppendChild(rootNode);
            }
            else
            {
                rootNode = xmlRoot;
            }
            if (isNewLogicalDeviceNameValid(xmlDoc) && isNewCOMPortValid(xmlDoc))
            {
                foreach (XmlElement child in rootNode)
                {
                    if (child.Attributes["Name"].InnerText.Equals("ObtaDexPrinter") && child.Attributes["Type"].InnerText.Equals("PosPrinter"))
                    {
                        // Every new device is written as enabled and not plug-and-play.
                        XmlElement deviceNode = xmlDoc.CreateElement(string.Empty, "Device", string.Empty);
                        deviceNode.SetAttribute("HardwarePath", comPortTextBox.Text);
                        deviceNode.SetAttribute("Enabled", "yes");
                        deviceNode.SetAttribute("PnP", "no");
                        child.AppendChild(deviceNode);
                        XmlElement logicalDeviceNameNode = xmlDoc.CreateElement(string.Empty, "LogicalName", string.Empty);
                        logicalDeviceNameNode.SetAttribute("Name", logicalDeviceNameTextBox.Text);
                        deviceNode.AppendChild(logicalDeviceNameNode);

                        // Each key gets a Property, so a new device always carries the full set,
                        // holding whatever the controls show at this moment.
                        foreach (KeyValuePair<string, Control> prop in propertyControlDictionary)
                        {
                            XmlElement xmlProp = xmlDoc.CreateElement("", "Property", "");
                            xmlProp.SetAttribute("Name", prop.Key);
                            xmlProp.SetAttribute("Value", prop.Value.Text);
                            deviceNode.AppendChild(xmlProp);
                        }
                        return true;
                    }
                }
            }
            else
            {
                MessageBox.Show("Error Saving Changes: Either the Logical Device Name Or the COM Port Entered Is a Duplicate", "Error: Duplicate Information", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return false;
        }



        //
        //Various listbox interactions
        //

        private void refreshCOMPortsButton_Click(object sender, EventArgs e) //Update list in COM Port listbox for selecting a COM Port
        {
            // Clearing first means ports no longer reported by SerialPort.GetPortNames drop out of
            // the list.
            comPortsListBox.Items.Clear();
            comPortsListBox.Items.AddRange(SerialPort.GetPortNames());
        }

        private void comPortsListBox_DoubleClick(object sender, EventArgs e) //When specifying which COM Port a device will be joined in, populate/change the COM Port TextBox
        {
            // The port box must be enabled, for example through enableNonRaltefenFields, before a
            // double-click can fill it.
            if (comPortTextBox.Enabled)
            {
                // Copies the highlighted port name into the port box, replacing whatever was typed
                // there.
                comPortTextBox.Text = comPortsListBox.GetItemText(comPortsListBox.SelectedItem);
            }
        }

        //If any of the Paper Parameters group box boxes are updated, set the common paper configurations preset to custom
        //Done through this function so that it's easy to account for new textboxes
        private void textBox_TextChanged(object sender, EventArgs e)
        {
            // Only controls placed directly in paperParametersGroupBox count; presenter and
            // miscellaneous controls share this handler but never touch the preset. Setting index
            // 0 raises SelectedIndexChanged, which sees "Custom" and only enables the group box.
            if (paperParametersGroupBox.Controls.Contains((Control)sender) && commonPaperConfigurationsDropDown.SelectedIndex != 0 && !textBoxChangedFromCommonConfigurationsDropDown)
            {
                commonPaperConfigurationsDropDown.SelectedIndex = 0;
            }
            // Every change from any tab reaches the container, including changes made by code such
            // as presets, loading and the interlocks.
            container.textBox_TextChanged(sender, e);
        }

        private void savePaperConfigurationButton_Click(object sender, EventArgs e)
        {
            // Writes only the paper tab's keys, in the same format
            // saveCurrentTabConfigurationButton_Click uses.
            saveTab(paperConfigurationTab);
        }

        //loading in paper parameters *and* setting configurations
        private void loadPaperConfigurationButton_Click(object sender, EventArgs e)
        {
            // Same steps as loadConfigurationButton_Click: apply the file's lines, then add the
            // file name as a preset if no item already has that text.
            OpenFileDialog fileDiag = new OpenFileDialog();
            if (fileDiag.ShowDialog() == DialogResult.OK)
            {
                string[] fileLines = File.ReadAllLines(fileDiag.FileName);
                populatePaperConfig(fileLines);
                bool alreadyExists = false;
                for (int i = 0; i < commonPaperConfigurationsDropDown.Items.Count; i++)
                {
                    if (commonPaperConfigurationsDropDown.GetItemText(commonPaperConfigurationsDropDown.Items[i]) == fileDiag.SafeFileName)
                    {
                        alreadyExists = true;
                        break;
                    }
                }
                if (!alreadyExists)
                {
                    commonPaperConfigurationsDropDown.Items.Add(fileDiag.SafeFileName);
                    commonPaperConfigurationsList.Add(fileLines);
                    commonPaperConfigurationsDropDown.SelectedIndex = commonPaperConfigurationsDropDown.Items.Count - 1;
                }
            }
        }

        private void enableLabelTextBoxes()
        {
            // Re-enables the whole paper-parameter group box and every control inside it.
            paperParametersGroupBox.Enabled = true;
        }

        private void commonPaperConfigurationsDropDown_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Set before any control is written so that textBox_TextChanged leaves the dropdown
            // alone while the preset is applied.
            textBoxChangedFromCommonConfigurationsDropDown = true;
            // "Custom" writes nothing; the current values stay and become editable.
            if (commonPaperConfigurationsDropDown.Text == "Custom")
            {
                enableLabelTextBoxes();
            }
            else
            {
                // Matches by display text from item 1 on and maps item i to entry i-1. Example:
                // "Stamps, Die-Cut, 4x1.06" is item 3, so entry 2 is applied: width 4.00, height
                // 1.06, gap 0.155, registration 0.00, Die-Cut. The bound check skips items that
                // have no stored entry.
                for (int i = 1; i < commonPaperConfigurationsDropDown.Items.Count; i++)
                {
                    if (commonPaperConfigurationsDropDown.Text == commonPaperConfigurationsDropDown.Items[i].ToString() && i-1 < commonPaperConfigurationsList.Count)
                    {
                        populatePaperConfig(commonPaperConfigurationsList[i-1]);
                        break;
                    }
                }
            }
            // Cleared once the preset is applied, so later manual edits reset the dropdown to
            // Custom again.
            textBoxChangedFromCommonConfigurationsDropDown = false;
        }

        /// <summary>
        /// Reads any key,value file, such as one written by the save buttons, into the controls,
        /// then offers it as a preset named after the file.
        /// </summary>
        private void loadConfigurationButton_Click(object sender, EventArgs e)
        {
            OpenFileDialog fileDiag = new OpenFileDialog();
            if (fileDiag.ShowDialog() == DialogResult.OK)
            {
                string[] fileLines = File.ReadAllLines(fileDiag.FileName);
                // Applied before the guard flag is set, so paper-parameter values written here
                // first drop the preset dropdown to Custom.
                populatePaperConfig(fileLines);
                bool alreadyExists = false;
                // The duplicate check is by file name only: loading a second file with the same
                // name applies its values but keeps the earlier stored lines for that preset.
                for (int i = 0; i < commonPaperConfigurationsDropDown.Items.Count; i++)
                {
                    if (commonPaperConfigurationsDropDown.GetItemText(commonPaperConfigurationsDropDown.Items[i]) == fileDiag.SafeFileName)
                    {
                        alreadyExists = true;
                        break;
                    }
                }
                if (!alreadyExists)
                {
                    commonPaperConfigurationsDropDown.Items.Add(fileDiag.SafeFileName);
                    // Added together with the dropdown item so that item i still pairs with entry
                    // i-1.
                    commonPaperConfigurationsList.Add(fileLines);
                    // Selecting the new item raises SelectedIndexChanged, which applies the same
                    // lines again under the guard flag, so the dropdown ends on the file's name.
                    commonPaperConfigurationsDropDown.SelectedIndex = commonPaperConfigurationsDropDown.Items.Count - 1;
                }
            }

        }

        /// <summary>
        /// Accepts any dictionary key, not only paper ones, so a file saved from all tabs also
        /// restores presenter and miscellaneous values. Lines with unknown keys are skipped, and
        /// text after a second separator is ignored. Example: "loopLength,4.0" sets
        /// loopLengthUpDown's text to "4.0".
        /// </summary>
        private void populatePaperConfig(string[] fileLines)
        {
            Control ctrl = null;
            for (int i = 0; i < fileLines.Length; i++)
            {
                string[] line = fileLines[i].Split(entrySeparator);
                if (propertyControlDictionary.TryGetValue(line[0], out ctrl))
                {
                    ctrl.Text = line[1];
                }
            }
        }

        //save all tabs configurations
        private void saveAllTabConfigurationsButton_Click(object sender, EventArgs e)
        {
            // Writes the keys of all three tabs into one file that loadConfigurationButton_Click
            // can read back.
            SaveFileDialog saveDiag = new SaveFileDialog();
            if (saveDiag.ShowDialog() == DialogResult.OK)
            {
                string totalText = "";
                for (int i = 0; i < tabControl.TabCount; i++)
                {
                    // Appends each tab's lines in tab order. dpiDropDown sits outside the tab
                    // control, so its key is never written by either save button.
                    totalText += getTabToFileText(tabControl.TabPages[i]);
                }
                File.WriteAllText(saveDiag.FileName, totalText);
            }
        }


        private void saveCurrentTabConfigurationButton_Click(object sender, EventArgs e)
        {
            saveTab(tabControl.SelectedTab);
        }

        /// <summary>
        /// Control.Contains also finds nested children, so the up-downs inside
        /// paperParametersGroupBox count as part of the paper tab. Each line has the form key,
        /// separator, text, newline, e.g. "speed,6.0".
        /// </summary>
        private string getTabToFileText(TabPage tab)
        {
            string totalText = "";
            foreach (KeyValuePair<string, Control> pair in propertyControlDictionary)
            {
                if (tab.Contains(pair.Value))
                    totalText += pair.Key + entrySeparator + pair.Value.Text + Environment.NewLine;
            }
            return totalText;
        }

        /// <summary>
        /// Does nothing when the dialog is cancelled; otherwise it overwrites the chosen file with
        /// the given tab's lines.
        /// </summary>
        private void saveTab(TabPage tab)
        {
            SaveFileDialog saveDiag = new SaveFileDialog();
            if (saveDiag.ShowDialog() == DialogResult.OK)
            {
                File.WriteAllText(saveDiag.FileName, getTabToFileText(tab));
            }
        }

        private void presenterOptionTextChanged(object sender, EventArgs e)
        {
            // Runs first so the container and the preset logic see the change before the
            // interlocks may alter other dropdowns.
            textBox_TextChanged(sender, e);
            // Gives the paper path priority only when the path dropdown fired, and the cutter
            // priority only when the cutter dropdown fired; for every other sender, presenter mode
            // and eject wait mode win.
            setControlSettingsBasedOnConfiguration(sender == presenterPaperPathDropDown, 
                                                   sender == cutterModeDropDown);
        }

        private void setControlSettingsBasedOnConfiguration(bool pathTakesPriorityOverEjectWaitMode, bool cutterTakesPriorityOverPresenter)
        {
            // Runs before the minimum is set, because it can change the eject wait and path
            // dropdowns that setTimeoutMinBasedOnConfig reads.
            setControlsEnabledBasedOnConfiguration(pathTakesPriorityOverEjectWaitMode, cutterTakesPriorityOverPresenter);
            setTimeoutMinBasedOnConfig();
        }

        //Make the controls that can't be used due to the configuration turn gray and lose editing capability
        private void setControlsEnabledBasedOnConfiguration(bool pathTakesPriorityOverEjectWaitMode, bool cutterTakesPriorityOverPresenter) //cutterMode and presenterMode cannot be "On" at the same time.
        {
            // Presenter "Enabled" forces cutter to "Enabled", and choosing cutter "Disabled"
            // forces presenter to "Disabled". Setting SelectedIndex can raise TextChanged and
            // re-enter through presenterOptionTextChanged. Each branch moves a dropdown only to a
            // state the other branch accepts, so the nested call changes nothing further.
            if (cutterTakesPriorityOverPresenter && cutterModeDropDown.Text.ToLower() == "disabled")
            {
                presenterModeDropDown.SelectedIndex = 1;
            }
            else if (!cutterTakesPriorityOverPresenter && presenterModeDropDown.Text.ToLower() == "enabled")
            {
                cutterModeDropDown.SelectedIndex = 0;
            }
            bool presentEnabled = (presenterModeDropDown.Text.ToLower() == "enabled");
            // Every non-Label control on the presenter tab except the mode dropdown follows
            // presenter mode. With the presenter disabled, the rules below are skipped and all
            // those controls stay gray.
            for (int i = 0; i < presenterConfigurationTab.Controls.Count; i++)
            {
                if (presenterConfigurationTab.Controls[i] != presenterModeDropDown && !(presenterConfigurationTab.Controls[i] is Label))
                {
                    presenterConfigurationTab.Controls[i].Enabled = presentEnabled;
                }
            }
            if (presentEnabled)
            {
            #region D-Series Exceptions
                //label looping is no bits set (i.e. "Disabled")
                if (labelLoopingDropDown.Text.ToLower() == "disabled")
                {
                    // Loop length only applies while label looping is on.
                    loopLengthUpDown.Enabled = false;
                }
                else
                {
                    loopLengthUpDown.Enabled = true;
                }
                //a paper path that presents or ejects out the bottom forces the eject wait mode to timeout
                if (pathTakesPriorityOverEjectWaitMode)
                {
                    // Items 0 and 1 are the two paths that send the label out the bottom; either
                    // one forces eject wait to its first item, "Timeout".
                    string text = presenterPaperPathDropDown.Text.ToLower();
                    if (text == presenterPaperPathDropDown.GetItemText(presenterPaperPathDropDown.Items[0]).ToLower() ||
                        text == presenterPaperPathDropDown.GetItemText(presenterPaperPathDropDown.Items[1]).ToLower() )
                    {
                        ejectWaitForDropDown.SelectedIndex = 0;
                   }
                }
                //eject Wait For being new page also takes priority over the paper path unless the path was just changed
                if (ejectWaitForDropDown.Text.ToLower() == ejectWaitForDropDown.GetItemText(ejectWaitForDropDown.Items[1]).ToLower())
                {
                    // Example: choosing "New Page" while the path is item 0 moves the path to item
                    // 2. The nested call, with path priority, leaves eject wait on "New Page"
                    // because item 2 is not a bottom path. Choosing a bottom path instead turns
                    // "New Page" back into "Timeout".
                    takeLabelTimeoutUpDown.Enabled = false;
                    if (!pathTakesPriorityOverEjectWaitMode)
                    {
                        presenterPaperPathDropDown.SelectedIndex = 2;
                    }
                }
                else
                {
                    takeLabelTimeoutUpDown.Enabled = true;
                }
                #endregion D-Series Exceptions
            }
        }

        /// <summary>
        /// Example: "Timeout", looping "Disabled" and path item 2 ("Present Out Front, Eject Out
        /// Front") give a minimum of 0; changing any one of the three gives 2.
        /// </summary>
        private void setTimeoutMinBasedOnConfig() //If Eject Wait For: Timeout, Label Looping: Disabled, and Paper Path: Present Out Front, Eject Out Front, we can have a timeout of 0
        {
            if (ejectWaitForDropDown.Text.ToLower() == "timeout" &&
                    labelLoopingDropDown.Text.ToLower() == "disabled" &&
                    presenterPaperPathDropDown.Text.ToLower() == presenterPaperPathDropDown.GetItemText(presenterPaperPathDropDown.Items[2]).ToLower())
            {
                setTimeoutMin(0);
            }
            else
            {
                setTimeoutMin(2);
            }
        }

        /// <summary>
        /// The value is raised before the minimum, so the up-down never holds a value below its new
        /// minimum. Lowering the minimum leaves the value as it was; e.g. 2 stays 2 when the
        /// minimum drops to 0. Raising the value fires ValueChanged, which reaches the container.
        /// </summary>
        private void setTimeoutMin(decimal newMinimum)
        {
            if (takeLabelTimeoutUpDown.Value < newMinimum)
            {
                takeLabelTimeoutUpDown.Value = newMinimum;
            }
            takeLabelTimeoutUpDown.Minimum = newMinimum;
        }
    }
}
