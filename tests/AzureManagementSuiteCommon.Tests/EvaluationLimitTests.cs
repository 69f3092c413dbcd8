using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Azure_Management_Suite_Common;
using Xunit;

namespace AzureManagementSuiteCommon.Tests
{
    // The record limit of the exports behind the refusing licence stand-in. Valuestore.AzureEvalLimit
    // starts as "" and only a licence's "records" attribute sets it, so an evaluation copy has "".
    public partial class CommonTests
    {
        // The user's part in the export dialog: press its button (no window manager here to take keys).
        static void Press(string text)
        {
            Timer timer = new Timer { Interval = 1000 };
            timer.Tick += (s, e) =>
            {
                timer.Stop();
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                    Click(form, text);
            };
            timer.Start();
        }

        static void Click(Control parent, string text)
        {
            foreach (Control control in parent.Controls.Cast<Control>().ToList())
            {
                if (control is Button button && button.Text.Replace("&", "") == text) { button.PerformClick(); return; }
                Click(control, text);
            }
        }

        string[] ScheduledExport(string limit, int rows)
        {
            string file = Database(rows);
            CommonProject.Valuestore.AzureEvalLimit = limit;
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", ApplicationDirectoryPath = azure };
            new Deliveryoptions().ExportReportinScheduleUsingReportServices(settings, "SELECT Name, State FROM VMs", file, "CSV");
            return File.ReadAllLines(Path.Combine(azure, "Virtual Machines.CSV")).Where(l => l.StartsWith("\"vm")).ToArray();
        }

        [Fact]
        public void InteractiveExportOfAnEvaluationCopyHasAtMostTenRows()
        {
            string file = Database(15);
            CommonProject.Valuestore.AzureEvalLimit = "";
            Press("Save");
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", ApplicationDirectoryPath = azure };
            new Deliveryoptions().ExportReportUsingReportServices(settings, "SELECT Name, State FROM VMs", file);
            string page = File.ReadAllText(Path.Combine(azure, "Virtual Machines.HTML"));
            Assert.Equal(10, Regex.Matches(page, ">vm\\d+<").Count);
        }

        [Fact]
        public void ScheduledExportOfAnEvaluationCopyHasAtMostTenRows()
        {
            Assert.Equal(10, ScheduledExport("", 15).Length);
        }

        [Fact]
        public void UnlimitedScheduledExportHasEveryRow()
        {
            Assert.Equal(15, ScheduledExport("Unlimited", 15).Length);
        }
    }
}
