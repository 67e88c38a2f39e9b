' Builds WPF controls for plugin GUI records and keeps a short list of favorite buttons on disk.
' CreateDynamicSubMenuButton either wraps an existing Grid or picks a control type from the
' record's value settings. It then wires the control's change events to the record's ValueText,
' and the record's TitleChanged and ValueChanged events back to the control, so values flow both
' ways. User clicks move a button to the newest end of the favorite list. That list is loaded
' lazily from FavoriteButtons.txt as semicolon-separated keys, and SaveFavorite writes it back at
' most once every 30 seconds. A read-only favorites file stops both click registration and saving.
Imports System.IO
Imports System.Reflection
Imports MAINInterface
Imports MAINInterface.TB.FileSystem
Imports MAINInterface.TB.String
Imports MAINInterface.TB.SystemMain
Imports MAINInterface.TB.Projects
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports MAINInterface.SYSTEM
Imports MAINInterface.TB.Security
Imports Helper = OUTPUT___MainGUI.Helper
Imports OUTPUT___MainGUI.Interfaces
Imports OUTPUT___MainGUI.Converter

Namespace OUTPUT___MainGUI.Controls
Public Class DynamicButtonHelper
	Dim _pluginInterface As clsMainGui 
	''' <summary>
	''' Time of the last save, starting at construction, so SaveFavorite writes nothing until 30
	''' seconds after this helper is created.
	''' </summary>
	Dim dtFavoriteList As DateTime = DateTime.Now
	Private _FavoriteList As List(Of FavoriteItem)
	''' <summary>
	''' Becomes True only when the FavoriteList getter first loads and finds the file existing and
	''' read-only; until then it stays False.
	''' </summary>
	Dim _FavoriteProtected As Boolean = False
	Sub New(pluginInterface As clsMainGui)
		_pluginInterface = pluginInterface			
	End Sub
	
	''' <summary>
	''' Loads the list on first access, but the trimming loop below runs on every access.
	''' AddFavorite appends only after a get has trimmed, so the list can briefly hold 20 items
	''' before the next access cuts it back.
	''' </summary>
	Private ReadOnly Property FavoriteList As List(Of FavoriteItem)
		Get
			If _FavoriteList Is Nothing Then
				_FavoriteList = New List(Of FavoriteItem)
				Dim fiFavoriteSource = New FileInfo(MAINInterface.clsHelper.DataFolder() & "FavoriteButtons.txt")
				_FavoriteProtected = fiFavoriteSource.Exists And fiFavoriteSource.IsReadOnly
				' Creates an empty Unicode file so the read below cannot fail on a missing file.
				' Refresh updates the cached FileInfo state.
				If Not fiFavoriteSource.Exists Then
					My.Computer.FileSystem.WriteAllText(fiFavoriteSource.FullName,"",False,System.Text.Encoding.Unicode)
					fiFavoriteSource.Refresh
				End If
				Dim sFave = My.Computer.FileSystem.ReadAllText(fiFavoriteSource.FullName,System.Text.Encoding.Unicode)
				
				' SaveFavorite ends every key with ";", so the last piece is empty and the
				' emptiness check below drops it.
				Dim aFave = sFave.Split(CChar(";"))
				
				For Each sF In aFave
					If String.IsNullOrEmpty(sF.Trim()) = False Then
						Dim FavObject = New FavoriteItem()
						' Items built from a stored key have no control yet.
						' CreateDynamicSubMenuButton or CreateTitleMenu attaches one when a
						' matching control is built.
						FavObject.SetFromKey(sF)
						_FavoriteList.Add(FavObject)
					End If
				Next
			End If 			
			' Drops the oldest entries at index 0 until 19 remain and clears their highlight. For
			' example, 22 loaded keys lose the first 3.
			Do While _FavoriteList.Count >= 20
				If _FavoriteList(0).Ctl IsNot Nothing Then
					_FavoriteList(0).Ctl.FavoriteSelected = False
				End If
				_FavoriteList.RemoveAt(0)
			Loop
			Return _FavoriteList
		End Get
	End Property

	''' <summary>
	''' Removes every entry whose key equals the control's untranslated text and clears its
	''' highlight. It then appends the control as the newest entry, so re-clicking a favorite moves
	''' it to the end instead of duplicating it.
	''' </summary>
	Private Sub AddFavorite(ctl As IButton)
		Dim idx = 0
		Do While idx <= FavoriteList.Count - 1
			If FavoriteList(idx).Key = ctl.TextUntranslated Then
				If FavoriteList(idx).Ctl IsNot Nothing Then FavoriteList(idx).Ctl.FavoriteSelected = False
				FavoriteList.RemoveAt(idx)
				' Steps back so the element that slid into the removed slot is also checked after
				' the increment.
				idx -= 1
			End If
			idx += 1
		Loop
		ctl.FavoriteSelected = True
		FavoriteList.Add(New FavoriteItem() With {.Ctl = ctl})			
	End Sub
	
	Public Sub SaveFavorite()
		If _FavoriteProtected Then Exit Sub
		' The timestamp is updated before writing, so a failed write also waits another 30
		' seconds. Write errors are swallowed.
		If DateTime.Now.Subtract(dtFavoriteList).TotalSeconds > 30 Then
			dtFavoriteList = DateTime.Now
			Try
				Dim fiFavoritebuttons = New FileInfo(MAINInterface.clsHelper.DataFolder() & "FavoriteButtons.txt")			
				Dim sFaves = ""
				For Each fave As FavoriteItem In FavoriteList
					sFaves &= fave.Key & ";"
				Next
				My.Computer.FileSystem.WriteAllText(fiFavoritebuttons.FullName,sFaves,False,System.Text.Encoding.Unicode)
			Catch ex As Exception
			End Try
		End If
	End Sub
	Public Function CreateDynamicSubMenuButton(gObject As clsGuiInfo, location As DynamicButtonLocation) As DynamicButton  'gui items are records with values, information in the guiinfo object 
																						 'knows what kind of controll is needed, it also hold's the parent object, but mostly this must be null for the 
																						 'gui to register the item.		

		If (gObject.ValueInfo Is Nothing OrElse gObject.ValueInfo.ValueSettingsString Is Nothing) And gObject.FrameWorkElementSource Is Nothing Then Return Nothing 'return nothing and search for an other GUI_info (if any)
		
		' Taken before the Grid branch may overwrite gObject.Parent. When the parent is not IBase,
		' no group name is set and RegisterConnectAndRun is skipped.
		Dim pBase = TryCast(gObject.Parent,IBase) 'ibase ensures the necessary elements are possesed			
					
		Dim bp = New DynamicButton()
		bp.Location = location
		bp.guiInfo = gObject
		
		' An existing Grid is detached from its Grid parent, which is stored as the record's
		' Parent, and hosted inside a new GridControl. DirectCast throws if either element is not
		' a Grid.
		If gObject.FrameWorkElementSource IsNot Nothing Then
			Dim sourceCtrl = DirectCast(gObject.FrameWorkElementSource,Grid)
			Dim parent = DirectCast (sourceCtrl.Parent, Grid)
			If parent IsNot Nothing Then
				parent.Children.Remove(sourceCtrl)
				gObject.Parent = parent
			End If
			
			Dim gc = New GridControl()
			gc.LayoutRoot.Children.Add(sourceCtrl)
			bp.ButtonInstance = gc						
		Else
			Dim vp = New ValueSettingsStringParser(gObject.ValueInfo.ValueSettingsString)
			Select Case ValueSettingsStringParser.GetButtonType(gObject)
			Case ButtonType.CheckBox
				Dim chk = New CheckBoxButton()
				' The default is checked when the magnitude of the default value is above 0.01.
				' For example, 0.5 gives True and 0 gives False.
				chk.DefaultValue = Math.Abs(vp.Default) > 0.01
				' The box is checked only when the parsed value is exactly 1.
				chk.IsChecked = vp.GetValue(gObject.ValueText) = 1F
				chk.Title = gObject.Title
				chk.imgIcon.Source = GetImageForButton(chk.Title)
				
				gObject.FrameWorkElementTarget = chk
			
				AddHandler chk.UserClicked, AddressOf Button_UserClicked
				AddHandler chk.CheckedChanged, AddressOf checkBox_CheckedChanged
				bp.ButtonInstance = chk																	
				' A ButtonStyle layout entry of "1" for this title renders the checkbox as a push
				' button.
				If clsMainGui.ButtonLayoutHelper.GetItem("ButtonStyle" , gObject.Title, True) = "1" Then chk.SetAsPushButton(True)
			' No UserClicked handler is attached here, so LED segments are never added to
			' favorites by a click.
			Case ButtonType.LEDSegment
				Dim ledS = New LedSegment()
				ledS.Minimum = vp.Minimum
				ledS.Maximum = vp.Maximum
				ledS.Value = vp.GetValue(gObject.ValueText)
				ledS.DefaultValue = vp.Default
				ledS.Title = gObject.Title
				gObject.FrameWorkElementTarget = ledS
				
				AddHandler ledS.ValueChanged, AddressOf ledSegment_ValueChanged
				bp.ButtonInstance = ledS															
			Case ButtonType.OptionList
				Dim selector = New SelectorButton()
				selector.AddList(vp.OptionList)
				Dim iSelected = 0
				' If ValueText is not an integer, the selector keeps its own default index.
				If Integer.TryParse(gObject.ValueText, iSelected) Then selector.SelectedIndex = iSelected
				selector.Title = gObject.Title
				gObject.FrameWorkElementTarget = selector
												
				AddHandler selector.UserClicked,AddressOf Button_UserClicked 'never do big changes like loading a project when changing selection on an optionbox, make a ok/cancel button for 
				AddHandler selector.ValueChanged, AddressOf selectorButton_ValueChanged
				bp.ButtonInstance = selector		
				CType(bp.ButtonInstance, FrameworkElement).VerticalAlignment = VerticalAlignment.Center
				
			Case ButtonType.NummericUpDown                
				Dim udBox = New UpDownBox()
				udBox.Minimum = vp.Minimum
				udBox.Maximum = vp.Maximum
				udBox.Interval = vp.Interval
				udBox.DefaultValue = vp.Default
				Dim udValue As Double = 0
				' If ValueText is not a number, udValue stays 0.
				Double.TryParse(gObject.ValueText,udValue)
				udBox.Value = udValue
				udBox.Title = gObject.Title
				udBox.imgIcon.Source = GetImageForButton(udBox.Title)
				gObject.FrameWorkElementTarget = udBox
								
				AddHandler udBox.ValueChanged, AddressOf upDownBox_ValueChanged
				AddHandler udBox.UserClicked,AddressOf Button_UserClicked 'never do big changes like loading a project when changing selection on an optionbox, make a ok/cancel button for 
				bp.ButtonInstance = udBox							
			Case Else
				' Other button types return Nothing before any handler or record wiring happens.
				Return Nothing 'ButtonType.Vectorscope
			End Select		
		End If
		
		If pBase IsNot Nothing Then
			bp.ButtonInstance.GroupName = pBase.GroupName			
			bp.RegisterConnectAndRun()			
		End If
		
		bp.ButtonInstance.GuiInfoObject = gObject
		
		Dim groupColor As System.Windows.Media.Color = System.Windows.Media.Colors.Transparent
		Dim o  As object = Nothing
		' The group color is requested by message. If no receiver fills o, the button stays
		' transparent.
		_pluginInterface.OnSendMessage(Me, "GETGROUPCOLOR", gObject, Nothing, o)
		If o IsNot Nothing Then groupColor = CType(o,System.Windows.Media.Color)
												
		' Bottom rows get horizontal spacing and left alignment. SelectorButton already received
		' its vertical centering at creation.
		If location = DynamicButtonLocation.BottomMiddle OrElse location = DynamicButtonLocation.Bottom2 Then
			CType(bp.ButtonInstance, FrameworkElement).Margin = new Thickness(6, 0, 6, 0)			
			If Not TypeOf bp.ButtonInstance Is SelectorButton Then CType(bp.ButtonInstance, FrameworkElement).VerticalAlignment = VerticalAlignment.Center
			CType(bp.ButtonInstance, FrameworkElement).HorizontalAlignment = System.Windows.HorizontalAlignment.Left
		End If
		
		If location = DynamicButtonLocation.Bottom1 Then
			CType(bp.ButtonInstance, FrameworkElement).Margin = new Thickness(6, 0, 6, 0)			
			CType(bp.ButtonInstance, FrameworkElement).VerticalAlignment = VerticalAlignment.Stretch
			CType(bp.ButtonInstance, FrameworkElement).HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
		End If
		
		If location = DynamicButtonLocation.Left OrElse location = DynamicButtonLocation.Right Then
			CType(bp.ButtonInstance, FrameworkElement).Margin = new thickness(0, 6, 0, 6)			
			CType(bp.ButtonInstance, FrameworkElement).VerticalAlignment = VerticalAlignment.Top
			CType(bp.ButtonInstance, FrameworkElement).HorizontalAlignment = System.Windows.HorizontalAlignment.Center
		End If
		
		' The Tag links the visual control back to its DynamicButton wrapper.
		CType(bp.ButtonInstance, FrameworkElement).Tag = bp
		bp.ButtonInstance.Color = groupColor

		bp.ButtonInstance.LanguageObject = clsMainGui.cStatic.Language 
		bp.ButtonInstance.TextUntranslated = gObject.Title
		bp.ButtonInstance.AdminEdit = _pluginInterface.AdminEdit
		' These two handlers push record changes into the control. The control events wired above
		' push user changes into the record.
		AddHandler bp.ButtonInstance.GuiInfoObject.TitleChanged,AddressOf GuiInfoObject_TitleChanged
		AddHandler bp.ButtonInstance.GuiInfoObject.ValueChanged,AddressOf GuiInfoObject_ValueChanged

		If bp IsNot Nothing AndAlso TypeOf bp.ButtonInstance Is IButton Then
			' Restores the favorite highlight. If this title was saved, AddFavorite replaces the
			' stored key-only entry with this control and marks it selected.
			Dim FBtn = FavoriteList.Where(Function(FBtn1) FBtn1.Key = bp.ButtonInstance.TextUntranslated).FirstOrDefault()
			If FBtn IsNot Nothing Then
				AddFavorite(bp.ButtonInstance)
			End If
		End If	

		Return bp				
	End Function
	
	''' <summary>
	''' Looks for Icons\&lt;trimmed title&gt;.png. A file of 10 bytes or less means no icon. A
	''' missing file is created as a blank transparent 64x64 PNG and no icon is returned. Because
	''' that placeholder is larger than 10 bytes, later calls load it as the image.
	''' </summary>
	Private Function GetImageForButton( Title As String) As ImageSource
		Dim FiButtonFile = New FileInfo (AppPath() & "Icons\" & TrimToChars(Title) & ".png")
		If FiButtonFile.Exists Then
			If FiButtonFile.Length > 10 Then
				Return New BitmapImage(new Uri(FiButtonFile.FullName,UriKind.Absolute))
			Else
				Return Nothing
			End If
		Else
			Try
				CreateDirectories(FiButtonFile.Directory)
				
	            Using bmp = New Bitmap(64,64,System.Drawing.Imaging.PixelFormat.Format32bppArgb)
	            	bmp.Save(FiButtonFile.FullName,System.Drawing.Imaging.ImageFormat.Png)
	            End Using
	            Return Nothing
	            
			Catch ex As Exception
				Return Nothing 'otherwise	
			End Try				
		End If
		Return Nothing
	End Function	
	
	Public Function CreateTitleMenu(groupName As String) As ucTitleCheckBox
		Dim myAssembly As Assembly = Assembly.GetExecutingAssembly()								
						
		Dim titleButton = New ucTitleCheckBox()
		AddHandler titleButton.UserClicked, AddressOf Button_UserClicked
		Dim fiImage1 As String = ""
		Dim imagePath As String = AppPath() & "plugins\Images\"
		Dim gn = groupName
		' Only the part before "(" is used as a file prefix. For example, "Audio (2)" searches for
		' "Audio *.png", and the first match becomes the icon.
		If gn.Contains("(") Then gn = gn.Substring(0,gn.IndexOf("("))
		Dim lFiles = My.Computer.FileSystem.GetFiles(imagePath, FileIO.SearchOption.SearchTopLevelOnly, gn  & "*.png").ToList()
		If lFiles.Count > 0 Then
			fiImage1 = lFiles(0)

			If System.IO.File.Exists(fiImage1)
				titleButton.Icon =  New BitmapImage(new Uri(fiImage1,UriKind.Absolute))			
			Else
				titleButton.Icon = Nothing				
			End If
		Else 
			titleButton.Icon = Nothing						
		End If
		titleButton.Title = groupName
		titleButton.Key = groupName

		titleButton.GroupName = groupName		
				
		' Title menus are matched to favorites by group name, which is also their title and key.
		Dim FBtn = FavoriteList.Where(Function(FBtn1) FBtn1.Key = titleButton.GroupName ).FirstOrDefault()
		If FBtn IsNot Nothing Then
			AddFavorite(titleButton)
		End If
		
		Return titleButton
	End Function
	
	Private Sub checkBox_CheckedChanged(sender As Object,cState As Boolean)
		Dim ctlChk = TryCast(sender,CheckBoxButton)
		If ctlChk Is Nothing Then Return
		
		' Stores the state as "1" or "0", which GuiInfoObject_ValueChanged parses back with any
		' positive integer meaning checked.
		ctlChk.GuiInfoObject.ValueText = If(cState, 1, 0).ToString()
	End Sub
	
	Private Sub ledSegment_ValueChanged(sender As Object,cState As Single)
		Dim ctlLed = TryCast(sender,LedSegment)
		If ctlLed Is Nothing Then Return
		
		ctlLed.GuiInfoObject.ValueText = cState.ToString()
	End Sub
	
	Private Sub selectorButton_ValueChanged(sender As Object,cState As Integer)
		Dim ctlSelector = TryCast(sender,SelectorButton)
		If ctlSelector Is Nothing Then Return
		
		ctlSelector.GuiInfoObject.ValueText = cState.ToString()
	End Sub
	
	Private Sub upDownBox_ValueChanged(sender As Object,cState As Double)
		Dim ctlUpDown = TryCast(sender,UpDownBox)
		If ctlUpDown Is Nothing Then Return
		
		ctlUpDown.GuiInfoObject.ValueText = cState.ToString()
		' Shows the control as validated after its value has been accepted into the record.
		ctlUpDown.ControlValidatedColor(True)
	End Sub
	
	Private Sub Button_UserClicked( sender As Object)
		' With a read-only favorites file, clicks never change the favorite list.
		If _FavoriteProtected Then Exit Sub
		AddFavorite(CType(sender,IButton))
	End Sub
	
	''' <summary>
	''' Event-handler overload with automatic language generation turned off.
	''' </summary>
	Public Sub GuiInfoObject_TitleChanged (Gi As clsGuiInfo,NewTitle As String)
		GuiInfoObject_TitleChanged(Gi,NewTitle,AutoGenerateLanguage:=False)
	End Sub
	
	''' <summary>
	''' The translated text is used only for display. TextUntranslated keeps the raw title, so
	''' favorite keys stay independent of language.
	''' </summary>
	Public Sub GuiInfoObject_TitleChanged (Gi As clsGuiInfo,NewTitle As String,AutoGenerateLanguage As Boolean)
		Dim translateTitle = NewTitle
		Try
			' If the lookup throws, translateTitle keeps NewTitle.
			clsMainGui.cStatic.Language.GetWord("OUTPUT - MainGUI:clsMainGui:DynamicButtonHelper:" & NewTitle,translateTitle,True)
		Catch ex As Exception
		End Try		
	
			
		If TypeOf Gi.FrameWorkElementTarget Is IButton Then CType (Gi.FrameWorkElementTarget,IButton).TextUntranslated = NewTitle		

		' Uses the private GetButtonType, which inspects the control actually created rather than
		' the value settings. GridControl targets therefore match no case.
		Select Case GetButtonType(Gi)
		
		Case ButtonType.LEDSegment:
			DirectCast(Gi.FrameWorkElementTarget,LedSegment).Title = translateTitle			
			
		Case ButtonType.OptionList:
			DirectCast(Gi.FrameWorkElementTarget,SelectorButton).Title = translateTitle		
		
		Case ButtonType.NummericUpDown 
			DirectCast(Gi.FrameWorkElementTarget,UpDownBox).Title = translateTitle
		
		Case ButtonType.CheckBox 
			Dim chk = DirectCast(Gi.FrameWorkElementTarget,CheckBoxButton)
			chk.Title = translateTitle
			' Without the public language object, the checkbox keeps the title but gets no custom
			' texts or tooltip.
			If clsMainGui.cLanguagePublic Is Nothing Then Exit Sub
			Dim ttip="" 
			' Texts meant for all checkboxes are applied first, so the title-specific lookups
			' below override them when they return non-empty text.
			If clsMainGui.cLanguagePublic.GetWord("OUTPUT - MainGUI:clsMainGui:UncheckedTextAll",ttip,AutoGenerateLanguage) AndAlso ttip.Length > 0 Then chk.chkButton.UncheckedText = ttip
			If clsMainGui.cLanguagePublic.GetWord("OUTPUT - MainGUI:clsMainGui:CheckedTextAll",ttip,AutoGenerateLanguage) AndAlso ttip.Length > 0 Then chk.chkButton.CheckedText = ttip
			
			If clsMainGui.cLanguagePublic.GetWord("OUTPUT - MainGUI:clsMainGui:UncheckedText:" & chk.GuiInfoObject.Title,ttip,AutoGenerateLanguage) AndAlso ttip.Length > 0 Then chk.chkButton.UncheckedText = ttip
			If clsMainGui.cLanguagePublic.GetWord("OUTPUT - MainGUI:clsMainGui:CheckedText:" & chk.GuiInfoObject.Title,ttip,AutoGenerateLanguage) AndAlso ttip.Length > 0 Then chk.chkButton.CheckedText = ttip
		
			If clsMainGui.cLanguagePublic.GetWord("OUTPUT - MainGUI:clsMainGui:ToolTip:" & chk.GuiInfoObject.Title,ttip,AutoGenerateLanguage) AndAlso ttip.Length > 0 Then	ToolTipService.SetToolTip(chk,ttip)
			
		End Select				
	End Sub
	
	''' <summary>
	''' Values that fail to parse are ignored and the control keeps its current value.
	''' </summary>
	Public Sub GuiInfoObject_ValueChanged (Gi As clsGuiInfo,NewValue As String)
		Select Case GetButtonType(Gi)
		
		Case ButtonType.LEDSegment:
			Dim s As Single = 0
			If Single.TryParse(NewValue,s) Then DirectCast(Gi.FrameWorkElementTarget,LedSegment).Value = s						
		
		Case ButtonType.NummericUpDown
			Dim ud As Double = 0
			If Double.TryParse(NewValue,ud) Then DirectCast(Gi.FrameWorkElementTarget,UpDownBox).Value = ud		
			
		Case ButtonType.OptionList
			Dim iList = 0
			If Integer.TryParse(NewValue,iList) Then DirectCast(Gi.FrameWorkElementTarget,SelectorButton).SelectedIndex = iList							
		Case ButtonType.CheckBox:
			Dim iCheck = 0
			' Any positive integer checks the box. Zero or negative numbers uncheck it.
			If Integer.TryParse (NewValue,iCheck) Then DirectCast(Gi.FrameWorkElementTarget,CheckBoxButton).IsChecked = iCheck > 0		
		
		End Select				
	End Sub	
	
	Private Function GetDynamicButton(gi As clsGuiInfo) As DynamicButton
		' Finds the wrapper by reference identity of the record, not by title.
		Return _pluginInterface._subMenuButtons.FirstOrDefault(Function(u) u.guiInfo Is gi)		
	End Function
		
	''' <summary>
	''' Derives the type from the runtime class of the target control. A missing target or any other
	''' control gives Unknown.
	''' </summary>
	Private Function GetButtonType(Gi As clsGuiInfo) As ButtonType				
		If Gi.FrameWorkElementTarget Is Nothing Then Return ButtonType.Unknown
		
		If TypeOf Gi.FrameWorkElementTarget Is CheckBoxButton Then Return ButtonType.CheckBox
		If TypeOf Gi.FrameWorkElementTarget Is LedSegment Then Return ButtonType.LEDSegment
		If TypeOf Gi.FrameWorkElementTarget Is SelectorButton Then Return ButtonType.OptionList
		If TypeOf Gi.FrameWorkElementTarget Is UpDownBox Then Return ButtonType.NummericUpDown
		If TypeOf Gi.FrameWorkElementTarget Is GridControl Then Return ButtonType.Unknown

		Return ButtonType.Unknown 'button.buttonType = Vectorscope		
	End Function

	
End Class
End Namespace
