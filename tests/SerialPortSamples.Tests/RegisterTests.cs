/*
 * Checks that an entrant CSV opens into the entrant grid, copies into the timing grid with 1-based
 * numbering, and survives a save and re-read unchanged.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using WindowsFormsApplication1;
using Xunit;

namespace SerialPortSamples.Tests
{
    public class RegisterTests
    {
        static readonly Encoding ShiftJis = Encoding.GetEncoding("Shift_JIS");

        [Fact]
        public void EntrantsOpenIntoBothGridsAndSaveReadsBackUnchanged()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            string csv = Path.Combine(dir, "entrants.csv");
            // The second line has only three fields, so its tyre column must stay null.
            File.WriteAllText(csv, "12,山田太郎,スイフト,A052\r\n7,佐藤花子,ロードスター\r\n", ShiftJis);
            using (var form = new Form1())
            {
                DataGridView dgvDriver = FormAccess.Get<DataGridView>(form, "dgvDriver");
                DataGridView dgvTime = FormAccess.Get<DataGridView>(form, "dgvTime");
                var register = new Register();

                register.DriverFile_Read(csv, dgvDriver);
                register.DriverDataCopy(dgvTime, dgvDriver);

                Assert.Equal(2, dgvTime.Rows.Count);
                Assert.Equal("佐藤花子", dgvDriver["ColumnDr_DriverName", 1].Value);
                Assert.Null(dgvDriver["ColumnDr_Tire", 1].Value);
                // Timing rows number from 1 in file order and carry only the car number and
                // machine name.
                Assert.Equal("1,12,スイフト", Cells(dgvTime, 0, "ColumnTime_No", "ColumnTime_CarNo", "ColumnTime_MachineName"));
                Assert.Equal("2,7,ロードスター", Cells(dgvTime, 1, "ColumnTime_No", "ColumnTime_CarNo", "ColumnTime_MachineName"));

                string saved = Path.Combine(dir, "saved.csv");
                register.DriverFile_Save(saved, dgvDriver);
                string[] before = { Row(dgvDriver, 0), Row(dgvDriver, 1) };
                // Reading clears the grid first, so the rows do not pile up after the two already
                // there.
                register.DriverFile_Read(saved, dgvDriver);

                // Two entrants plus the grid's blank new-entry row.
                Assert.Equal(3, dgvDriver.Rows.Count);
                Assert.Equal(before, new[] { Row(dgvDriver, 0), Row(dgvDriver, 1) });
                // Four values and five empty cells, one per column of the entrant grid.
                Assert.Equal("12,山田太郎,スイフト,A052,,,,,", File.ReadAllLines(saved, ShiftJis)[0]);
            }
        }

        /// <summary>
        /// Joins the named cells of one row with commas, turning null values into empty text.
        /// </summary>
        static string Cells(DataGridView dgv, int row, params string[] columns)
        {
            return string.Join(",", Array.ConvertAll(columns, c => Convert.ToString(dgv[c, row].Value)));
        }

        static string Row(DataGridView dgv, int row)
        {
            // Compares whole rows by taking every column name in grid order.
            return Cells(dgv, row, dgv.Columns.Cast<DataGridViewColumn>().Select(c => c.Name).ToArray());
        }
    }
}
