/*
 * Tests DisplayMode's [Mode] export, its reload and its loading of default values under different
 * devices. SetResolution writes the device into the program's internal Settings through
 * reflection, and DataFilesTests uses it too. Because that setting is shared, both classes are in
 * one xUnit collection, so their tests do not run in parallel. Each test that switches to another
 * device restores TFT70P in finally.
 */
using System;
using System.IO;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches;
using TFTDisplayEditor_7_inches.DisplayRects;
using Xunit;

namespace TFTDisplayEditor.Tests
{
    /// <summary>
    /// The screen's display mode ([Mode] of configN.ini and of the project). The playlist, the
    /// two-state text and the windows need Global or WPF at run time and are not tested here.
    /// </summary>
    [Collection("Settings.Resolution")]
    public class DisplayClassesTests
    {
        // Settings is internal to the program: the device is switched through reflection.
        internal static void SetResolution(string resolution)
        {
            // The type is looked up by name, so renaming Settings makes GetType return null and
            // the next line throw.
            Type settings = typeof(DisplayMode).Assembly.GetType("TFTDisplayEditor_7_inches.Properties.Settings");
            // Default is a static property, so it is read with a null target.
            object current = settings.GetProperty("Default").GetValue(null, null);
            settings.GetProperty("Resolution").SetValue(current, resolution, null);
        }

        /// <summary>
        /// StringWriter collects whatever Export writes through the TextWriter it is given by ref.
        /// </summary>
        private static string Export(DisplayMode mode)
        {
            TextWriter writer = new StringWriter();
            mode.Export(ref writer);
            return writer.ToString();
        }

        [Fact]
        public void Export_Of_43_Device_Writes_Working_Mode_And_Loads_Back()
        {
            SetResolution("TFT43P");
            try
            {
                DisplayMode mode = new DisplayMode();
                mode.LCDRotation = StandardRotations._90deg;
                mode.ID_Style = LAYOUT_STYLE.Style2;
                mode.WorkingMode43 = WorkingModes.PROTOCOL_CAN_BUS;

                string text = Export(mode);
                // The expected text is an exact substring, so the keys must be written in this
                // order; CRLF is replaced with Environment.NewLine because StringWriter ends lines
                // with that.
                Assert.Contains("[Mode]\r\nID_LCDRotation=90\r\nID_Style=Style2\r\nID_WorkingMode=PROTOCOL_CAN_BUS\r\n".Replace("\r\n", Environment.NewLine), text);

                DisplayMode loaded = new DisplayMode();
                // Loading the exported text back checks that Load reads the same keys Export
                // writes.
                loaded.Load(new StringBuilder(text));
                Assert.Equal(StandardRotations._90deg, loaded.LCDRotation);
                Assert.Equal(LAYOUT_STYLE.Style2, loaded.ID_Style);
                Assert.Equal(WorkingModes.PROTOCOL_CAN_BUS, loaded.WorkingMode43);
            }
            finally
            {
                SetResolution("TFT70P");
            }
        }

        [Fact]
        public void Export_Of_7_Device_Leaves_Working_Mode_To_Main_Options()
        {
            // There is no finally here because TFT70P is the value the other tests restore anyway.
            SetResolution("TFT70P");
            DisplayMode mode = new DisplayMode();
            mode.LCDRotation = StandardRotations._270deg;

            string text = Export(mode);

            Assert.Contains("ID_LCDRotation=270", text);
            Assert.DoesNotContain("ID_WorkingMode", text);
        }

        [Fact]
        public void Default_Working_Mode_Goes_To_Current_Device_And_Orientation()
        {
            SetResolution("TFT28P");
            try
            {
                DisplayMode mode = new DisplayMode();
                // Under TFT28P, the default text is loaded for the VERTICAL slot only.
                mode.LoadDefaultValues(new StringBuilder("[Mode]\r\nID_WorkingMode=OP_MODE_BCD\r\n\r\n"), DisplayMode.VERTICAL);

                Assert.Equal(WorkingModes.OP_MODE_BCD, mode.DefaultWorkingMode28[DisplayMode.VERTICAL]);
                // The horizontal slot and the TFT43P array keep PROTOCOL_SERIAL_V, so the loaded
                // value reached only the current device and orientation.
                Assert.Equal(WorkingModes.PROTOCOL_SERIAL_V, mode.DefaultWorkingMode28[DisplayMode.HORIZONTAL]);
                Assert.Equal(WorkingModes.PROTOCOL_SERIAL_V, mode.DefaultWorkingMode43[DisplayMode.VERTICAL]);
            }
            finally
            {
                SetResolution("TFT70P");
            }
        }
    }
}
