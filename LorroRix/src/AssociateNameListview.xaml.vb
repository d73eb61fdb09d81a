' User control wrapping a ListView of AssociateName items that highlights search matches inside
' its row templates. Each time the item container generator's status changes, it walks the visual
' tree of every generated row. It looks for Grids whose names start with "gsb" and that hold a
' highlight grid, a value TextBlock and a search TextBlock, in that order. It then rebuilds the
' highlight grid as a horizontal run of text pieces, with each match on a yellow background.
' Selection changes on the inner list are raised again as this control's own SelectionChanged
' event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing
Public Class AssociateNameListview

	Public Shadows Event SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

	Public Property ItemsSource() As List(Of AssociateName)
		Get
			' TryCast yields Nothing if lvItems was given a source that is not a List(Of
			' AssociateName).
			Return TryCast(lvItems.ItemsSource, List(Of AssociateName))
		End Get
		Set
			lvItems.ItemsSource = Value
		End Set
	End Property

	Public ReadOnly Property MyListView As ListView
		Get
			Return lvItems
		End Get
	End Property

	Public ReadOnly Property MyView As GridView
		Get
			Return gItemsView
		End Get
	End Property

	''' <summary>
	''' Declared WithEvents so the StatusChanged handler fires; it is assigned in New.
	''' </summary>
	Private WithEvents lvItemContainerGenerator As System.Windows.Controls.ItemContainerGenerator

	Private Sub DoProcessSearchBlocks()
		Dim iPtr As Integer = 0
		If lvItems Is Nothing Then Exit Sub
		If lvItems.Items Is Nothing Then Exit Sub
		Dim iItemCount As Integer = lvItems.Items.Count
		For iPtr = 0 To iItemCount - 1
			' Rows without a generated container return Nothing and are skipped.
			Dim oRowItem As ListViewItem = CType(lvItems.ItemContainerGenerator.ContainerFromIndex(iPtr), ListViewItem)
			If oRowItem IsNot Nothing Then
				ProcessSearchBlocks(oRowItem)
			End If
		Next
	End Sub

	Private Sub ProcessSearchBlocks(ByVal oD As DependencyObject)
		If oD Is Nothing Then Exit Sub

		Dim oG As System.Windows.Controls.Grid = TryCast(oD, System.Windows.Controls.Grid)
		If oG IsNot Nothing Then
			' A match needs a name starting with "gsb" and children ordered as highlight grid,
			' value block, search block; once one is handled, nothing below it is searched.
			If oG.Name.IndexOf("gsb") = 0 Then
				If oG.Children IsNot Nothing Then
					If oG.Children.Count >= 3 Then
						Dim oValueBlock As System.Windows.Controls.TextBlock = TryCast(oG.Children.Item(1), System.Windows.Controls.TextBlock)
						Dim oSearchBlock As System.Windows.Controls.TextBlock = TryCast(oG.Children.Item(2), System.Windows.Controls.TextBlock)
						Dim oHighlightGrid As System.Windows.Controls.Grid = TryCast(oG.Children.Item(0), System.Windows.Controls.Grid)
						If (oValueBlock IsNot Nothing) And (oSearchBlock IsNot Nothing) And (oHighlightGrid IsNot Nothing) Then
							SetSearchBlocks(oValueBlock, oSearchBlock, oHighlightGrid)
							Exit Sub
						End If
					End If
				End If
			End If
		End If
		' Any other element is searched by recursing into each of its visual children.
		Dim iChildCount As Integer = System.Windows.Media.VisualTreeHelper.GetChildrenCount(oD)
		Dim iPtr As Integer = 0

		For iPtr = 0 To iChildCount - 1
			ProcessSearchBlocks(System.Windows.Media.VisualTreeHelper.GetChild(oD, iPtr))
		Next
	End Sub

	Private Sub SetSearchBlocks(ByVal oValue As System.Windows.Controls.TextBlock, ByVal oSearch As System.Windows.Controls.TextBlock, ByVal oHighlightGrid As Grid)
		If oHighlightGrid Is Nothing Then Exit Sub
		' Old highlights are cleared first so repeated status changes don't stack copies, and a
		' blank search leaves the grid empty.
		Do While oHighlightGrid.Children.Count > 0
			oHighlightGrid.Children.RemoveAt(0)
		Loop
		If oValue Is Nothing Then Exit Sub
		If oSearch Is Nothing Then Exit Sub
		If oSearch.Text = "" Then Exit Sub
		Dim iPos As Integer = -1
		Dim sValue As String = oValue.Text
		Dim sSearchWord As String = oSearch.Text
		Dim oFont As New Font(oValue.FontFamily.ToString(), 9)
		Dim oSp As New System.Windows.Controls.StackPanel
		oSp.Orientation = System.Windows.Controls.Orientation.Horizontal
		oSp.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
		oHighlightGrid.Children.Add(oSp)
		iPos = sValue.IndexOf(sSearchWord, 0, StringComparison.CurrentCultureIgnoreCase)
		' For example, the value "Alpha Beta" with the search "a" gives ""+"A", then "lph"+"a",
		' then " Bet"+"a", with the yellow piece second in each pair.
		Do While iPos > -1
			Dim g As New Grid
			Dim t As System.Windows.Controls.TextBlock
			g.Visibility = Visibility.Visible
			g.Background = Windows.Media.Brushes.Transparent
			g.Margin = New System.Windows.Thickness(0.0)
			oSp.Children.Add(g)
			t = New System.Windows.Controls.TextBlock
			t.Text = sValue.Substring(0, iPos)
			g.Children.Add(t)

			g = New System.Windows.Controls.Grid
			g.Visibility = Visibility.Visible
			g.Background = Windows.Media.Brushes.Yellow
			g.Margin = New System.Windows.Thickness(0.0)
			oSp.Children.Add(g)
			t = New System.Windows.Controls.TextBlock
			t.Text = sValue.Substring(iPos, sSearchWord.Length)
			g.Children.Add(t)

			' The search goes on in the text after the match, so matches never overlap.
			sValue = sValue.Substring(iPos + sSearchWord.Length)
			iPos = sValue.IndexOf(sSearchWord, 0, StringComparison.CurrentCultureIgnoreCase)
		Loop
		oFont.Dispose() : oFont = Nothing
	End Sub

	''' <summary>
	''' This runs on every status change, including before the containers exist.
	''' </summary>
	Private Sub lvItemContainerGenerator_StatusChanged(sender As Object, e As EventArgs) Handles lvItemContainerGenerator.StatusChanged
		DoProcessSearchBlocks()
	End Sub

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
		lvItemContainerGenerator = lvItems.ItemContainerGenerator
		' Add any initialization after the InitializeComponent() call.
	End Sub

	Private Sub lvItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvItems.SelectionChanged
		RaiseEvent SelectionChanged(sender, e)
	End Sub

End Class
