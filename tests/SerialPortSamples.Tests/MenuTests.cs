/*
 * Checks what the data menu items and the times save do to the stored time and the two grids, and
 * that 通信開始 opens the port named in the PortName setting. Settings.Default is shared, so the port
 * name is restored afterwards.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using WindowsFormsApplication1;
using WindowsFormsApplication1.Properties;
using Xunit;

namespace SerialPortSamples.Tests
{
    public class MenuTests
    {
        [Fact]
        public void TimesSaveAndTheTwoClearsTakeWhatTheySay()
        {
            // Measures first so that a stored time exists for the entrant numbered 1 when GetTime
            // is called below.
            Assert.Equal("0:00:03.500", MeasurementTests.MeasureOneEntrant(() => false, new[] { 100250 }, new[] { 103750 }));
            Assert.Equal("0:00:03.500", new Measurement().GetTime(1, 0));
            using (Form1 form = MeasurementTests.FormWithOneEntrant())
            {
                DataGridView dgvTime = FormAccess.Get<DataGridView>(form, "dgvTime");
                DataGridView dgvDriver = FormAccess.Get<DataGridView>(form, "dgvDriver");
                dgvTime["ColumnTime_Time", 0].Value = "0:00:03.500";

                string saved = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");
                // Saves the timing grid, whose columns give a leading empty cell, No 1, car 12,
                // the machine, an empty cell, the time, and two trailing empty cells.
                new Register().DriverFile_Save(saved, dgvTime);
                Assert.Equal(new[] { ",1,12,スイフト,,0:00:03.500,," }, File.ReadAllLines(saved, Encoding.GetEncoding("Shift_JIS")));
                File.Delete(saved);

                // The PC clear empties the stored time and the time cell but keeps the car numbers
                // in both grids.
                FormAccess.Get<ToolStripMenuItem>(form, "mnuDataclearPC").PerformClick();
                Assert.Equal("", new Measurement().GetTime(1, 0));
                Assert.Null(dgvTime["ColumnTime_Time", 0].Value);
                Assert.Equal("12", dgvTime["ColumnTime_CarNo", 0].Value);
                Assert.Equal("12", dgvDriver["ColumnDr_CarNo", 0].Value);

                // Clearing everything removes every timing row and leaves the entrant grid with
                // only its new-entry row.
                FormAccess.Get<ToolStripMenuItem>(form, "mnuDataclearALL").PerformClick();
                Assert.Equal(0, dgvTime.Rows.Count);
                Assert.True(dgvDriver.Rows[0].IsNewRow);
            }
        }

        [Fact]
        public void ComStartOpensThePortNameSetting()
        {
            using (var pair = new SerialPair("UNITS"))
            using (Form1 form = MeasurementTests.FormWithOneEntrant())
            {
                Environment.CurrentDirectory = pair.Folder;
                Settings.Default.PortName = "UNITS";
                try
                {
                    FormAccess.Get<Button>(form, "btnComStart").PerformClick();
                    // The first poll the form sends is 3 bytes long.
                    SerialPair.WaitFor(() => pair.Peer.BytesToRead >= 3);

                    // The form's first poll is the AN clock query: length 3, then 'A', 'N'.
                    Assert.Equal(new byte[] { 3, (byte)'A', (byte)'N' }, pair.ReadBytes(3));
                }
                finally
                {
                    FormAccess.Get<Button>(form, "btnComStop").PerformClick();
                    // Puts back COM2, which the measurement tests rely on.
                    Settings.Default.PortName = "COM2";
                }
            }
        }
    }
}
