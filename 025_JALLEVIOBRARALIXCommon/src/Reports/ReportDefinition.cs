using System.Collections.Generic;
using System.IO;
using Microsoft.Reporting.WinForms;

namespace JALLEVIO.BRARALIX.Common.Reports
{
	/// <summary>
	/// Describes a local report: its definition source, data sources, parameters and display name.
	/// </summary>
	public class ReportDefinition
	{
		public ReportDefinition(bool embededResource, bool enableExternalImages, string path)
		{
			this.embededResource = embededResource;
			this.path = path;
			this.enableExternalImages = enableExternalImages;
		}

		/// <summary>
		/// A stream-based definition sets the path to empty and loads the layout from the stream.
		/// </summary>
		public ReportDefinition(bool enableExternalImages, Stream stream)
		{
			this.embededResource = false;
			this.path = string.Empty;
			this.enableExternalImages = enableExternalImages;
			this.stream = stream;
		}

		private string displayName;
		private bool embededResource;
		private string path;
		private bool enableExternalImages;

		private Stream stream;

		public string DisplayName
		{
			get
			{
				return displayName;
			}
			set
			{
				displayName = value;
			}
		}

		private IList<ReportDataSource> dataSources = new List<ReportDataSource>();

		public IList<ReportDataSource> DataSources
		{
			get
			{
				return dataSources;
			}
			set
			{
				dataSources = value;
			}
		}

		public void AddDataSource(string name, object data)
		{
			dataSources.Add(
				new ReportDataSource(name, data));
		}

		private IList<ReportParameter> parameters =
			new List<ReportParameter>();

		public IList<ReportParameter> Parameters
		{
			get
			{
				return parameters;
			}
			set
			{
				parameters = value;
			}
		}

		public string Path
		{
			get
			{
				return path;
			}
		}

		public void AddParameter(string name, string value)
		{
			parameters.Add(
				new ReportParameter(name, value));
		}

		public void ToViewer(ReportViewer viewer)
		{
			ToLocalReport(viewer.LocalReport);
		}

		public LocalReport ToLocalReport()
		{
			LocalReport report = new LocalReport();
			ToLocalReport(report);
			return report;
		}

		public void ToLocalReportObj(object reportObject)
		{
			ToLocalReport((LocalReport)reportObject);
		}

		/// <summary>
		/// The settings are applied to a LocalReport in order: definition source, execution
		/// evidence, data sources, parameters and display name.
		/// </summary>
		public void ToLocalReport(LocalReport report)
		{
			report.EnableExternalImages =
				enableExternalImages;
			if (embededResource)
			{
				report.ReportEmbeddedResource = path;
			}
			else
			{
				report.ReportPath = path;
			}

			if (stream != null)
			{
				// The stream is loaded after the path is set, so its definition is the one the
				// report uses.
				report.LoadReportDefinition(stream);
			}

			// The report runs in the current app domain with the entry assembly's evidence.
			report.ExecuteReportInCurrentAppDomain(
				System.Reflection.Assembly.GetEntryAssembly().Evidence);

			foreach (ReportDataSource ds in dataSources)
			{
				// Data sources are appended, so applying the same definition twice to one report
				// adds them twice.
				report.DataSources.Add(ds);
			}

			// Parameters are set after the definition is loaded, because LocalReport checks them
			// against the definition.
			report.SetParameters(parameters);

			report.DisplayName = displayName;
		}
	}
}
