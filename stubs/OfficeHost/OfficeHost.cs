// Plays Office's part for a COM add-in (there is no Office here): starts a stand-in Word, Excel or PowerPoint on a
// file, loads the add-ins registered for it as Office does (HKCU\Software\Microsoft\Office\APP\Addins, then the
// COM class of each ProgId), fires ribbon controls or a close the way Office does, and, when told, answers the
// dialogs they open through the dialogs' own controls. `register`/`unregister` do the installer's (regasm's) part.
//   mono OfficeHost.exe register|unregister ADDIN.dll
//   mono OfficeHost.exe word|excel|powerpoint FILE STEP...   STEP: a control's Id or field name; close; type:TEXT
//   (the user types TEXT into the document); call:METHOD (a macro calls the add-in's public METHOD); answer:TEXT
//   (the next dialog: press the button captioned TEXT, else type TEXT and press its accept button)
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Win32;
using ObroVik.MSO;
using Word = Microsoft.Office.Interop.Word;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

public class OfficeHost
{
	public readonly object Application;
	public readonly object Document;
	public readonly List<ADXAddinModule> Addins = new List<ADXAddinModule>();
	private readonly Queue<string> moAnswers = new Queue<string>();
	private readonly Timer moAnswerTimer = new Timer { Interval = 100 };

