/*
 * Checks DeviceInfo against device lists written as text, one "class|id|friendly name|description"
 * line per device. Devices writes the lines to a file and sets SETUPAPI_DEVICES to its path, and
 * each test then calls DeviceInfo and compares the codes, names and flags it returns.
 */
using System;
using System.IO;
using System.Text;
using Library.Device;
using Xunit;

namespace Library.Tests
{
    // The devices come from the file that SETUPAPI_DEVICES names (stubs/setupapi.c), written
    // into the scratch HOME of the test run.
    public class DeviceTests
    {
        const string Disk = "DiskDrive|{4d36e967-e325-11ce-bfc1-08002be10318}|";
        const string SubDisplay = "USB|ff646f80-8def-11d2-9449-00105a075f6b|";

        static void Devices(params string[] lines)
        {
            // The file sits in the personal folder and is overwritten on each call, so a test sees
            // only its own lines.
            string path = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "/devices.txt";
            File.WriteAllLines(path, lines);
            Environment.SetEnvironmentVariable("SETUPAPI_DEVICES", path);
        }

        [Fact]
        public void EnumerateDevicesNamesEachDeviceOfAClass()
        {
            Devices(Disk + "Friendly disk|Disk description", SubDisplay + "|Sub-display", Disk + "|Described disk", Disk + "|");
            StringBuilder name = new StringBuilder();
            // The index counts only devices of the asked class, matched regardless of case, so the
            // SubDisplay line is skipped and index 1 is the third line, which gives its
            // description because its friendly name is empty.
            Assert.Equal(0, DeviceInfo.EnumerateDevices(0, "DiskDrive", name));
            Assert.Equal("Friendly disk", name.ToString());
            Assert.Equal(0, DeviceInfo.EnumerateDevices(1, "diskdrive", name));
            Assert.Equal("Described disk", name.ToString());
            // Index 2 has neither name and gives -4, index 3 is past the last disk and gives -1,
            // and an unknown class gives -2.
            Assert.Equal(-4, DeviceInfo.EnumerateDevices(2, "DiskDrive", name));
            Assert.Equal(-1, DeviceInfo.EnumerateDevices(3, "DiskDrive", name));
            Assert.Equal(-2, DeviceInfo.EnumerateDevices(0, "Printer", name));
        }

        [Theory]
        [InlineData(true, Disk + "|", Disk + "BRIVERIA  Photo Frame USB Device|", SubDisplay + "|", SubDisplay + "|BULK USB")]
        [InlineData(false, Disk + "briveria  photo frame usb device|", Disk + "BRIVERIA Photo Frame USB Device|", SubDisplay + "BULK  USB|", SubDisplay + "Bulk USB|", Disk + "BULK USB|")]
        public void FrameAndSubDisplayAreFoundByTheirExactNames(bool attached, params string[] devices)
        {
            // The false row holds near misses in case, spacing or class, and none of them counts.
            Devices(devices);
            Assert.Equal(attached, DeviceInfo.CheckStorageExist());
            Assert.Equal(attached, DeviceInfo.CheckSubDisplayExist());
        }
    }
}
