// Stands in for Microsoft Word's interop types (Microsoft.Office.Interop.Word): the application with its open
// documents, the selection and the DocumentBeforeClose event. A document is a real file; its text keeps fields
// the way Word does, as \x13 code \x14 result \x15.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
	public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdPromptToSaveChanges = -2, wdSaveChanges = -1 }

	public enum WdFieldType { wdFieldDocProperty = 85 }

	public enum WdExportFormat { wdExportFormatPDF = 17 }

	public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);

	public class Application
	{
		public Application() { Documents = new Documents(this); }
		public Documents Documents { get; }
		public Document ActiveDocument => Documents.Items.LastOrDefault();
		public Selection Selection => new Selection(ActiveDocument);
		public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
		internal bool HasQuit;

		public void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
		{
			foreach (Document oDoc in Documents.Items.ToList()) oDoc.Close(SaveChanges);
			HasQuit = Documents.Count == 0;
		}

		internal void RaiseBeforeClose(Document oDoc, ref bool bCancel) => DocumentBeforeClose?.Invoke(oDoc, ref bCancel);
	}

	public class Documents
	{
		private readonly Application moApp;
		internal readonly List<Document> Items = new List<Document>();
		internal Documents(Application oApp) { moApp = oApp; }
		public int Count => Items.Count;

		public Document Open(object FileName)
		{
			string sPath = System.IO.Path.GetFullPath(FileName.ToString());
			Document oDoc = Items.FirstOrDefault(d => d.FullName == sPath) ?? new Document(moApp, sPath);
			Items.Remove(oDoc);
			Items.Add(oDoc);
			return oDoc;
		}
	}

	public class Document
	{
		internal readonly OfficeFile File;
		internal int SelectionStart;
		internal Document(Application oApp, string sPath) { Application = oApp; File = new OfficeFile(sPath); Fields = new Fields(this); }
		public Application Application { get; }
		public string FullName => File.Path;
		public string Name => File.Name;
		public bool Saved { get { return File.Saved; } set { File.Saved = value; } }
		public object CustomDocumentProperties => File.Properties;
		public Fields Fields { get; }
		public Range Content => new Range(this, 0, File.Content.Length);
		public void Save() => File.Save();
		public void SaveAs2(object FileName) => File.SaveAs(FileName);

		public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
		{
			if (File.Close((ref bool c) => Application.RaiseBeforeClose(this, ref c), Convert.ToInt32(SaveChanges ?? WdSaveOptions.wdPromptToSaveChanges) == (int)WdSaveOptions.wdSaveChanges))
				Application.Documents.Items.Remove(this);
		}

		public void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat) => OfficeFile.ExportPdf(OutputFileName, Content.Text);

		internal void Insert(int nAt, string sText)
		{
			File.Content = File.Content.Insert(nAt, sText);
			if (SelectionStart >= nAt) SelectionStart += sText.Length;
			File.Saved = false;
		}
	}

	public class Range
	{
		private readonly Document moDoc;
		internal readonly int Start, End;
		internal Range(Document oDoc, int nStart, int nEnd) { moDoc = oDoc; Start = nStart; End = nEnd; }
		// What the reader sees: each field shows its result.
		public string Text => Regex.Replace(moDoc.File.Content.Substring(Start, End - Start), "\x13[^\x14]*\x14([^\x15]*)\x15", "$1");
	}

	public class Selection
	{
		private readonly Document moDoc;
		internal Selection(Document oDoc) { moDoc = oDoc; }
		public Range Range => new Range(moDoc, moDoc.SelectionStart, moDoc.SelectionStart);
		public void TypeText(string Text) => moDoc.Insert(moDoc.SelectionStart, Text);
	}

	public class Fields
	{
		private static readonly Regex DocProperty = new Regex("\x13 DOCPROPERTY (\\S+) \x14[^\x15]*\x15");
		private readonly Document moDoc;
		internal Fields(Document oDoc) { moDoc = oDoc; }
		/// <summary>
		/// Type and PreserveFormatting are ignored here, every field is written as DOCPROPERTY and
		/// null is returned, unlike Word, which inserts the field type asked for and returns the
		/// new Field.
		/// </summary>
		public object Add(Range Range, object Type = null, object Text = null, object PreserveFormatting = null)
		{
			moDoc.Insert(Range.Start, "\x13 DOCPROPERTY " + Text + " \x14" + Result(Text.ToString()) + "\x15");
			return null;
		}

		// Recomputes every DOCPROPERTY field from the custom properties; 0 when all were found.
		public int Update()
		{
			int nError = 0, nIndex = 0;
			string sText = DocProperty.Replace(moDoc.File.Content, m =>
			{
				nIndex++;
				string sResult = Result(m.Groups[1].Value);
				if (sResult.StartsWith("Error!") && nError == 0) nError = nIndex;
				return "\x13 DOCPROPERTY " + m.Groups[1].Value + " \x14" + sResult + "\x15";
			});
			if (sText != moDoc.File.Content) { moDoc.File.Content = sText; moDoc.File.Saved = false; }
			return nError;
		}

		private string Result(string sName)
		{
			try { return moDoc.File.Properties[sName].Value?.ToString(); }
			catch (ArgumentException) { return "Error! Unknown document property name."; }
		}
	}
}
