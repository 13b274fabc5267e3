// Stand-in for Microsoft.Reporting.WinForms (ReportViewer), a report renderer that can't be had here.
// It holds only the members JALLEVIO.BRARALIX.Common.Reports.ReportDefinition calls: it loads the
// RDLC definition (embedded resource of the caller, file or stream), keeps the data sources and
// checks the parameters against the definition. It renders nothing.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Policy;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Microsoft.Reporting.WinForms
{
    public sealed class ReportDataSource
    {
        public ReportDataSource(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; set; }
        public object Value { get; set; }
    }

    public sealed class ReportParameter
    {
        public ReportParameter(string name, string value)
        {
            Name = name;
            Values = new List<string> { value };
        }

        public string Name { get; set; }
        public IList<string> Values { get; }
    }

    public sealed class ReportDataSourceCollection : Collection<ReportDataSource>
    {
    }

    public sealed class LocalReport
    {
        private XDocument definition;
        private string embeddedResource;
        private string path;

        public bool EnableExternalImages { get; set; }
        public string DisplayName { get; set; }
        public ReportDataSourceCollection DataSources { get; } = new ReportDataSourceCollection();

        /// <summary>The name of an RDLC resource of the assembly that sets it.</summary>
        public string ReportEmbeddedResource
        {
            get { return embeddedResource; }
            set
            {
                embeddedResource = value;
                definition = null;
                if (!string.IsNullOrEmpty(value))
                {
                    Stream s = Assembly.GetCallingAssembly().GetManifestResourceStream(value);
                    if (s == null)
                        throw new InvalidOperationException("The report definition '" + value + "' is not an embedded resource.");
                    LoadReportDefinition(s);
                }
            }
        }

        public string ReportPath
        {
            get { return path; }
            set
            {
                path = value;
                definition = string.IsNullOrEmpty(value) ? null : XDocument.Load(value);
            }
        }

        public void LoadReportDefinition(Stream stream)
        {
            using (stream)
                definition = XDocument.Load(stream);
        }

        /// <summary>
        /// Empty in this stub, so the evidence is ignored, whereas ReportViewer makes the report's
        /// expressions run in the caller's application domain with that evidence.
        /// </summary>
        public void ExecuteReportInCurrentAppDomain(Evidence reportEvidence)
        {
        }

        /// <summary>Names of the report parameters the definition declares.</summary>
        private IList<string> GetParameterNames()
        {
            if (definition == null)
                throw new InvalidOperationException("The report definition has not been specified.");
            return definition.Descendants().Where(e => e.Name.LocalName == "ReportParameter")
                .Select(e => (string)e.Attribute("Name")).ToList();
        }

        public void SetParameters(IEnumerable<ReportParameter> parameters)
        {
            IList<string> declared = GetParameterNames();
            foreach (ReportParameter p in parameters)
            {
                if (!declared.Contains(p.Name))
                    throw new ArgumentException("An attempt was made to set a report parameter '" + p.Name + "' that is not defined in this report.");
            }
        }
    }

    /// <summary>
    /// In this stub the control only holds a LocalReport and draws nothing, unlike ReportViewer,
    /// which renders the report inside the control.
    /// </summary>
    public class ReportViewer : Control
    {
        public LocalReport LocalReport { get; } = new LocalReport();
    }
}
