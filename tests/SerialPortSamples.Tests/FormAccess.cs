using System.Reflection;
using System.Windows.Forms;
using WindowsFormsApplication1;

namespace SerialPortSamples.Tests
{
    // Reaches Form1's designer fields and handlers, which are private as the designer made them.
    static class FormAccess
    {
        public static DataGridView Grid(Form1 form, string name)
        {
            return (DataGridView)typeof(Form1).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }
    }
}
