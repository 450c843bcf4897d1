using System;
using System.Windows.Forms;
using BralaVio;

// A form hosting the slider; it prints each value the user picks. An argument closes it after
// that many seconds.
class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        var form = new Form { Text = "KSliderControl", Width = 420, Height = 140 };
        var slider = new KSliderControl { Dock = DockStyle.Fill, MaximumValue = 50, TickFrequency = 5 };
        slider.SetCurrentValue(20);
        slider.ControlValueChanged += (s, e) => Console.WriteLine("value: " + slider.CurrentValue);
        form.Controls.Add(slider);
        if (args.Length > 0)
        {
            var timer = new Timer { Interval = int.Parse(args[0]) * 1000 };
            timer.Tick += (s, e) => form.Close();
            timer.Start();
        }
        form.FormClosed += (s, e) => Console.WriteLine("closed at value " + slider.CurrentValue);
        Application.Run(form);
    }
}
