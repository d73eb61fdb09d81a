Option Strict On
Option Explicit On

Namespace My.Resources

	'''<summary>
	'''  A strongly-typed resource class, for looking up localized strings, etc.
	'''</summary>
	<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
	 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
	 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
	Friend Module Resources

		Private resourceMan As Global.System.Resources.ResourceManager

		Private resourceCulture As Global.System.Globalization.CultureInfo

		Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				If Object.ReferenceEquals(resourceMan, Nothing) Then
					resourceMan = New Global.System.Resources.ResourceManager("KHOfficeAddin.Resources", GetType(Resources).Assembly)
				End If
				Return resourceMan
			End Get
		End Property

		Friend Property Culture() As Global.System.Globalization.CultureInfo
			Get
				Return resourceCulture
			End Get
			Set
				resourceCulture = Value
			End Set
		End Property

		Friend ReadOnly Property Add48() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Add48", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Check48() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Check48", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Document_Property() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Document_Property", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property EvlavelCircle32() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("EvlavelCircle32", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Info48() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Info48", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Open32() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Open32", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property QuestionMark32() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("QuestionMark32", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Save40() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Save40", resourceCulture), Byte())))
			End Get
		End Property

		Friend ReadOnly Property Search32() As System.Drawing.Bitmap
			Get
				Return New System.Drawing.Bitmap(New System.IO.MemoryStream(CType(ResourceManager.GetObject("Search32", resourceCulture), Byte())))
			End Get
		End Property
	End Module
End Namespace
