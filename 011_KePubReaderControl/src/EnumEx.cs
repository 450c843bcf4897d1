using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace KePubReaderControl
{
    public static class EnumEx
    {
        /// <summary>The value's Description attribute, or its name when it has none.</summary>
        public static string GetDescription(this Enum value)
        {
            var field = value.GetType().GetField(value.ToString());
            var attributes = field == null ? null : (DescriptionAttribute[])field.GetCustomAttributes(typeof(DescriptionAttribute), false);
            return attributes != null && attributes.Length > 0 ? attributes[0].Description : value.ToString();
        }
    }

    public static class ControlExtensions
    {
        /// <summary>Runs the action on the control's UI thread, invoking only from another thread.</summary>
        public static void InvokeOnUiThreadIfRequired(this Control control, Action action)
        {
            if (control.InvokeRequired)
                control.BeginInvoke(action);
            else
                action();
        }
    }
}
