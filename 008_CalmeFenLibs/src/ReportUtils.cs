/*
 * Renders a local report definition to bytes in the requested format with ReportViewer, with
 * external images allowed. Each dictionary key names a report dataset, and its value becomes that
 * dataset's data.
 */
using Microsoft.Reporting.WebForms;
using System.Collections.Generic;
using System.IO;

namespace CalmeFen.Libs
{
    public class ReportUtils
    {
        public static byte[] Render(Stream reportDefinition, string format, Dictionary<string, object> datasources)
        {

            ReportViewer reportViewer = new ReportViewer();
            reportViewer.LocalReport.LoadReportDefinition(reportDefinition);
            reportViewer.LocalReport.DataSources.Clear();
            reportViewer.LocalReport.EnableExternalImages = true;
            foreach (string s in datasources.Keys)
            {
                ReportDataSource r = new ReportDataSource(s);
                r.Value = datasources[s];
                reportViewer.LocalReport.DataSources.Add(r);
            }

            reportViewer.LocalReport.Refresh();
            return reportViewer.LocalReport.Render(format);
        }
    }
}