	public OfficeHost(string sApp, string sFile)
	{
		if (!File.Exists(sFile)) File.WriteAllText(sFile, "");
		switch (sApp.ToLowerInvariant())
		{
			case "word": var oWord = new Word.Application(); Application = oWord; Document = oWord.Documents.Open(sFile); sApp = "Word"; break;
			case "excel": var oExcel = new Excel.Application(); Application = oExcel; Document = oExcel.Workbooks.Open(sFile); sApp = "Excel"; break;
			case "powerpoint": var oPowerPoint = new PowerPoint.Application(); Application = oPowerPoint; Document = oPowerPoint.Presentations.Open(sFile); sApp = "PowerPoint"; break;
			default: throw new ArgumentException("word, excel or powerpoint: " + sApp);
		}
		moAnswerTimer.Tick += (s, e) => AnswerDialog();
		moAnswerTimer.Start();
		// Only HKCU is read here, unlike Office, which also loads the add-ins registered under
		// HKLM.
		using (RegistryKey oAddins = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Office\" + sApp + @"\Addins"))
			foreach (string sProgId in oAddins?.GetSubKeyNames() ?? new string[0])
			{
				using (RegistryKey oAddin = oAddins.OpenSubKey(sProgId))
					if ((Convert.ToInt32(oAddin.GetValue("LoadBehavior", 0)) & 1) == 0) continue;
				string sClsid;
				// The COM class is looked up under HKCU\Software\Classes only, while COM reads
				// HKCR, which also holds the classes registered under HKLM.
				using (RegistryKey oClass = Registry.CurrentUser.OpenSubKey(@"Software\Classes\" + sProgId + @"\CLSID")) sClsid = (string)oClass.GetValue("");
				using (RegistryKey oServer = Registry.CurrentUser.OpenSubKey(@"Software\Classes\CLSID\" + sClsid + @"\InprocServer32"))
				{
					// The assembly is loaded straight from its CodeBase and the class is created
					// by name, without going through COM and the server that InprocServer32 names.
					var oModule = (ADXAddinModule)Assembly.LoadFrom(new Uri((string)oServer.GetValue("CodeBase")).LocalPath).CreateInstance((string)oServer.GetValue("Class"));
					oModule.OnConnection(Application);
					Addins.Add(oModule);
				}
			}
	}

	public void Answer(string sAnswer) => moAnswers.Enqueue(sAnswer);

	public void Fire(string sStep)
	{
		if (sStep.StartsWith("answer:")) { Answer(sStep.Substring(7)); return; }
		if (sStep.StartsWith("type:"))
		{
			if (Document is Word.Document oDoc) ((Word.Application)Application).Selection.TypeText(sStep.Substring(5));
			else { FileOf(Document).Content += sStep.Substring(5); FileOf(Document).Saved = false; }
			return;
		}
		// As a macro reaches an add-in through COMAddIns(ProgId).Object: a public method of the module.
		if (sStep.StartsWith("call:"))
		{
			foreach (ADXAddinModule oModule in Addins) oModule.GetType().GetMethod(sStep.Substring(5), Type.EmptyTypes)?.Invoke(oModule, null);
			return;
		}
		if (sStep == "close")
		{
			(Document as Word.Document)?.Close();
			(Document as Excel.Workbook)?.Close();
			(Document as PowerPoint.Presentation)?.Close();
			return;
		}
		bool bCancel = false, bFound = false;
		foreach (ADXAddinModule oModule in Addins)
		{
			string sId = sStep;
			object oField = (object)oModule.GetType().GetProperty(sStep, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)?.GetValue(oModule)
				?? oModule.GetType().GetField(sStep, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)?.GetValue(oModule);
			if (oField is ADXRibbonComponent oNamed) sId = (oNamed as ADXRibbonCommand)?.IdMso ?? oNamed.Id;
			bool? bModuleCancel = oModule.OnRibbonAction(sId);
			if (bModuleCancel == null) continue;
			bFound = true;
			bCancel |= bModuleCancel.Value;
		}
		if (!bFound && sStep != "FileSave") throw new ArgumentException("No add-in has a control " + sStep);
		if (!bCancel && sStep == "FileSave") FileOf(ActiveDocument)?.Save();
	}

	// Lets Office's own timers and deferred work run, as its message loop would.
	public void Pump(int nMilliseconds)
	{
		DateTime dEnd = DateTime.Now.AddMilliseconds(nMilliseconds);
		while (DateTime.Now < dEnd) { System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(20); }
	}

	public string Describe()
	{
		OfficeFile oFile = FileOf(Document);
		var oText = new StringBuilder();
		oText.AppendLine((oFile.Closed ? "closed: " : "path: ") + oFile.Path).AppendLine("saved: " + oFile.Saved);
		foreach (DocumentProperty oProperty in oFile.Properties) oText.AppendLine("property " + oProperty.Name + "=" + oProperty.Value);
		if (Document is Word.Document oDoc && !oFile.Closed) oText.AppendLine("text: " + oDoc.Content.Text);
		if ((Application as Word.Application)?.HasQuit == true || (Application as Excel.Application)?.HasQuit == true || (Application as PowerPoint.Application)?.HasQuit == true) oText.AppendLine("quit");
		return oText.ToString();
	}

	public void Shutdown()
	{
		moAnswerTimer.Stop();
		// Only OnBeginShutdown is called here, while Office follows it with OnDisconnection for
		// each add-in.
		foreach (ADXAddinModule oModule in Addins) oModule.OnBeginShutdown();
		Addins.Clear();
	}

	private object ActiveDocument => (Application as Word.Application)?.ActiveDocument ?? (Application as Excel.Application)?.ActiveWorkbook ?? (object)(Application as PowerPoint.Application)?.ActivePresentation;

	private static OfficeFile FileOf(object oDocument) => (oDocument as Word.Document)?.File ?? (oDocument as Excel.Workbook)?.File ?? (oDocument as PowerPoint.Presentation)?.File;

	private void AnswerDialog()
	{
		Form oDialog = System.Windows.Forms.Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
		if (oDialog == null || moAnswers.Count == 0) return;
		string sAnswer = moAnswers.Dequeue();
		List<Control> oControls = AllControls(oDialog).ToList();
		// Mono's message box draws its text itself; the labels of other dialogs hold theirs.
		string sText = oDialog.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(oDialog) as string
			?? string.Join(" | ", oControls.OfType<Label>().Select(l => l.Text));
		Console.WriteLine("dialog: " + oDialog.Text + ": " + sText.Replace("\r", "").Replace("\n", " | ") + " -> " + sAnswer);
		Button oButton = oControls.OfType<Button>().FirstOrDefault(b => string.Equals(b.Text.Replace("&", ""), sAnswer, StringComparison.OrdinalIgnoreCase));
		if (oButton == null)
		{
			oControls.OfType<TextBox>().First().Text = sAnswer;
			oButton = (Button)oDialog.AcceptButton;
		}
		oButton.PerformClick();
	}

	private static IEnumerable<Control> AllControls(Control oParent) => oParent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(AllControls(c)));

	public static void Register(string sAssembly, bool bRegister)
	{
		Assembly oAssembly = Assembly.LoadFrom(Path.GetFullPath(sAssembly));
		foreach (Type t in oAssembly.GetExportedTypes().Where(t => t.IsClass && t.IsDefined(typeof(GuidAttribute))))
		{
			string sProgId = t.GetCustomAttribute<ProgIdAttribute>()?.Value ?? t.FullName;
			string sClsid = "{" + t.GetCustomAttribute<GuidAttribute>().Value + "}";
			if (bRegister)
			{
				// Keys go under HKCU\Software\Classes, unlike regasm, which registers in HKCR for
				// the whole machine and also writes the server's default value, ThreadingModel and
				// RuntimeVersion.
				using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(@"Software\Classes\" + sProgId + @"\CLSID")) oKey.SetValue("", sClsid);
				using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(@"Software\Classes\CLSID\" + sClsid + @"\InprocServer32"))
				{
					oKey.SetValue("Class", t.FullName);
					oKey.SetValue("Assembly", oAssembly.FullName);
					// CodeBase is written on every registration, where regasm writes it only when
					// given /codebase.
					oKey.SetValue("CodeBase", new Uri(oAssembly.Location).AbsoluteUri);
				}
			}
			Type oAttribute = bRegister ? typeof(ComRegisterFunctionAttribute) : typeof(ComUnregisterFunctionAttribute);
			t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy).FirstOrDefault(m => m.IsDefined(oAttribute))?.Invoke(null, new object[] { t });
			if (!bRegister)
			{
				Registry.CurrentUser.DeleteSubKeyTree(@"Software\Classes\" + sProgId, false);
				Registry.CurrentUser.DeleteSubKeyTree(@"Software\Classes\CLSID\" + sClsid, false);
			}
		}
	}

	// Office is no managed program: the add-ins run in an application domain of their own, with no entry assembly.
	[STAThread]
	public static int Main(string[] args)
	{
		AppDomain oOffice = AppDomain.CreateDomain("Office", null, AppDomain.CurrentDomain.SetupInformation);
		oOffice.SetData("args", args);
		oOffice.DoCallBack(Run);
		return (int)oOffice.GetData("result");
	}

	private static void Run()
	{
		int nResult;
		try { nResult = Run((string[])AppDomain.CurrentDomain.GetData("args")); }
		catch (Exception ex) { Console.Error.WriteLine(ex); nResult = 1; }
		AppDomain.CurrentDomain.SetData("result", nResult);
	}

	private static int Run(string[] args)
	{
		if (args.Length == 2 && (args[0] == "register" || args[0] == "unregister"))
		{
			Register(args[1], args[0] == "register");
			Console.WriteLine(args[0] + "ed " + args[1]);
			return 0;
		}
		if (args.Length < 2)
		{
			Console.Error.WriteLine("usage: OfficeHost register|unregister ADDIN.dll | OfficeHost word|excel|powerpoint FILE [CONTROL|close|answer:TEXT]...");
			return 2;
		}
		var oHost = new OfficeHost(args[0], args[1]);
		Console.WriteLine("loaded: " + string.Join(", ", oHost.Addins.Select(m => m.AddinName)));
		Console.Write(oHost.Describe());
		foreach (string sStep in args.Skip(2))
		{
			oHost.Fire(sStep);
			if (sStep.StartsWith("answer:")) continue;
			oHost.Pump(700);
			Console.WriteLine("after " + sStep + ":");
			Console.Write(oHost.Describe());
		}
		oHost.Shutdown();
		return 0;
	}
}
