// Stands in for Microsoft Excel's interop types (Microsoft.Office.Interop.Excel): the application with its open
// workbooks and the WorkbookBeforeClose event. A workbook is a real file, kept byte for byte.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
	public enum XlSaveAsAccessMode { xlNoChange = 1 }

	public enum XlSaveAction { xlDoNotSaveChanges = 2, xlSaveChanges = 1 }

	public enum XlFixedFormatType { xlTypePDF = 0 }

	public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);

	public class Application
	{
		public Application() { Workbooks = new Workbooks(this); }
		public Workbooks Workbooks { get; }
		public Workbook ActiveWorkbook => Workbooks.Items.LastOrDefault();
		// The stand-in has no window of its own.
		public int Hwnd => 0;
		public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
		internal bool HasQuit;

		public void Quit()
		{
			foreach (Workbook oWorkbook in Workbooks.Items.ToList()) oWorkbook.Close();
			HasQuit = Workbooks.Count == 0;
		}

		internal void RaiseBeforeClose(Workbook oWorkbook, ref bool bCancel) => WorkbookBeforeClose?.Invoke(oWorkbook, ref bCancel);
	}

	public class Workbooks
	{
		private readonly Application moApp;
		internal readonly List<Workbook> Items = new List<Workbook>();
		internal Workbooks(Application oApp) { moApp = oApp; }
		public int Count => Items.Count;

		public Workbook Open(string Filename)
		{
			string sPath = System.IO.Path.GetFullPath(Filename);
			Workbook oWorkbook = Items.FirstOrDefault(w => w.FullName == sPath) ?? new Workbook(moApp, sPath);
			Items.Remove(oWorkbook);
			Items.Add(oWorkbook);
			return oWorkbook;
		}
	}

	public class Workbook
	{
		internal readonly OfficeFile File;
		internal Workbook(Application oApp, string sPath) { Application = oApp; File = new OfficeFile(sPath); }
		public Application Application { get; }
		public string FullName => File.Path;
		public string Name => File.Name;
		public bool Saved { get { return File.Saved; } set { File.Saved = value; } }
		public object CustomDocumentProperties => File.Properties;
		public void Save() => File.Save();

		/// <summary>
		/// Only the file name is used here, and the bytes are rewritten unchanged, where Excel
		/// would also apply FileFormat, the passwords and the other options.
		/// </summary>
		public void SaveAs(object Filename, object FileFormat = null, object Password = null, object WriteResPassword = null, object ReadOnlyRecommended = null, object CreateBackup = null, XlSaveAsAccessMode AccessMode = XlSaveAsAccessMode.xlNoChange) => File.SaveAs(Filename);

		/// <summary>
		/// An omitted SaveChanges discards unsaved changes here without a prompt, where Excel asks
		/// the user.
		/// </summary>
		public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
		{
			if (File.Close((ref bool c) => Application.RaiseBeforeClose(this, ref c), Convert.ToInt32(SaveChanges ?? 0) == (int)XlSaveAction.xlSaveChanges))
				Application.Workbooks.Items.Remove(this);
		}

		/// <summary>
		/// Writes the workbook's raw file text as a PDF page, where Excel renders the sheets.
		/// </summary>
		public void ExportAsFixedFormat(XlFixedFormatType Type, object Filename = null) => OfficeFile.ExportPdf(Filename.ToString(), File.Content);
	}
}
