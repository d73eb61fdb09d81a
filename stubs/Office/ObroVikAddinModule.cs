// Stands in for the add-in framework ObroVik.MSO's ADXAddinModule: the component Office loads as a COM add-in.
// ADXRegister/ADXUnregister write and remove the Office add-in keys (HKCU\Software\Microsoft\Office\APP\Addins\
// PROGID, LoadBehavior 3) for each supported application; Office connects a loaded module to itself
// (OnConnection), calls its ribbon controls back by id (OnRibbonAction) and shuts it down (OnBeginShutdown).
using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Word = Microsoft.Office.Interop.Word;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace ObroVik.MSO
{
	public class ADXAddinModule : Component
	{
		private static ADXAddinModule moCurrentInstance;

		public ADXAddinModule() { moCurrentInstance = this; }

		public static ADXAddinModule CurrentInstance => moCurrentInstance;
		public object HostApplication { get; private set; }
		public string AddinName { get; set; }
		public ADXOfficeHostApp SupportedApps { get; set; }
		public event EventHandler AddinStartupComplete;
		public event EventHandler AddinBeginShutdown;

		public virtual IContainer GetContainer() => null;
		public virtual void UninstallControls() { }

		public void OnConnection(object Application)
		{
			HostApplication = Application;
			foreach (Component oComponent in GetContainer().Components)
			{
				(oComponent as ADXWordAppEvents)?.Connect(Application);
				(oComponent as ADXExcelAppEvents)?.Connect(Application);
				(oComponent as ADXPowerPointAppEvents)?.Connect(Application);
			}
			AddinStartupComplete?.Invoke(this, EventArgs.Empty);
		}

		public void OnBeginShutdown()
		{
			AddinBeginShutdown?.Invoke(this, EventArgs.Empty);
			Dispose();
		}

		// Runs the control of the host's ribbon with this id (or, for a repurposed command, this IdMso); true when
		// the built-in action is cancelled, null when this module has no such control.
		public bool? OnRibbonAction(string Id)
		{
			ADXRibbons nRibbon = HostApplication is Word.Application ? ADXRibbons.msrWordDocument : HostApplication is Excel.Application ? ADXRibbons.msrExcelWorkbook : ADXRibbons.msrPowerPointPresentation;
			ADXRibbonComponent oControl = GetContainer().Components.OfType<ADXRibbonComponent>().FirstOrDefault(c => (c.Ribbons & nRibbon) != 0 && (c.Id == Id || (c as ADXRibbonCommand)?.IdMso == Id));
			return oControl?.Execute();
		}

		public static void ADXRegister(Type t)
		{
			ADXAddinModule oModule = Create(t);
			try
			{
				foreach (string sKey in AddinKeys(t, oModule.SupportedApps))
					using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(sKey))
					{
						oKey.SetValue("FriendlyName", oModule.AddinName ?? t.Name);
						oKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
					}
			}
			finally { oModule.Dispose(); }
		}

		public static void ADXUnregister(Type t)
		{
			ADXAddinModule oModule = Create(t);
			try
			{
				oModule.UninstallControls();
				foreach (string sKey in AddinKeys(t, oModule.SupportedApps)) Registry.CurrentUser.DeleteSubKeyTree(sKey, false);
			}
			finally { oModule.Dispose(); }
		}

		private static ADXAddinModule Create(Type t)
		{
			ADXAddinModule oCurrent = moCurrentInstance;
			var oModule = (ADXAddinModule)Activator.CreateInstance(t);
			moCurrentInstance = oCurrent;
			return oModule;
		}

		private static string[] AddinKeys(Type t, ADXOfficeHostApp nApps)
		{
			string sProgId = t.GetCustomAttribute<ProgIdAttribute>()?.Value ?? t.FullName;
			return new[] { ADXOfficeHostApp.ohaWord, ADXOfficeHostApp.ohaExcel, ADXOfficeHostApp.ohaPowerPoint }
				.Where(a => (nApps & a) != 0)
				.Select(a => @"Software\Microsoft\Office\" + a.ToString().Substring(3) + @"\Addins\" + sProgId).ToArray();
		}
	}
}
