// Stands in for the add-in framework ObroVik.MSO: the ribbon controls an add-in module declares (each one a
// component of the module's container, found by its Id when Office calls back), the application-event
// components that pass Office's before-close events on, their event arguments and enums.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using Word = Microsoft.Office.Interop.Word;
using Excel = Microsoft.Office.Interop.Excel;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace ObroVik.MSO
{
	/// <summary>
	/// Declares the ribbon controls and host-event components of an add-in module, each adding
	/// itself to the container passed to its constructor. A control's Execute raises its click or
	/// action event; only a command that repurposes a built-in control returns the cancel flag its
	/// handlers set, while the other controls return false. Each application-event component, once
	/// Connect is given a host of its own kind, forwards that host's before-close event. It passes
	/// the incoming cancel flag to its handlers and copies their answer back to the host.
	/// </summary>
	[Flags] public enum ADXOfficeHostApp { ohaExcel = 1, ohaWord = 2, ohaPowerPoint = 8 }

	[Flags] public enum ADXRibbons { msrWordDocument = 1, msrExcelWorkbook = 2, msrPowerPointPresentation = 4 }

	public enum ADXRibbonXControlSize { Regular = 0, Large = 1 }

	public interface IRibbonControl { string Id { get; } }

	public class ADXCancelEventArgs : EventArgs { public bool Cancel { get; set; } }

	public class ADXHostBeforeActionEventArgs : ADXCancelEventArgs
	{
		internal ADXHostBeforeActionEventArgs(object oHostObject) { HostObject = oHostObject; }
		public object HostObject { get; }
	}

	public class ADXPowerPointPresentationBeforeCloseEventArgs : ADXCancelEventArgs
	{
		internal ADXPowerPointPresentationBeforeCloseEventArgs(object oPresentation) { Presentation = oPresentation; }
		public object Presentation { get; }
	}

	public delegate void ADXRibbonOnAction_EventHandler(object sender, IRibbonControl control, bool pressed);
	public delegate void ADXRibbonCommandOnAction_EventHandler(object sender, IRibbonControl control, bool pressed, ADXCancelEventArgs e);
	public delegate void ADXBackstageOnAction_EventHandler(object sender, IRibbonControl control);
	public delegate void ADXHostBeforeAction_EventHandler(object sender, ADXHostBeforeActionEventArgs e);
	public delegate void ADXPowerPointPresentationBeforeClose_EventHandler(object sender, ADXPowerPointPresentationBeforeCloseEventArgs e);

	public abstract class ADXRibbonComponent : Component, IRibbonControl
	{
		protected ADXRibbonComponent(IContainer container) { container.Add(this); }
		public string Id { get; set; }
		public string Caption { get; set; }
		public ADXRibbons Ribbons { get; set; }
		public Image Glyph { get; set; }
		public Color ImageTransparentColor { get; set; }
		public List<ADXRibbonComponent> Controls { get; } = new List<ADXRibbonComponent>();
		// Office calls back with the control's id; a repurposed command answers whether the built-in action is cancelled.
		internal virtual bool Execute() => false;
	}

	public class ADXRibbonTab : ADXRibbonComponent
	{
		public ADXRibbonTab(IContainer container) : base(container) { }
		public string IdMso { get; set; }
	}

	public class ADXRibbonGroup : ADXRibbonComponent
	{
		public ADXRibbonGroup(IContainer container) : base(container) { }
		public string InsertAfterIdMso { get; set; }
	}

	public class ADXRibbonMenu : ADXRibbonComponent
	{
		public ADXRibbonMenu(IContainer container) : base(container) { }
		public string Title { get; set; }
	}

	public class ADXRibbonSplitButton : ADXRibbonComponent
	{
		public ADXRibbonSplitButton(IContainer container) : base(container) { }
	}

	public class ADXBackstageView : ADXRibbonComponent
	{
		public ADXBackstageView(IContainer container) : base(container) { }
	}

	public class ADXRibbonButton : ADXRibbonComponent
	{
		public ADXRibbonButton(IContainer container) : base(container) { }
		public ADXRibbonXControlSize Size { get; set; }
		public event ADXRibbonOnAction_EventHandler OnClick;
		internal override bool Execute() { OnClick?.Invoke(this, this, false); return false; }
	}

	public class ADXBackstageFastCommandButton : ADXRibbonComponent
	{
		public ADXBackstageFastCommandButton(IContainer container) : base(container) { }
		public bool IsDefinitive { get; set; }
		public event ADXBackstageOnAction_EventHandler OnClick;
		internal override bool Execute() { OnClick?.Invoke(this, this); return false; }
	}

	// Repurposes a built-in command (IdMso); Office calls it back under that IdMso.
	public class ADXRibbonCommand : ADXRibbonComponent
	{
		public ADXRibbonCommand(IContainer container) : base(container) { }
		public string IdMso { get; set; }
		public event ADXRibbonCommandOnAction_EventHandler OnAction;

		internal override bool Execute()
		{
			var e = new ADXCancelEventArgs();
			OnAction?.Invoke(this, this, false, e);
			return e.Cancel;
		}
	}

	public class ADXWordAppEvents : Component
	{
		public ADXWordAppEvents(IContainer container) { container.Add(this); }
		public event ADXHostBeforeAction_EventHandler DocumentBeforeClose;

		internal void Connect(object oApp)
		{
			if (oApp is Word.Application oWord)
				oWord.DocumentBeforeClose += (Word.Document Doc, ref bool Cancel) =>
				{
					var e = new ADXHostBeforeActionEventArgs(Doc) { Cancel = Cancel };
					DocumentBeforeClose?.Invoke(this, e);
					Cancel = e.Cancel;
				};
		}
	}

	public class ADXExcelAppEvents : Component
	{
		public ADXExcelAppEvents(IContainer container) { container.Add(this); }
		public event ADXHostBeforeAction_EventHandler WorkbookBeforeClose;

		internal void Connect(object oApp)
		{
			if (oApp is Excel.Application oExcel)
				oExcel.WorkbookBeforeClose += (Excel.Workbook Wb, ref bool Cancel) =>
				{
					var e = new ADXHostBeforeActionEventArgs(Wb) { Cancel = Cancel };
					WorkbookBeforeClose?.Invoke(this, e);
					Cancel = e.Cancel;
				};
		}
	}

	public class ADXPowerPointAppEvents : Component
	{
		public ADXPowerPointAppEvents(IContainer container) { container.Add(this); }
		public event ADXPowerPointPresentationBeforeClose_EventHandler PresentationBeforeClose;

		internal void Connect(object oApp)
		{
			if (oApp is PowerPoint.Application oPowerPoint)
				oPowerPoint.PresentationBeforeClose += (PowerPoint.Presentation Pres, ref bool Cancel) =>
				{
					var e = new ADXPowerPointPresentationBeforeCloseEventArgs(Pres) { Cancel = Cancel };
					PresentationBeforeClose?.Invoke(this, e);
					Cancel = e.Cancel;
				};
		}
	}
}
