/*
 * Drives DeviceManForm end to end on a devices.xml written for each test: xUnit builds a new
 * instance per test, so each gets a newly loaded form and file, and Dispose removes both. Tests
 * pick tree nodes, set editor controls found by name and press buttons, then check the controls or
 * the file read back from disk. Modal message boxes and file dialogs are answered by a timer in
 * AnswerDialogs, whose returned captions show which dialogs appeared. The last test opens the
 * saved device through PosHost.CreateInstance and checks the job a LabelPrinter on COM70 recorded.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.PointOfService;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObvaNia.Tests
{
    /// <summary>
    /// The device manager's jobs, through DeviceManForm and its EditorContainer, on configuration
    /// files the tests write.
    /// </summary>
    public class DeviceManFormTests : IDisposable
    {
        /// <summary>
        /// Three ObtaDexPrinter devices: Label on COM3 with four properties, Tags on COM4 with
        /// none, and a COM5 device with no LogicalName, listed as the placeholder.
        /// </summary>
        private const string raltefenDevices =
            "<ServiceObject Type=\"PosPrinter\" Name=\"ObtaDexPrinter\">" +
            "<Device HardwarePath=\"COM3\" Enabled=\"yes\" PnP=\"no\"><LogicalName Name=\"Label\" />" +
            "<Property Name=\"labelWidth\" Value=\"4.500\" /><Property Name=\"detectionMethod\" Value=\"Die-Cut\" />" +
            "<Property Name=\"cutterMode\" Value=\"Enabled\" /><Property Name=\"presenterMode\" Value=\"Disabled\" /></Device>" +
            "<Device HardwarePath=\"COM4\" Enabled=\"yes\" PnP=\"no\"><LogicalName Name=\"Tags\" /></Device>" +
            "<Device HardwarePath=\"COM5\" Enabled=\"yes\" PnP=\"no\" /></ServiceObject>";
        /// <summary>
        /// One device of another service object, editable only by name and port.
        /// </summary>
        private const string otherDevices =
            "<ServiceObject Type=\"Scanner\" Name=\"OtherScanner\"><Device HardwarePath=\"COM9\"><LogicalName Name=\"Scanner\" /></Device></ServiceObject>";
        /// <summary>
        /// A fixed path in the working directory shared by every test, which is why the assembly
        /// attribute turns off parallel runs.
        /// </summary>
        private readonly string file = Path.GetFullPath("devices.xml");
        private readonly DeviceManForm form;
        private readonly ServiceObjectFieldsEditor editor;

        public DeviceManFormTests()
        {
            // Written before the form is built because its constructor loads the file.
            File.WriteAllText(file, "<PointOfServiceConfig Version=\"1.0\">" + raltefenDevices + otherDevices + "</PointOfServiceConfig>");
            form = new DeviceManForm(file);
            form.Show();
            editor = form.editorContainer.editor;
        }

        public void Dispose()
        {
            form.Dispose();
            // The file is deleted only after the form that loaded it is disposed.
            File.Delete(file);
        }

        private T Field<T>(string name) where T : Control
        {
            // Searches the editor's whole control tree; an unknown name throws
            // IndexOutOfRangeException from [0].
            return (T)editor.Controls.Find(name, true)[0];
        }

        private void Select(int serviceObject, int device)
        {
            // Setting SelectedNode raises AfterSelect just as a click does.
            form.deviceTree.SelectedNode = form.deviceTree.Nodes[serviceObject].Nodes[device];
        }

        private XElement Device(string logicalName)
        {
            // Reads the saved file, not the form's document, so assertions see what was written;
            // Single also fails when no device, or more than one, has that name.
            return XDocument.Load(file).Descendants("Device").Single(d => d.Elements("LogicalName").Any(l => (string)l.Attribute("Name") == logicalName));
        }

        /// <summary>
        /// Runs an action that opens a modal dialog and answers it: a file dialog gets the file
        /// name and is accepted, a message box is closed. Returns the captions of the dialogs.
        /// </summary>
        private static string AnswerDialogs(Action showsDialog, string fileName = null)
        {
            string captions = "";
            // A WinForms timer ticks on the UI thread inside the modal dialog's own message loop,
            // which lets it act while showsDialog is still blocked.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (sender, e) =>
            {
                // ToList takes a snapshot because closing a dialog changes Application.OpenForms
                // during the loop.
                foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    captions += dialog.Text + ";";
                    // A combo box in DropDown style is taken as a file dialog's file name box.
                    ComboBox fileNameBox = dialog.Controls.OfType<ComboBox>().FirstOrDefault(c => c.DropDownStyle == ComboBoxStyle.DropDown);
                    if (fileNameBox != null)
                    {
                        fileNameBox.Text = fileName;
                        // Pressing Open or Save accepts the dialog with fileName chosen.
                        dialog.Controls.OfType<Button>().First(b => b.Text == "Open" || b.Text == "Save").PerformClick();
                    }
                    else
                    {
                        // Any other modal dialog, such as a message box, is only closed.
                        dialog.Close();
                    }
                }
            };
            timer.Start();
            try
            {
                showsDialog();
            }
            finally
            {
                // Disposed even if the action throws, so no tick reaches a later test.
                timer.Dispose();
            }
            // Empty when no modal dialog opened; each dialog found adds its caption and a
            // semicolon.
            return captions;
        }

        [Fact]
        public void ListsTheDevicesUnderTheirServiceObjects()
        {
            Assert.Equal(new[] { "ObtaDexPrinter", "OtherScanner" }, form.deviceTree.Nodes.Cast<TreeNode>().Select(n => n.Text));
            // The COM5 device has no LogicalName and is listed as the placeholder.
            Assert.Equal(new[] { "Label", "Tags", DeviceManForm.undefinedLogicalDeviceNameString }, form.deviceTree.Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text));
            Assert.Equal("Scanner", form.deviceTree.Nodes[1].Nodes[0].Text);
        }

        [Fact]
        public void SelectingAPrinterFillsTheEditor()
        {
            Select(0, 0);
            Assert.Equal("Label", Field<TextBox>("logicalDeviceNameTextBox").Text);
            Assert.Equal("COM3", Field<TextBox>("comPortTextBox").Text);
            Assert.Equal("4.500", Field<NumericUpDown>("labelWidthUpDown").Text);
            Assert.Equal("Die-Cut", Field<ComboBox>("detectionMethodDropDown").Text);
            Assert.True(Field<NumericUpDown>("labelWidthUpDown").Enabled);
            // Filling the fields does not enable saving; only a later edit does.
            Assert.False(form.editorContainer.saveButton.Enabled);
        }

        [Fact]
        public void SelectingAnotherServiceObjectsDeviceFillsOnlyNameAndPort()
        {
            Select(1, 0);
            Assert.Equal("Scanner", Field<TextBox>("logicalDeviceNameTextBox").Text);
            Assert.Equal("COM9", Field<TextBox>("comPortTextBox").Text);
            Assert.True(Field<TextBox>("logicalDeviceNameTextBox").Enabled);
            // Only name and port stay enabled for a device outside ObtaDexPrinter.
            Assert.False(Field<NumericUpDown>("labelWidthUpDown").Enabled);
            Assert.Equal("Port: ", Field<Label>("comPortLabel").Text);
        }

        [Fact]
        public void SelectingADeviceAfterAnotherShowsOnlyItsOwnValues()
        {
            Select(0, 0);
            Select(1, 0);
            // Label's Die-Cut from the first selection does not carry over to the scanner.
            Assert.Equal("", Field<ComboBox>("detectionMethodDropDown").Text);
            Select(0, 2);
            // The unnamed device shows an empty name and zero width, not the values shown before
            // it.
            Assert.Equal("", Field<TextBox>("logicalDeviceNameTextBox").Text);
            Assert.Equal(0, Field<NumericUpDown>("labelWidthUpDown").Value);
            Select(0, 0);
            // Label's presenterMode is Disabled, so prefeed speed stays off when returning to it.
            Assert.False(Field<NumericUpDown>("prefeedSpeedUpDown").Enabled);
        }

        [Fact]
        public void SavingWritesTheEditsAndTheListShowsTheNewName()
        {
            Select(0, 0);
            Field<NumericUpDown>("labelWidthUpDown").Text = "3.250";
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Shelf";
            Assert.True(form.editorContainer.saveButton.Enabled);
            form.editorContainer.saveButton.PerformClick();
            Assert.Equal("3.250", (string)Device("Shelf").Elements("Property").Single(p => (string)p.Attribute("Name") == "labelWidth").Attribute("Value"));
            // The saved device holds 20 properties where it had 4, so a save writes the editor's
            // full set.
            Assert.Equal(20, Device("Shelf").Elements("Property").Count());
            // The tree was rebuilt and the same position reselected under the new name.
            Assert.Equal("Shelf", form.deviceTree.SelectedNode.Text);
        }

        [Fact]
        public void SavingADuplicateNameOrPortIsRefusedAndTheFileIsUnchanged()
        {
            // The file text is kept to prove that a refused save writes nothing.
            string before = File.ReadAllText(file);
            Select(0, 0);
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Tags";
            // Tags is another device's name; the save answers with one message box of this
            // caption.
            Assert.Equal("Error: Duplicate Information;", AnswerDialogs(() => form.editorContainer.saveButton.PerformClick()));
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Label";
            // COM4 is the port of Tags, and the name is put back so only the port clashes.
            Field<TextBox>("comPortTextBox").Text = "COM4";
            Assert.Equal("Error: Duplicate Information;", AnswerDialogs(() => form.editorContainer.saveButton.PerformClick()));
            Assert.Equal(before, File.ReadAllText(file));
        }

        [Fact]
        public void SavingAnUnnamedDeviceGivesItItsName()
        {
            // The COM5 device, which has no LogicalName yet.
            Select(0, 2);
            Assert.Equal("COM5", Field<TextBox>("comPortTextBox").Text);
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Named";
            form.editorContainer.saveButton.PerformClick();
            Assert.Equal("COM5", (string)Device("Named").Attribute("HardwarePath"));
            // It keeps position 2, now listed by its name.
            Assert.Equal("Named", form.deviceTree.Nodes[0].Nodes[2].Text);
        }

        [Fact]
        public void SavingAnotherServiceObjectsDeviceWritesItsNameAndPort()
        {
            Select(1, 0);
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Reader";
            Field<TextBox>("comPortTextBox").Text = "COM8";
            // No dialog opens on this save path.
            Assert.Equal("", AnswerDialogs(() => form.editorContainer.saveButton.PerformClick()));
            Assert.Equal("COM8", (string)Device("Reader").Attribute("HardwarePath"));
            Assert.Equal("Reader", form.deviceTree.SelectedNode.Text);
        }

        [Fact]
        public void ANewDeviceIsAddedUnlessItsNameOrPortExists()
        {
            form.newDeviceButton.PerformClick();
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Tags";
            Field<TextBox>("comPortTextBox").Text = "COM6";
            // The duplicate name Tags is refused for a new device too; COM6 is unused.
            Assert.Equal("Error: Duplicate Information;", AnswerDialogs(() => form.editorContainer.saveButton.PerformClick()));
            Field<TextBox>("logicalDeviceNameTextBox").Text = "Fresh";
            // The retry succeeds because a refused save leaves new-device mode on.
            form.editorContainer.saveButton.PerformClick();
            Assert.Equal("COM6", (string)Device("Fresh").Attribute("HardwarePath"));
            // A new device gets the same 20 properties as a saved edit and is selected as the last
            // node under ObtaDexPrinter.
            Assert.Equal(20, Device("Fresh").Elements("Property").Count());
            Assert.Equal("Fresh", form.deviceTree.SelectedNode.Text);
        }

        [Fact]
        public void ANewDeviceStartsFromClearedFields()
        {
            // Label is selected first so the clearing can be seen to drop its values.
            Select(0, 0);
            form.newDeviceButton.PerformClick();
            Assert.Equal("", Field<TextBox>("logicalDeviceNameTextBox").Text);
            Assert.Equal("", Field<ComboBox>("detectionMethodDropDown").Text);
            Assert.Equal(0, Field<NumericUpDown>("labelWidthUpDown").Value);
            // Cleared fields are not all zero: takeLabelTimeout reads 2.
            Assert.Equal(2, Field<NumericUpDown>("takeLabelTimeoutUpDown").Value);
        }

        [Fact]
        public void PresetsFillThePaperAndAnEditSwitchesToCustom()
        {
            Select(0, 0);
            ComboBox presets = Field<ComboBox>("commonPaperConfigurationsDropDown");
            // Choosing a preset fills the paper fields from it.
            presets.SelectedItem = "Stamps, Die-Cut, 4x1.06";
            Assert.Equal("Die-Cut", Field<ComboBox>("detectionMethodDropDown").Text);
            Assert.Equal(1.06m, Field<NumericUpDown>("labelHeightUpDown").Value);
            Assert.Equal("Stamps, Die-Cut, 4x1.06", presets.Text);
            // A manual change to a paper field switches the preset box to Custom.
            Field<NumericUpDown>("labelWidthUpDown").Value = 3.5m;
            Assert.Equal("Custom", presets.Text);
        }

        [Fact]
        public void ConfigurationsAreLoadedAsPresetsAndSavedByTab()
        {
            Select(0, 0);
            string preset = Path.GetFullPath("wide.cfg");
            // Lines are name,value pairs; the load succeeds with an unknown name and a blank line
            // present, and known names fill their fields.
            File.WriteAllText(preset, "labelWidth,5.000\nlabelHeight,2.000\nspeed,4.5\nunknown,1\n\n");
            AnswerDialogs(() => Field<Button>("loadConfigurationButton").PerformClick(), preset);
            ComboBox presets = Field<ComboBox>("commonPaperConfigurationsDropDown");
            // The preset box shows the loaded file's name without its directory.
            Assert.Equal("wide.cfg", presets.Text);
            Assert.Equal("5.000", Field<NumericUpDown>("labelWidthUpDown").Text);
            Assert.Equal("4.5", Field<NumericUpDown>("speedUpDown").Text);

            string tab = Path.GetFullPath("tab.cfg"), all = Path.GetFullPath("all.cfg");
            // Deleted first so the lines read below come from these saves.
            File.Delete(tab);
            File.Delete(all);
            AnswerDialogs(() => Field<Button>("saveCurrentTabConfigurationButton").PerformClick(), tab);
            // Only the paper tab's five fields are written, in this order, zero values included.
            Assert.Equal(new[] { "labelWidth,5.000", "labelHeight,2.000", "gapHeight,0.000", "distanceToRegistrationMark,0.000", "detectionMethod,Die-Cut" }, File.ReadAllLines(tab));
            AnswerDialogs(() => Field<Button>("saveAllTabConfigurationsButton").PerformClick(), all);
            // All tabs give 19 lines, including the speed loaded from the preset.
            Assert.Equal(19, File.ReadAllLines(all).Length);
            Assert.Contains("speed,4.5", File.ReadAllLines(all));
            File.Delete(preset);
            File.Delete(tab);
            File.Delete(all);
        }

        [Fact]
        public void PresenterSettingsKeepEachOtherConsistent()
        {
            Select(0, 0);
            ComboBox cutter = Field<ComboBox>("cutterModeDropDown"), presenter = Field<ComboBox>("presenterModeDropDown");
            ComboBox looping = Field<ComboBox>("labelLoopingDropDown"), path = Field<ComboBox>("presenterPaperPathDropDown");
            ComboBox ejectWait = Field<ComboBox>("ejectWaitForDropDown");
            NumericUpDown timeout = Field<NumericUpDown>("takeLabelTimeoutUpDown");
            // Presenter index 0 sets the cutter to Enabled and makes prefeed speed editable;
            // cutter index 1 then sets the presenter to Disabled and turns prefeed speed off.
            presenter.SelectedIndex = 0;
            Assert.Equal("Enabled", cutter.Text);
            Assert.True(Field<NumericUpDown>("prefeedSpeedUpDown").Enabled);
            cutter.SelectedIndex = 1;
            Assert.Equal("Disabled", presenter.Text);
            Assert.False(Field<NumericUpDown>("prefeedSpeedUpDown").Enabled);

            presenter.SelectedIndex = 0;
            // Looping index 1 disables loop length; eject wait index 1 disables the timeout and
            // moves the paper path to index 2.
            looping.SelectedIndex = 1;
            Assert.False(Field<NumericUpDown>("loopLengthUpDown").Enabled);
            ejectWait.SelectedIndex = 1;
            Assert.False(timeout.Enabled);
            Assert.Equal(2, path.SelectedIndex);
            // Path index 0 puts eject wait back to Timeout, enables the timeout and raises its
            // minimum to 2; path index 2 lowers it to 0, and looping index 0 raises it to 2 again.
            path.SelectedIndex = 0;
            Assert.Equal("Timeout", ejectWait.Text);
            Assert.True(timeout.Enabled);
            Assert.Equal(2, timeout.Minimum);
            path.SelectedIndex = 2;
            Assert.Equal(0, timeout.Minimum);
            looping.SelectedIndex = 0;
            Assert.Equal(2, timeout.Minimum);
        }

        [Fact]
        public void ThePortListIsRefreshedAndADoubleClickTakesAPort()
        {
            Select(0, 0);
            ListBox ports = Field<ListBox>("comPortsListBox");
            ports.Items.Add("stale");
            // Refreshing replaces the list with the ports SerialPort reports, so the stale item is
            // gone.
            Field<Button>("refreshCOMPortsButton").PerformClick();
            Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), ports.Items.Cast<string>());
            ports.Items.Add("COM8");
            ports.SelectedItem = "COM8";
            // OnDoubleClick is protected, so reflection raises DoubleClick as a user would; the
            // selected port is then copied into the port box.
            typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(ports, new object[] { EventArgs.Empty });
            Assert.Equal("COM8", Field<TextBox>("comPortTextBox").Text);
        }

        [Fact]
        public void TheSavedDeviceDrivesTheServiceObject()
        {
            // Started before the device opens and stopped in finally, so the port is released even
            // when an assertion fails.
            PrinterStandIn.LabelPrinter printer = new PrinterStandIn.LabelPrinter("COM70");
            printer.Start();
            try
            {
                Select(0, 0);
                Field<TextBox>("comPortTextBox").Text = "COM70";
                Field<NumericUpDown>("labelWidthUpDown").Value = 3.75m;
                Field<ComboBox>("presenterModeDropDown").SelectedIndex = 0;
                Field<NumericUpDown>("prefeedSpeedUpDown").Value = 8m;
                // The port and settings are saved to the file that CreateInstance is given next.
                form.editorContainer.saveButton.PerformClick();

                // The device is found by its logical name in the saved file.
                Microsoft.PointOfService.BaseServiceObjects.PosPrinterBase device = PosHost.CreateInstance(file, "Label");
                device.Open();
                try
                {
                    // Claim, enable, print and cut follow the POS for .NET order; Close in finally
                    // releases the device even if a call throws.
                    device.Claim(1000);
                    device.DeviceEnabled = true;
                    device.PrintNormal(PrinterStation.Receipt, "Saved");
                    device.CutPaper(100);
                }
                finally
                {
                    device.Close();
                }
                // Polls up to 100 times 100 ms, about 10 s, for the printer to record a job.
                for (int wait = 0; wait < 100 && printer.Printed.Count == 0; wait++)
                {
                    Thread.Sleep(100);
                }
                // Single fails unless exactly one job arrived.
                string script = printer.Printed.Single();
                // Checks the recorded job for three fixed fragments.
                Assert.Contains("^D200)3.750,", script);
                Assert.Contains("^D575)5", script);
                Assert.Contains("^D672)1170", script);
            }
            finally
            {
                printer.Stop();
            }
        }
    }
}
