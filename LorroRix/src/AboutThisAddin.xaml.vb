' Declares a private Boolean field in the dialog's partial class.
Imports System.Windows
Imports System.Windows.Interop

Partial Public Class AboutThisAddin

    Dim mnLastHeaderLeftButtonUp As Boolean


End Class
