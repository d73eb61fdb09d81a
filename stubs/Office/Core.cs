// Stands in for Office's shared interop types (Microsoft.Office.Core, office.dll): the tri-state enum and the
// custom document properties kept with each document, and (internal) the document file that Word, Excel and
// PowerPoint stand-ins open, save, close and export. A document's custom properties live beside it in FILE.props.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Microsoft.Office.Core
{
	public enum MsoTriState { msoTrue = -1, msoFalse = 0, msoTriStateMixed = -2 }

	public enum MsoDocProperties { msoPropertyTypeString = 4 }

	public class DocumentProperty
	{
		private readonly OfficeFile moFile;
		private object moValue;
		internal DocumentProperty(OfficeFile oFile, string sName, object oValue) { moFile = oFile; Name = sName; moValue = oValue; }
		public string Name { get; }
		public object Value
		{
			get { return moValue; }
			set { moValue = value; moFile.Saved = false; }
		}
	}

	public class DocumentProperties : IEnumerable
	{
		private readonly OfficeFile moFile;
		private readonly List<DocumentProperty> moItems = new List<DocumentProperty>();

		internal DocumentProperties(OfficeFile oFile, IEnumerable<string> oLines)
		{
			moFile = oFile;
			foreach (string sLine in oLines.Where(s => s.Contains("=")))
				moItems.Add(new DocumentProperty(oFile, sLine.Substring(0, sLine.IndexOf('=')), sLine.Substring(sLine.IndexOf('=') + 1)));
		}

		public int Count => moItems.Count;

		// Like Office: an unknown name throws.
		public DocumentProperty this[object Index] => moItems.FirstOrDefault(p => string.Equals(p.Name, Index?.ToString(), StringComparison.OrdinalIgnoreCase))
			?? throw new ArgumentException("Invalid property name: " + Index);

		public DocumentProperty Add(string Name, bool LinkToContent, object Type = null, object Value = null, object LinkSource = null)
		{
			if (moItems.Any(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)))
				throw new ArgumentException("A property named " + Name + " already exists");
			var oProperty = new DocumentProperty(moFile, Name, Value);
			moItems.Add(oProperty);
			moFile.Saved = false;
			return oProperty;
		}

		public IEnumerator GetEnumerator() => moItems.GetEnumerator();

		internal IEnumerable<string> Lines() => moItems.Select(p => p.Name + "=" + p.Value);
	}

	// One open document: its file (bytes kept exactly, as Latin-1 text), its properties and its saved state.
	internal sealed class OfficeFile
	{
		internal delegate void BeforeClose(ref bool Cancel);
		private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
		private bool mbInClose;

		internal string Path;
		internal string Content;
		internal bool Saved = true;
		internal bool Closed;
		internal readonly DocumentProperties Properties;

		internal OfficeFile(string sPath)
		{
			Path = System.IO.Path.GetFullPath(sPath);
			Content = File.ReadAllText(Path, Latin1);
			Properties = new DocumentProperties(this, File.Exists(PropsPath) ? File.ReadAllLines(PropsPath) : new string[0]);
		}

		private string PropsPath => Path + ".props";
		internal string Name => System.IO.Path.GetFileName(Path);

		internal void Save()
		{
			File.WriteAllText(Path, Content, Latin1);
			if (Properties.Count == 0) File.Delete(PropsPath);
			else File.WriteAllLines(PropsPath, Properties.Lines());
			Saved = true;
		}

		internal void SaveAs(object oFileName)
		{
			Path = System.IO.Path.GetFullPath(oFileName.ToString());
			Save();
		}

		// The host's before-close event comes first (not again for a Close called from inside it); a cancel keeps
		// the document open. Unsaved changes are written only when the caller asks for it.
		internal bool Close(BeforeClose oRaise, bool bSaveChanges)
		{
			if (Closed) return false;
			if (!mbInClose)
			{
				bool bCancel = false;
				mbInClose = true;
				try { oRaise(ref bCancel); } finally { mbInClose = false; }
				if (bCancel || Closed) return false;
			}
			if (bSaveChanges && !Saved) Save();
			Closed = true;
			return true;
		}

		// The fixed-format export: a one-page PDF of the document's text.
		internal static void ExportPdf(string sPath, string sText)
		{
			var oPage = new StringBuilder("BT /F1 11 Tf 14 TL 50 800 Td");
			foreach (string sLine in sText.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n'))
				oPage.Append(" (").Append(new string(sLine.Where(c => c >= ' ' && c <= '~').ToArray()).Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") '");
			oPage.Append(" ET");
			string[] oObjects = {
				"<< /Type /Catalog /Pages 2 0 R >>",
				"<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
				"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
				"<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
				"<< /Length " + oPage.Length + " >>\nstream\n" + oPage + "\nendstream" };
			var oPdf = new StringBuilder("%PDF-1.4\n");
			var oOffsets = new List<int>();
			for (int i = 0; i < oObjects.Length; i++)
			{
				oOffsets.Add(oPdf.Length);
				oPdf.Append(i + 1).Append(" 0 obj\n").Append(oObjects[i]).Append("\nendobj\n");
			}
			int nXref = oPdf.Length;
			oPdf.Append("xref\n0 ").Append(oObjects.Length + 1).Append("\n0000000000 65535 f \n");
			foreach (int n in oOffsets) oPdf.Append(n.ToString("D10")).Append(" 00000 n \n");
			oPdf.Append("trailer\n<< /Size ").Append(oObjects.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(nXref).Append("\n%%EOF\n");
			File.WriteAllText(sPath, oPdf.ToString(), Latin1);
		}
	}
}
