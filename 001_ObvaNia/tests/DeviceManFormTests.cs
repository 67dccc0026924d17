using System.IO;
using System.Windows.Forms;
using Xunit;

namespace ObvaNia.Tests
{
    public class DeviceManFormTests
    {
        [Fact]
        public void ListsTheDevicesOfTheFile()
        {
            string file = Path.GetFullPath("list.xml");
            File.WriteAllText(file, "<PointOfServiceConfig Version=\"1.0\"><ServiceObject Type=\"PosPrinter\" Name=\"ObtaDexPrinter\"><Device HardwarePath=\"COM3\"><LogicalName Name=\"Label\" /></Device><Device HardwarePath=\"COM4\" /></ServiceObject></PointOfServiceConfig>");
            using (DeviceManForm form = new DeviceManForm(file))
            {
                Assert.Equal("Label", form.deviceTree.Nodes[0].Nodes[0].Text);
                Assert.Equal(DeviceManForm.undefinedLogicalDeviceNameString, form.deviceTree.Nodes[0].Nodes[1].Text);
            }
        }
    }
}
