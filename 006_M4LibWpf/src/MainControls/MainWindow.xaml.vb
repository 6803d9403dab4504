' Hosts one component at a time in ControlPanel and merges that component's menu entries into
' DefaultMenu. ShowComponent first clears the previous component. It then copies the control's
' size limits and the component's sizing and resize options onto the window. Next it merges the
' menu paths and watches the component's menu collection, so later adds and removes update the
' menu. mergedItems and mergedSeparators record what was inserted for each MenuData, so that
' RemoveMergedMenuItems and the change handler can take it out again. The window also saves and
' restores its placement through user settings, and zooms a named ScaleTransform with Ctrl and the
' mouse wheel.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports M4LibWpf.Components
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Main
Imports M4View.Menu
Namespace MainControls
Partial Public Class MainWindow
	Inherits Window

#Region "Constants"
	''' <summary>
	''' Space added around the hosted control: the window's limits are the control's limits plus
	''' these offsets. For example, a control MinHeight of 300 gives a window MinHeight of 400, and
	''' a MinWidth of 200 gives 240.
	''' </summary>
	Private Const OFFSET_HEIGHT As Double = 100
	Private Const OFFSET_WIDTH As Double = 40
#End Region

#Region "Properties"
	''' <summary>
	''' Declared WithEvents, so assigning a collection attaches OnMenuItemsCollectionChanged and
	''' assigning Nothing detaches it.
	''' </summary>
	Private WithEvents currentMenuItems As Collections.ObjectModel.ObservableCollection(Of MenuData)
#End Region

	''' <summary>
	''' Keyed by MenuData, it holds the first new menu item each path created and the container it
	''' went into. Removing that item also removes its nested levels. Dictionary.Add throws if the
	''' same MenuData is merged twice without being removed in between.
	''' </summary>
	Private mergedItems As New Dictionary(Of MenuData, MergedMenuItem)
	''' <summary>
	''' Holds the separator inserted just before a root item recorded in mergedItems. Separators
	''' inside nested levels leave together with their parent item.
	''' </summary>
	Private mergedSeparators As New Dictionary(Of MenuData, Separator)

	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Public Sub ShowComponent(component As IComponent)

		' Runs before the null check, so the previous control and its menu entries are gone even
		' when this call throws.
		ClearCurrentControl()
		If component Is Nothing Then
			Throw New ArgumentNullException(NameOf(component))
		End If

		Dim control As Control = component.Control
		' A zero minimum or an infinite maximum means no limit and is copied unchanged, because
		' adding the offset would create a limit.
		If control.MinHeight = 0 Then
			MinHeight = 0
		Else
			MinHeight = control.MinHeight + OFFSET_HEIGHT
		End If
		If control.MinWidth = 0 Then
			MinWidth = 0
		Else
			MinWidth = control.MinWidth + OFFSET_WIDTH
		End If
		If control.MaxHeight = Double.PositiveInfinity Then
			MaxHeight = Double.PositiveInfinity
		Else
			MaxHeight = control.MaxHeight + OFFSET_HEIGHT
		End If
		If control.MaxWidth = Double.PositiveInfinity Then
			MaxWidth = Double.PositiveInfinity
		Else
			MaxWidth = control.MaxWidth + OFFSET_WIDTH
		End If
		' Without a ComponentDefinition, the window keeps SizeToContent and ResizeMode from the
		' previous component or from the XAML.
		If component.ComponentDefinition IsNot Nothing Then
			Select Case component.ComponentDefinition.SizeToContent
				Case SizeDimensions.WidthAndHeight
					SizeToContent = SizeToContent.WidthAndHeight
				Case SizeDimensions.Height
					SizeToContent = SizeToContent.Height
				Case SizeDimensions.Width
					SizeToContent = SizeToContent.Width
				Case SizeDimensions.None
					SizeToContent = SizeToContent.Manual
			End Select
			Select Case component.ComponentDefinition.ResizeMode
				Case ApplicationModel.ResizeMode.NoResize
					ResizeMode = Windows.ResizeMode.NoResize
				Case ApplicationModel.ResizeMode.Minimize
					ResizeMode = Windows.ResizeMode.CanMinimize
				Case ApplicationModel.ResizeMode.Resize
					ResizeMode = Windows.ResizeMode.CanResize
				Case ApplicationModel.ResizeMode.ResizeWithGrip
					ResizeMode = Windows.ResizeMode.CanResizeWithGrip
				Case ApplicationModel.ResizeMode.None
					ResizeMode = Windows.ResizeMode.CanResize
			End Select
		End If

		If component.MenuItems IsNot Nothing Then
			' Existing items are merged before the collection is assigned. The change handler
			' therefore sees only later changes, and nothing is merged twice.
			For Each menuData As MenuData In component.MenuItems
				AddMenuData(menuData, 0, DefaultMenu)
			Next
			currentMenuItems = component.MenuItems
		End If

		ControlPanel.Content = control

	End Sub

	Private Sub OnMenuItemsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles currentMenuItems.CollectionChanged

		' Reset carries no OldItems, so all merged entries are dropped at once.
		If e.Action = NotifyCollectionChangedAction.Reset Then
			RemoveMergedMenuItems()
		End If
		' Replace and Move carry both lists, so those entries are removed here and merged again
		' below, where they land after the existing items. Items never recorded in mergedItems are
		' skipped.
		If e.OldItems IsNot Nothing Then
			For Each removedItem As MenuData In e.OldItems
				If mergedItems.ContainsKey(removedItem) Then
					Dim mergedItem As MergedMenuItem = mergedItems(removedItem)
					mergedItem.Parent.Items.Remove(mergedItem.Child)
					mergedItems.Remove(removedItem)
					Dim separator As Separator = Nothing
					If mergedSeparators.TryGetValue(removedItem, separator) Then
						mergedItem.Parent.Items.Remove(separator)
						mergedSeparators.Remove(removedItem)
					End If

				End If
			Next
		End If
		If e.NewItems IsNot Nothing Then
			For Each addedMenuData As MenuData In e.NewItems
				AddMenuData(addedMenuData, 0, DefaultMenu)
			Next
		End If

	End Sub

	Public Sub ClearCurrentControl()
		' Detaches the change handler, so later edits to the old collection no longer touch the
		' menu.
		currentMenuItems = Nothing

		RemoveMergedMenuItems()
		ControlPanel.Content = Nothing

	End Sub

	Private Sub RemoveMergedMenuItems()
		' Separators go first because each one finds its container through mergedItems, which must
		' still hold the key.
		For Each pair As KeyValuePair(Of MenuData, Separator) In mergedSeparators
			mergedItems(pair.Key).Parent.Items.Remove(pair.Value)
		Next
		mergedSeparators.Clear()
		For Each mergedItem As MergedMenuItem In mergedItems.Values
			mergedItem.Parent.Items.Remove(mergedItem.Child)
		Next
		mergedItems.Clear()
	End Sub

	''' <summary>
	''' Matches menuData's titles level by level against existing MenuItem headers, starting at
	''' currentPathIndex, and skips separators and other non-MenuItem entries. On a match it
	''' descends one level; if the match is at the last level, it adds the item under the matching
	''' one. Without a match it builds the remaining levels as a nested chain. Example: path File
	''' &gt; Export &gt; Pdf, where File exists but has no Export, creates Export under File
	''' (recorded as root) and Pdf under Export. Removing that MenuData then removes Export and Pdf
	''' but keeps File.
	''' </summary>
	Private Sub AddMenuData(menuData As MenuData, currentPathIndex As Integer, parentItem As ItemsControl)

		For Each item As Object In parentItem.Items
			If TypeOf item Is MenuItem Then

				Dim menuItem As MenuItem = DirectCast(item, MenuItem)
				If menuItem.Header.ToString() = menuData(currentPathIndex).Title Then
					If menuData.Count = currentPathIndex + 1 Then
						AddMenuItemData(menuData(currentPathIndex), menuItem, True, menuData)
					Else
						AddMenuData(menuData, currentPathIndex + 1, menuItem)
					End If
					' Only the first matching header is used.
					Exit Sub
				End If
			End If
		Next

		' Only the first created level is recorded, since removing it takes the deeper levels with
		' it.
		Dim isRoot As Boolean = True
		Dim currentParentItem As ItemsControl = parentItem
		For index = currentPathIndex To menuData.Count - 1
			currentParentItem = AddMenuItemData(menuData(index), currentParentItem, isRoot, menuData)
			isRoot = False
		Next
	End Sub

	''' <summary>
	''' Creates one ComponentMenuItem bound through a MenuItemDataView and returns it, so the caller
	''' can nest the next level under it.
	''' </summary>
	Private Function AddMenuItemData(menuItemData As MenuItemData, parentItem As ItemsControl, isRoot As Boolean, menuData As MenuData) As MenuItem
		Dim menuItemDataView As New MenuItemDataView(menuItemData)
		If menuItemData.AddSeparator Then
			' No separator is added to an empty container, so a group never starts with a divider.
			If parentItem.Items.Count > 0 Then
				Dim separator As New Separator()
				parentItem.Items.Add(separator)
				' Only root separators are tracked; nested ones leave with their parent item.
				If isRoot Then
					mergedSeparators(menuData) = separator
				End If
			End If
		End If

		Dim menuItem As New ComponentMenuItem()
		menuItem.DataContext = menuItemDataView
		parentItem.Items.Add(menuItem)
		If isRoot Then
			Dim mergedItem As New MergedMenuItem With {
				.Parent = parentItem,
				.Child = menuItem
			}
			mergedItems.Add(menuData, mergedItem)
		End If
		Return menuItem

	End Function

	Private Sub OnClose(sender As Object, e As Windows.RoutedEventArgs)
		Close()

	End Sub

	''' <summary>
	''' Each of these handlers asks SharedView.MainControlsView to show a main control; the window
	''' sets no content here itself.
	''' </summary>
	Private Sub OnShowClient(sender As Object, e As Windows.RoutedEventArgs)

		SharedView.MainControlsView.ShowMainControl(MainControlType.ClientControl)

	End Sub

	Private Sub OnShowUserDBDefinitions(sender As Object, e As Windows.RoutedEventArgs)

		SharedView.MainControlsView.ShowMainControl(MainControlType.UserDBDefinitionsControl)

	End Sub

	Private Sub OnShowDBDefinitionSelector(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.DBDefinitionSelectorControl)

	End Sub

	Private Sub OnShowAppDBCreator(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.AppDBCreatorControl)

	End Sub

	Private Sub OnShowAppModel(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.AppModelControl)

	End Sub

	Private Sub OnShowLicenses(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.LicenseControl)

	End Sub

	Private Sub OnShowOptions(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.OptionsControl)

	End Sub

	Private Sub OnShowAbout(sender As Object, e As Windows.RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.AboutControl)

	End Sub

	Private Sub OnShowHelp(sender As Object, e As Windows.RoutedEventArgs)
		' Opens the help page through the shell's default handler.
		System.Diagnostics.Process.Start("http://help.example")

	End Sub

	''' <summary>
	''' Restores placement from user settings when the window is shown and saves it when hidden.
	''' Values of zero or less count as unset, so a saved Top or Left of 0 or below is not restored
	''' and the XAML defaults stay.
	''' </summary>
	Private Sub OnVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.IsVisibleChanged

		If IsVisible Then
			' Maximized state is applied before size and position.
			If M4App.UserSettings.MainWindowMaximized Then
				WindowState = WindowState.Maximized
			End If
			If M4App.UserSettings.MainWindowWidth > 0 Then
				Width = M4App.UserSettings.MainWindowWidth
			End If
			If M4App.UserSettings.MainWindowHeight > 0 Then
				Height = M4App.UserSettings.MainWindowHeight
			End If

			If M4App.UserSettings.MainWindowTop > 0 Then
				Top = M4App.UserSettings.MainWindowTop
			End If
			If M4App.UserSettings.MainWindowLeft > 0 Then
				Left = M4App.UserSettings.MainWindowLeft
			End If
		Else
			If WindowState = WindowState.Maximized Then
				M4App.UserSettings.MainWindowMaximized = True
			Else
				M4App.UserSettings.MainWindowMaximized = False
			End If
			M4App.UserSettings.MainWindowWidth = Width
			M4App.UserSettings.MainWindowHeight = Height
			M4App.UserSettings.MainWindowTop = Top
			M4App.UserSettings.MainWindowLeft = Left

		End If

	End Sub

	''' <summary>
	''' Shared fields: the transform is looked up once, and the cached reference is used by every
	''' MainWindow instance.
	''' </summary>
	Private Shared transformer As ScaleTransform
	Private Shared transformerObject As Object
	''' <summary>
	''' Keeps the window's first title in a Static local and appends the zoom percentage from
	''' StringFunctions.ToPercentString whenever ScaleX is not 1.
	''' </summary>
	Private Sub SetScaleTransform()
		Static originalTitle As String
		If originalTitle = "" Then
			originalTitle = Me.Title
		End If
		If transformer IsNot Nothing Then
			If transformer.ScaleX = 1 Then
				Me.Title = originalTitle
			Else
				Me.Title = originalTitle & " - " & StringFunctions.ToPercentString(transformer.ScaleX)
			End If
		End If
	End Sub

	''' <summary>
	''' This is the preview event, so zoom handling runs before child controls such as a
	''' ScrollViewer see the wheel. Without an element named ScaleTransform it returns, and the
	''' lookup repeats on the next wheel event. Without Ctrl held, the event stays unhandled and
	''' normal scrolling continues.
	''' </summary>
	Protected Overrides Sub OnPreviewMouseWheel(ByVal e As System.Windows.Input.MouseWheelEventArgs)
		If e Is Nothing Then
			Throw New ArgumentNullException(NameOf(e))
		End If
		MyBase.OnPreviewMouseWheel(e)

		' Search the Window for an element called "ScaleTransform"
		If transformer Is Nothing Then
			transformerObject = Me.FindName("ScaleTransform")
			'This is a ScaleTransform, so save it for the
			' next time the handler is executed
			If Not transformerObject Is Nothing AndAlso TypeOf transformerObject Is ScaleTransform Then
				transformer = DirectCast(transformerObject, ScaleTransform)
			Else
				Exit Sub
			End If
		End If

		' We have the ScaleTransform, so handle the situation
		' where Ctrl+Mousewheel is first sent to a Button.
		If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
			' Assume that scale is changed by a value of
			' 0.1 for each notch of the wheel
			Dim scaleX As Decimal = CDec(transformer.ScaleX)
			Dim scaleY As Decimal = CDec(transformer.ScaleY)

			' Each event moves the scale one step of 0.1, whatever the Delta size, and a Delta of
			' 0 counts as zooming out. Growth stops once ScaleX reaches 5, and shrinking stops
			' once ScaleY reaches 0.7. For example, from 1.0 three notches down give 0.9, 0.8 and
			' 0.7, and a fourth does nothing.
			If e.Delta > 0 Then
				If scaleX < 5 Then
					scaleX += 0.1
					scaleY += 0.1
				End If
			Else
				If scaleY > 0.7 Then
					scaleX -= 0.1
					scaleY -= 0.1
				End If
			End If

			transformer.ScaleX = CDbl(scaleX)
			transformer.ScaleY = CDbl(scaleY)
			SetScaleTransform()
			' Mark as handled so that ScrollViewer does not get
			' this event.
			e.Handled = True

		End If

	End Sub

End Class

End Namespace
