using System.IO;
using System.IO.Compression;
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

        // The rows of the export in the format: the VM names in the CSV, the page or the workbook's parts.
        int ScheduledExport(string limit, int rows, string format)
        {
            string file = Database(rows);
            CommonProject.Valuestore.AzureEvalLimit = limit;
            ExportSettingsInfo settings = new ExportSettingsInfo { ReportName = "Virtual Machines", ReportGenerateDate = "today", ApplicationDirectoryPath = azure };
            new Deliveryoptions().ExportReportinScheduleUsingReportServices(settings, "SELECT Name, State FROM VMs", file, format);
            string path = Path.Combine(azure, "Virtual Machines." + format);
            if (format != "XLSX") return Regex.Matches(File.ReadAllText(path), "\\bvm\\d+\\b").Count;
            using (ZipArchive workbook = ZipFile.OpenRead(path))
                return workbook.Entries.Sum(e => Regex.Matches(new StreamReader(e.Open()).ReadToEnd(), "\\bvm\\d+\\b").Count);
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

        [Theory]
        [InlineData("CSV")]
        [InlineData("HTML")]
        [InlineData("XLSX")]
        public void ScheduledExportOfAnEvaluationCopyHasAtMostTenRows(string format)
        {
            Assert.Equal(10, ScheduledExport("", 15, format));
        }

        [Theory]
        [InlineData("CSV")]
        [InlineData("HTML")]
        [InlineData("XLSX")]
        public void UnlimitedScheduledExportHasEveryRow(string format)
        {
            Assert.Equal(15, ScheduledExport("Unlimited", 15, format));
        }
    }
}
