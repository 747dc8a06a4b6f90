/*
 * Moves entrant rows between Shift_JIS CSV files and the entrant grid, and copies entrants into
 * the timing grid. Each public method reports its outcome as a status code: 0 on success and 1 if
 * anything in its try block throws. A throw can leave the grid part-filled, because each method
 * clears or fills rows as it goes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace WindowsFormsApplication1
{
    /// <summary>
    /// Entrant files: Shift_JIS CSV, one row a line, no header, fields in the grid's column order.
    /// </summary>
    internal class Register
    {
        /// <summary>
        /// Clears the grid, then adds one row per line. Cell ic takes field ic for as many fields
        /// as both the line and the grid allow. Extra fields are dropped. Short lines leave the
        /// later cells null: a three-field line leaves the fourth column empty.
        /// </summary>
        public int DriverFile_Read(string fileName, DataGridView dgv)
        {
            int iRetVal = 0;
            try
            {
                dgv.Rows.Clear();
                foreach (string strLine in File.ReadAllLines(fileName, Encoding.GetEncoding("Shift_JIS")))
                {
                    string[] strFields = strLine.Split(',');
                    int iRow = dgv.Rows.Add();
                    for (int ic = 0; ic < strFields.Length && ic < dgv.Columns.Count; ic++)
                    {
                        dgv[ic, iRow].Value = strFields[ic];
                    }
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Writes one line per entered row and skips the grid's blank new-entry row. Every column
        /// is written, and null cells become empty text, so a row with nine columns and four values
        /// saves as "a,b,c,d,,,,,".
        /// </summary>
        public int DriverFile_Save(string fileName, DataGridView dgv)
        {
            int iRetVal = 0;
            try
            {
                List<string> strLines = new List<string>();
                foreach (DataGridViewRow row in dgv.Rows)
                {
                    if (row.IsNewRow)
                    {
                        continue;
                    }
                    string[] strFields = new string[dgv.Columns.Count];
                    for (int ic = 0; ic < strFields.Length; ic++)
                    {
                        strFields[ic] = Convert.ToString(row.Cells[ic].Value);
                    }
                    strLines.Add(string.Join(",", strFields));
                }
                File.WriteAllLines(fileName, strLines, Encoding.GetEncoding("Shift_JIS"));
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Rebuilds the timing grid from the entrant grid. It numbers rows 1, 2, … from each added
        /// row's index and carries over only the car number and machine name.
        /// </summary>
        public int DriverDataCopy(DataGridView dgvTime, DataGridView dgvDriver)
        {
            int iRetVal = 0;
            try
            {
                dgvTime.Rows.Clear();
                foreach (DataGridViewRow row in dgvDriver.Rows)
                {
                    if (row.IsNewRow)
                    {
                        continue;
                    }
                    int iRow = dgvTime.Rows.Add();
                    dgvTime["ColumnTime_No", iRow].Value = iRow + 1;
                    dgvTime["ColumnTime_CarNo", iRow].Value = row.Cells["ColumnDr_CarNo"].Value;
                    dgvTime["ColumnTime_MachineName", iRow].Value = row.Cells["ColumnDr_MachineName"].Value;
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }
    }
}
