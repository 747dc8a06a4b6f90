using System.Reflection;
using WindowsFormsApplication1;

namespace SerialPortSamples.Tests
{
    // Reaches Form1's designer fields, which are private as the designer made them.
    static class FormAccess
    {
        public static T Get<T>(Form1 form, string name)
        {
            return (T)typeof(Form1).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }
    }
}
