// Stands in for Microsoft PowerPoint's interop types (Microsoft.Office.Interop.PowerPoint): the application with
// its open presentations and the PresentationBeforeClose event. A presentation is a real file, kept byte for byte.
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
	public enum PpSaveAsFileType { ppSaveAsDefault = 11 }

	public enum PpFixedFormatType { ppFixedFormatTypePDF = 2 }

	public delegate void EApplication_PresentationBeforeCloseEventHandler(Presentation Pres, ref bool Cancel);

	public class Application
	{
		public Application() { Presentations = new Presentations(this); }
		public Presentations Presentations { get; }
		public Presentation ActivePresentation => Presentations.Items.LastOrDefault();
		public event EApplication_PresentationBeforeCloseEventHandler PresentationBeforeClose;
		internal bool HasQuit;

		public void Quit()
		{
			foreach (Presentation oPresentation in Presentations.Items.ToList()) oPresentation.Close();
			HasQuit = Presentations.Count == 0;
		}

		internal void RaiseBeforeClose(Presentation oPresentation, ref bool bCancel) => PresentationBeforeClose?.Invoke(oPresentation, ref bCancel);
	}

	public class Presentations
	{
		private readonly Application moApp;
		internal readonly List<Presentation> Items = new List<Presentation>();
		internal Presentations(Application oApp) { moApp = oApp; }
		public int Count => Items.Count;
		public Presentation this[object Index] => Items[(int)Index - 1];

		/// <summary>
		/// ReadOnly, Untitled and WithWindow are ignored in this stub, unlike PowerPoint, which
		/// opens the file read-only, untitled or without a window when asked.
		/// </summary>
		public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
		{
			string sPath = System.IO.Path.GetFullPath(FileName);
			Presentation oPresentation = Items.FirstOrDefault(p => p.FullName == sPath) ?? new Presentation(moApp, sPath);
			Items.Remove(oPresentation);
			Items.Add(oPresentation);
			return oPresentation;
		}
	}

	public class Presentation
	{
		internal readonly OfficeFile File;
		internal Presentation(Application oApp, string sPath) { Application = oApp; File = new OfficeFile(sPath); }
		public Application Application { get; }
		public string FullName => File.Path;
		public string Name => File.Name;
		public MsoTriState Saved { get { return File.Saved ? MsoTriState.msoTrue : MsoTriState.msoFalse; } set { File.Saved = value != MsoTriState.msoFalse; } }
		public object CustomDocumentProperties => File.Properties;
		public void Save() => File.Save();
		/// <summary>
		/// FileFormat and EmbedTrueTypeFonts are ignored in this stub, unlike PowerPoint, which
		/// saves in the format it is given.
		/// </summary>
		public void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsDefault, MsoTriState EmbedTrueTypeFonts = MsoTriState.msoTriStateMixed) => File.SaveAs(FileName);

		public void Close()
		{
			if (File.Close((ref bool c) => Application.RaiseBeforeClose(this, ref c), false))
				Application.Presentations.Items.Remove(this);
		}

		public void ExportAsFixedFormat(string Path, PpFixedFormatType FixedFormatType) => OfficeFile.ExportPdf(Path, File.Content);
	}
}
