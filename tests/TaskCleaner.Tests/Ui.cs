using System;
using System.Linq;
using System.Windows.Forms;

namespace TaskCleaner.Tests
{
    /// <summary>
    /// Acts on a window once it is shown (from the modal loop that shows it). After 20 s without
    /// it, every open window is closed so that the test fails instead of hanging.
    /// </summary>
    static class Ui
    {
        public static void WhenShown(string name, Action<Form> act)
        {
            Timer timer = new Timer { Interval = 100 };
            int ticks = 0;
            timer.Tick += delegate
            {
                Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && (f.Name == name || f.GetType().Name == name));
                if (form != null || ++ticks > 200)
                {
                    timer.Stop();
                    timer.Dispose();
                    if (form != null)
                        act(form);
                    else
                        foreach (Form open in Application.OpenForms.Cast<Form>().ToArray()) open.Close();
                }
            };
            timer.Start();
        }

        public static void Click(Form form, string text)
        {
            foreach (Button button in form.Controls.OfType<Button>())
                if (button.Text.Replace("&", "") == text) { button.PerformClick(); return; }
        }
    }
}
