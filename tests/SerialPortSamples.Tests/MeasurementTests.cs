/*
 * Exercises Form1's timing against scripted START and GOAL units on COM2. PlayUnits answers each
 * AN, AL and AT frame from fixed pass lists while Measure clicks 通信開始, pumps window messages until
 * a time appears or a stop condition holds, checks the clock label, and clicks stop. goalPolls is
 * shared between the player thread and the stop conditions, so Measure resets it first. The grid
 * tests check that times follow their entrant after sorting and that the car-number cell filters
 * keys.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using WindowsFormsApplication1;
using Xunit;

namespace SerialPortSamples.Tests
{
    public class MeasurementTests
    {
        // Plays the START (0) and GOAL (1) units on the far end of COM2: each unit's passes are
        // unit clock values in milliseconds, and the clock now stands at 104.000 s.
        static int goalPolls;

        /// <summary>
        /// Starts a background reader on the far end that answers one command frame per loop. It
        /// ends when closing the pair makes a read throw.
        /// </summary>
        static void PlayUnits(SerialPair pair, params int[][] passes)
        {
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        // The length byte counts itself, so a length of 4 leaves 3 more bytes to
                        // read.
                        byte[] length = pair.ReadBytes(1);
                        byte[] command = pair.ReadBytes(length[0] - 1);
                        // command[0..1] holds the command letters and command[2] the unit. AN
                        // carries no unit, so it falls back to 0.
                        int unit = command.Length > 2 ? command[2] : 0;
                        byte[] reply;
                        switch ((char)command[1])
                        {
                            case 'N':
                                reply = Frame('R', 'N', Time(104000));
                                break;
                            case 'L':
                                // Because the unit is 0 or 1, this counts only the AL polls of the
                                // GOAL unit.
                                goalPolls += unit;
                                reply = Frame('R', 'L', new[] { (byte)unit }, Word(passes[unit].Length));
                                break;
                            // Any other command is treated as AT, with the pass number in
                            // command[3..4], low byte first.
                            default:
                                int pass = command[3] | command[4] << 8;
                                // A pass beyond the list gets FF bytes in place of the pass number
                                // and time.
                                reply = pass < passes[unit].Length
                                    ? Frame('R', 'T', new[] { (byte)unit }, Word(pass), Time(passes[unit][pass]))
                                    : Frame('R', 'T', new byte[] { (byte)unit, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF });
                                break;
                        }
                        pair.Peer.Write(reply, 0, reply.Length);
                    }
                }
                catch (Exception)
                {
                    // the pair is closed at the test's end
                }
            }) { IsBackground = true }.Start();
        }

        /// <summary>
        /// The first byte starts as 0 and is overwritten with the total length. Frame('R','N',
        /// Time(104000)) is 3 + 4 = 7 bytes, led by 7.
        /// </summary>
        static byte[] Frame(char r, char name, params byte[][] fields)
        {
            var frame = new System.Collections.Generic.List<byte> { 0, (byte)r, (byte)name };
            foreach (byte[] field in fields)
            {
                frame.AddRange(field);
            }
            frame[0] = (byte)frame.Count;
            return frame.ToArray();
        }

        static byte[] Time(int milliseconds)
        {
            // Splits the value into milliseconds and then seconds, each low byte first. For
            // example, 100250 becomes 250,0,100,0 and 104000 becomes 0,0,104,0.
            return new[] { (byte)(milliseconds % 1000), (byte)(milliseconds % 1000 >> 8), (byte)(milliseconds / 1000), (byte)(milliseconds / 1000 >> 8) };
        }

        static byte[] Word(int value)
        {
            return new[] { (byte)value, (byte)(value >> 8) };
        }

        // A shown Form1 holding one entrant, copied into the 計測時間 grid as 選手データを開く does.
        internal static Form1 FormWithOneEntrant()
        {
            var form = new Form1();
            DataGridView dgvDriver = FormAccess.Get<DataGridView>(form, "dgvDriver");
            // The values fill the first three entrant columns in order: car number, name, machine.
            dgvDriver.Rows.Add("12", "山田太郎", "スイフト");
            new Register().DriverDataCopy(FormAccess.Get<DataGridView>(form, "dgvTime"), dgvDriver);
            form.Show();
            return form;
        }

        // 通信開始 on a Form1 holding one entrant, run in the folder that holds COM2.
        internal static string MeasureOneEntrant(Func<bool> until, params int[][] passes)
        {
            using (Form1 form = FormWithOneEntrant())
            {
                return Measure(form, until, passes);
            }
        }

        // The first row's time once it reads 0:00:03.500 or until holds.
        static string Measure(Form1 form, Func<bool> until, params int[][] passes)
        {
            // goalPolls is static, so each measurement starts its count from zero.
            goalPolls = 0;
            using (var pair = new SerialPair("COM2"))
            {
                // The form opens its port by the name COM2, which resolves against this folder's
                // socat link.
                Environment.CurrentDirectory = pair.Folder;
                PlayUnits(pair, passes);
                DataGridView dgvTime = FormAccess.Get<DataGridView>(form, "dgvTime");
                FormAccess.Get<Button>(form, "btnComStart").PerformClick();
                try
                {
                    // Stops either when the caller's condition holds or when row 0 shows the
                    // expected 3.500 s.
                    SerialPair.WaitFor(() => until() || Convert.ToString(dgvTime["ColumnTime_Time", 0].Value) == "0:00:03.500");
                    // The unit clock answers 104 seconds to AN, and label1 is expected to show
                    // exactly that.
                    Assert.Equal("104", FormAccess.Get<Label>(form, "label1").Text);
                    return Convert.ToString(dgvTime["ColumnTime_Time", 0].Value);
                }
                finally
                {
                    // Stopping runs in finally so the port closes before the pair is disposed,
                    // even when an assertion fails.
                    FormAccess.Get<Button>(form, "btnComStop").PerformClick();
                }
            }
        }

        // Each unit holds two passes at the first poll, so the entrant's are not the latest.
        [Fact]
        public void FinishedTimeIsGoalClockLessStartClock()
        {
            // The entrant gets pass 0 of each unit: 103.750 − 100.250 = 3.500 s. The later passes,
            // 101.000 and 103.900, are ignored.
            Assert.Equal("0:00:03.500", MeasureOneEntrant(() => false, new[] { 100250, 101000 }, new[] { 103750, 103900 }));
        }

        // A click on the ゼッケン番号 header sorts the grid; each time stays on its own entrant.
        [Fact]
        public void SortedGridShowsEachTimeOnItsOwnEntrant()
        {
            using (Form1 form = FormWithOneEntrant())
            {
                DataGridView dgvDriver = FormAccess.Get<DataGridView>(form, "dgvDriver");
                DataGridView dgvTime = FormAccess.Get<DataGridView>(form, "dgvTime");
                dgvDriver.Rows.Add("34", "鈴木一郎", "ジムニー");
                new Register().DriverDataCopy(dgvTime, dgvDriver);
                // Sorting car numbers descending puts "34" in row 0, ahead of "12".
                dgvTime.Sort(dgvTime.Columns["ColumnTime_CarNo"], ListSortDirection.Descending);

                // Row 0, entrant 34, takes the second passes: 103.900 − 101.000 = 2.900 s. Row 1
                // keeps entrant 12's 3.500 s.
                Assert.Equal("0:00:02.900", Measure(form, () => Convert.ToString(dgvTime["ColumnTime_Time", 0].Value) == "0:00:02.900", new[] { 100250, 101000 }, new[] { 103750, 103900 }));
                Assert.Equal("0:00:03.500", dgvTime["ColumnTime_Time", 1].Value);
            }
        }

        [Fact]
        public void GoalPassTheStartNeverHadShowsNoFinishedTime()
        {
            // With no start pass, the goal pass gets no time. The wait ends after three GOAL
            // polls.
            Assert.Equal("", MeasureOneEntrant(() => goalPolls >= 3, new int[0], new[] { 103750 }));
        }

        [Fact]
        public void CarNumberTakesDigitsAndBackspaceOnly()
        {
            using (var form = new Form1())
            {
                form.Show();
                FormAccess.Get<TabControl>(form, "tabControl1").SelectedIndex = 1;
                DataGridView dgvDriver = FormAccess.Get<DataGridView>(form, "dgvDriver");
                dgvDriver.CurrentCell = dgvDriver["ColumnDr_CarNo", 0];
                dgvDriver.BeginEdit(true);
                Control editor = dgvDriver.EditingControl;
                // OnKeyPress is protected, so it is called by reflection. Handled set to true
                // means the key was refused.
                MethodInfo onKeyPress = typeof(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance);
                Func<char, bool> rejected = key =>
                {
                    var press = new KeyPressEventArgs(key);
                    onKeyPress.Invoke(editor, new object[] { press });
                    return press.Handled;
                };

                Assert.False(rejected('7'));
                Assert.False(rejected('\b'));
                Assert.True(rejected('a'));
            }
        }
    }
}
