' Controls the user manager module: the lazily created main window, the language binding, the
' application and SOLRATIX frequency-set collections, and a recovery copy of those sets. The copy
' lives in the database as a system user whose last name is "#Recover#". Run and Connect both lead
' into UpdateConnectAndRun, which reacts to Run edges: switching on starts TmrRecover, which
' retries RestoreRecovery every six seconds for about thirty seconds, and switching off calls
' StoreRecovery. Restored sets return through LoadEventHelper_SettingLoadRequest, the same handler
' the shared load helper raises. Many setters copy their values into cStatic, which StoreRecovery
' reads, and every notification passes Guid rather than a property name.
Option Explicit On

Imports System.Windows.Threading

Imports TormeFen.cStatic
Imports FrequencyInterfaceLibrary.Helper.FrequencyHelper

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Security
Imports System.Threading

Imports System.Windows
Imports System.Windows.Controls

Imports MAINInterface
Imports TB_Language_Editor.TB.SystemMain.Language
Imports MAINInterface.TB.Projects.PluginManager
Imports FrequencyInterfaceLibrary


Public Class clsUserManager
    Inherits clsDspTemplate


#Region " Constructor "

    ''' <summary>
    ''' Sets the retry period for restoring recovered sets and subscribes to the shared load helper,
    ''' so loaded sets reach this instance.
    ''' </summary>
    Public Sub New()
        Me.ClassDescription = "Person manager"

        ' Six-second ticks against the thirty-second cutoff in TmrRecover_Tick give about five
        ' restore attempts, at roughly 6, 12, 18, 24 and 30 seconds, before giving up.
        TmrRecover.Interval = TimeSpan.FromMilliseconds(6000)

        AddHandler cStatic.LoadEventHelper.SettingLoadRequest, AddressOf LoadEventHelper_SettingLoadRequest
    End Sub

#End Region

#Region " Frequencies "

    Private _FMinRequested As Double
    Public Property FMinRequested As Double
        Get
            Return _FMinRequested
        End Get
        Set(value As Double)
            ' Writes are dropped unless more than ten seconds have passed since dtAllowSubmitFreq,
            ' which UpdateConnectAndRun renews whenever Connect and Run are both on. Example: with
            ' Run switched on at t=0, a value set at t=5 s is ignored and one set at t=11 s is
            ' stored. Each accepted write raises a notification, even when the value is unchanged.
            If DateTime.Now.Subtract(dtAllowSubmitFreq).TotalSeconds > 10 Then
                _FMinRequested = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _FMaxRequested As Double
    Public Property FMaxRequested As Double
        Get
            Return _FMaxRequested
        End Get
        Set(value As Double)
            ' Same ten-second guard as FMinRequested.
            If DateTime.Now.Subtract(dtAllowSubmitFreq).TotalSeconds > 10 Then
                _FMaxRequested = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _FDeltaRequested As Double
    Public Property FDeltaRequested As Double
        Get
            Return _FDeltaRequested
        End Get
        Set(value As Double)
            ' Same ten-second guard as FMinRequested.
            If DateTime.Now.Subtract(dtAllowSubmitFreq).TotalSeconds > 10 Then
                _FDeltaRequested = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at construction time, so the Requested setters also ignore writes during the first
    ''' ten seconds of the object's life.
    ''' </summary>
    Private dtAllowSubmitFreq As DateTime = DateTime.Now

    ''' <summary>
    ''' Raised by the shared load helper and called directly by RestoreRecovery; SOLRATIX sets also push
    ''' their derived range straight into the Requested values.
    ''' </summary>
    Private Sub LoadEventHelper_SettingLoadRequest(items As System.Collections.ObjectModel.ObservableCollection(Of FrequencySet), WasASolratix As Boolean)
        'SolratixFMin
        'SolratixFMax
        'SolratixFDelta

        If WasASolratix Then
            FrequencyItemsSolratixOut = items
            Dim FMin As Double
            Dim FMax As Double
            Dim FDelta As Double
            ' GetFreqencyRange fills FMin, FMax and FDelta through its by-reference arguments from
            ' the given sets.
            Call GetFreqencyRange(items, FMin, FMax, FDelta)

            ' Backing fields are written directly, which bypasses the ten-second guard in the
            ' setters, so a load always updates the requested range.
            _FMinRequested = FMin
            _FMaxRequested = FMax
            _FDeltaRequested = FDelta
            Call OnPropertyChanged(Guid)
        Else
            ' Application sets only replace the output collection; the requested range keeps its
            ' previous values.
            FrequencyItemsApplicationOut = items
        End If
    End Sub

#End Region '/ Frequencies

#Region " Language "

    Private WithEvents cLanguage As clsLanguage2011
    ''' <summary>
    ''' Setting requires a clsLanguage2011 or Nothing, because the value is cast to that type. The
    ''' same object is mirrored into cStatic.Language and becomes the event source for the handlers
    ''' below.
    ''' </summary>
    Public Property Language As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            If value IsNot cLanguage Then
                cLanguage = CType(value, clsLanguage2011)
                cStatic.Language = CType(value, clsLanguage2011)

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private Sub cLanguage_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        ' A language switch refreshes the texts with AutoGenerateIfNotAvailable set to False.
        Call RefreshLanguage(Me.Language, False)
    End Sub

    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        ' Key reading refreshes with AutoGenerateIfNotAvailable set to True, unlike a plain
        ' language switch.
        Call RefreshLanguage(Me.Language, True)
    End Sub


    Private Sub RefreshLanguage(cLanguage As ILanguage, AutoGenerateIfNotAvailable As Boolean)
        If cLanguage IsNot Nothing Then
            ' Checks _Window rather than WindowInstance, so a language event never creates the
            ' window; texts are applied only while connected.
            If _Connect And _Window IsNot Nothing Then
                clsLanguageControlHelper.SetLanguageToControls(NameOf(WindowInstance.txtUserManagerInfo), Me.cLanguage, WindowInstance.txtUserManagerInfo, AutoGenerateIfNotAvailable)

            End If


        End If


    End Sub

#End Region '/ Language

#Region " GUI "


    Private WithEvents _Window As MainWindow
    Public Property ClipperVisible As Boolean
        Get
            Return _ClipperVisible
        End Get
        Set(value As Boolean)
            ' Any real change re-runs UpdateConnectAndRun, which also renews the ten-second
            ' frequency block while Connect and Run are on.
            If _ClipperVisible <> value Then
                _ClipperVisible = value

                UpdateConnectAndRun()
                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property GuiInfoPanel As clsGuiInfo
        Get
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            ' Nothing keeps the current panel, but SetPanel and the notification still run.
            If value IsNot Nothing Then _GuiInfoPanel = value

            SetPanel()
            Call OnPropertyChanged(Guid)
        End Set
    End Property

    Private ReadOnly Property WindowInstance As MainWindow
        Get
            ' Creates the window on first use and clears the shared PageOverviewLoaded flag for
            ' the new window.
            If _Window Is Nothing Then
                _Window = New MainWindow
                PageOverviewLoaded = False
            End If

            Return _Window
        End Get
    End Property

    Private Sub ucClip_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "ClipPercent" Then
        End If

    End Sub

#End Region '/ GUI

#Region " Run & Connect "

    Private Sub SetPanel()
        If _GuiInfoPanel IsNot Nothing Then
            ' An existing source is left in place and only an empty one gets the user manager
            ' grid; reading WindowInstance here creates the window if needed.
            If GuiInfoPanel.FrameWorkElementSource Is Nothing Then
                GuiInfoPanel.FrameWorkElementSource = WindowInstance.ChildGrid_UserManager
            End If


        End If
    End Sub

    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            ' Only a real change reaches UpdateConnectAndRun, so the Run edge it detects matches
            ' this transition.
            If _Run <> value Then
                _Run = value

                UpdateConnectAndRun()

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            If _Connect <> value Then
                _Connect = value


                Call OnPropertyChanged(Guid)
            End If

            ' Connecting turns on database access in cStatic; disconnecting leaves that flag as it
            ' was.
            If _Connect Then
                cStatic.AllowConnectToDatabase = _Connect
            End If

            ' Called on every assignment, changed or not, so setting Connect again while Run is on
            ' renews dtAllowSubmitFreq.
            UpdateConnectAndRun()

        End Set
    End Property

    Private Sub UpdateConnectAndRun()
        ' Compares Run with its value at the previous call to find edges. Off-to-on records the
        ' start time and starts the restore timer. On-to-off stores the current sets, and any
        ' store failure is swallowed so the state update below still happens.
        If _Run And Not _LastRun Then
            _RecoverTimeStart = DateTime.Now
            TmrRecover.Start()
        End If

        If Not _Run And _LastRun Then
            Try
                StoreRecovery()
            Catch ex As Exception
            End Try

        End If

        ' Renewed on every call while both are on, not only on the edge, so toggling
        ' ClipperVisible or replacing a collection also restarts the ten-second block on the
        ' Requested setters.
        If _Connect And _Run Then
            dtAllowSubmitFreq = DateTime.Now
        Else

        End If

        _LastConnect = _Connect
        ' Updated after the checks, so the next call compares against this call's Run value.
        _LastRun = _Run

    End Sub

    Private WithEvents _FrequencyItemsApplication As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItemsApplication As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsApplication
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsApplication IsNot value Then
                _FrequencyItemsApplication = value

                ' StoreRecovery saves cStatic.FrequencyItemsApplication, so this mirror is how the
                ' current application sets reach slot 0 of the recovery record.
                cStatic.FrequencyItemsApplication = _FrequencyItemsApplication

                UpdateConnectAndRun()

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private WithEvents _FrequencyItemsSolratix As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItemsSolratix As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsSolratix
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsSolratix IsNot value Then
                _FrequencyItemsSolratix = value

                ' Likewise feeds slot 1 of the recovery record through
                ' cStatic.FrequencyItemsSolratix.
                cStatic.FrequencyItemsSolratix = _FrequencyItemsSolratix

                UpdateConnectAndRun()

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private WithEvents _FrequencyItemsApplicationOut As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItemsApplicationOut As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsApplicationOut
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            ' Filled by LoadEventHelper_SettingLoadRequest; unlike the input collections, the
            ' output collections are not mirrored into cStatic and do not call
            ' UpdateConnectAndRun.
            If _FrequencyItemsApplicationOut IsNot value Then
                _FrequencyItemsApplicationOut = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private WithEvents _FrequencyItemsSolratixOut As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItemsSolratixOut As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsSolratixOut
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsSolratixOut IsNot value Then
                _FrequencyItemsSolratixOut = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

#End Region '/ Run & Connect

#Region " Fields "

    Private _LastRun As Boolean

    Private _LastConnect As Boolean

    Private _ClipperVisible As Boolean

    Private _GuiInfoPanel As clsGuiInfo

    Private _UserInfo As UserInfo2014ViewModelItem
    Public Property UserInfo As UserInfo2014ViewModelItem
        Get
            Return _UserInfo
        End Get
        Set(value As UserInfo2014ViewModelItem)
            If _UserInfo IsNot value Then
                _UserInfo = value
                ' A user counts as available only when set and when its name has no "#"; Nothing
                ' or a name containing "#" gives False.
                If _UserInfo IsNot Nothing AndAlso _UserInfo.GetName.Contains("#") = False Then
                    UserIsAvailable = True
                Else

                    UserIsAvailable = False
                End If


                ' Nothing leaves the previous detail-page user in cStatic.
                If _UserInfo IsNot Nothing Then
                    cStatic.UserItemForDetailPage = _UserInfo

                End If

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _UserIsAvailable As Boolean
    Public Property UserIsAvailable As Boolean
        Get
            Return _UserIsAvailable
        End Get
        Set(value As Boolean)
            If _UserIsAvailable <> value Then
                _UserIsAvailable = value

                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _DoSaveApplication As Boolean = False
    Public Property DoSaveApplication As Boolean
        Get
            Return _DoSaveApplication
        End Get
        Set(value As Boolean)
            If _DoSaveApplication <> value Then
                _DoSaveApplication = value
                ' Acts as a pulse: True adds an application entry, saves user data and starts a
                ' background thread that sets the flag back to False after five seconds. Setting
                ' True again while it is already True does nothing, so repeated presses within
                ' that time save only once.
                If _DoSaveApplication Then


                    'add to application list
                    cStatic.PageFrequencySets.AddApplication()

                    cStatic.PageFrequencySets.SaveUserData(False)


                    Dim WorkerObject As New Thread(New ThreadStart(AddressOf ThDoSaveApplicationOff))
                    WorkerObject.IsBackground = True
                    WorkerObject.Priority = ThreadPriority.Lowest
                    WorkerObject.Start()
                End If


                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Sub ThDoSaveApplicationOff()
        ' Resets through the property so the change notification is raised, here from the worker
        ' thread.
        Thread.Sleep(5000)
        DoSaveApplication = False

    End Sub

    Private _DoSaveSolratix As Boolean = False
    Public Property DoSaveSolratix As Boolean
        Get
            Return _DoSaveSolratix
        End Get
        Set(value As Boolean)
            If _DoSaveSolratix <> value Then
                _DoSaveSolratix = value

                ' Same five-second pulse as DoSaveApplication, adding a SOLRATIX entry instead.
                If _DoSaveSolratix Then

                    cStatic.PageFrequencySets.AddSolratix()

                    cStatic.PageFrequencySets.SaveUserData(False)

                    Dim WorkerObject As New Thread(New ThreadStart(AddressOf ThDoSaveSolratixOff))
                    WorkerObject.IsBackground = True
                    WorkerObject.Priority = ThreadPriority.Lowest
                    WorkerObject.Start()
                End If


                Call OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Sub ThDoSaveSolratixOff()
        Thread.Sleep(5000)
        DoSaveSolratix = False

    End Sub



    ''' <summary>
    ''' DispatcherTimer ticks on the thread that created it; UpdateConnectAndRun starts it and its
    ''' own Tick handler stops it.
    ''' </summary>
    Private WithEvents TmrRecover As New DispatcherTimer

    Private _RecoverTimeStart As DateTime

#End Region '/ Fields

#Region " Recovery "

    Public Sub StoreRecovery()
        ' Only the first user whose LastName is "#Recover#" is used.
        Dim fRecover As UserInfo2014ViewModelItem = (From fU As UserInfo2014ViewModelItem In cStatic.Database.Users Where fU.LastName = "#Recover#").Select(Function(fU) fU).FirstOrDefault

        ' Created on the first store with system values and saved at once, so the record exists
        ' before the slots are filled.
        If fRecover Is Nothing Then
            Dim tmp = cStatic.Database.Add

            tmp.Nickname = "#SYSTEM#"
            tmp.LastName = "#Recover#"
            tmp.DateCreated = DateTime.Now
            tmp.DateModified = DateTime.Now
            tmp.Active = True
            tmp.BitmapDataString1 = "[#SYSTEM#]"
            tmp.ActiveAdmin = True
            tmp.Permission = 99999

            fRecover = tmp
            fRecover.Save()
        End If


        ' An inactive recovery record is left untouched, so nothing is stored.
        If fRecover.Active Then
            ' Slots are created only when missing; an existing record keeps its models and just
            ' gets the current frequency sets.
            If fRecover.FrequencyModels.Items.Count < 1 Then
                Dim mdl1 As New SimpleDataViewModel
                mdl1.Title = "Application"

                fRecover.FrequencyModels.Items.Add(mdl1)
            End If
            ' Slot order is fixed: 0 holds the application sets, 1 the SOLRATIX sets. RestoreRecovery
            ' reads them by the same positions.
            fRecover.FrequencyModels.Items(0).FrequencyItems = cStatic.FrequencyItemsApplication


            If fRecover.FrequencyModels.Items.Count < 2 Then
                Dim mdl2 As New SimpleDataViewModel
                mdl2.Title = "SOLRATIX"
                ' IsSolratixConverter recognises this model by the "SOLRATIX" tag, not by its title.
                mdl2.AddTag("SOLRATIX")

                fRecover.FrequencyModels.Items.Add(mdl2)
            End If
            fRecover.FrequencyModels.Items(1).FrequencyItems = cStatic.FrequencyItemsSolratix

            ' Saved again after the slots are assigned; the earlier save only covers a newly
            ' created record.
            fRecover.Save()
        End If


    End Sub

    ''' <summary>
    ''' Returns True only when an active recovery record with at least two slots was found and
    ''' loaded; False tells TmrRecover_Tick to try again. Cursor changes are wrapped separately, so
    ''' a missing main window cannot stop the restore.
    ''' </summary>
    Private Function RestoreRecovery() As Boolean
        Dim hasItems As Boolean = False

        Try
            Application.Current.MainWindow.Cursor = System.Windows.Input.Cursors.Wait
        Catch ex As Exception

        End Try


        Try
        ' Lookup errors are not caught here. They pass through the Finally, which still resets the
        ' cursor, and reach TmrRecover_Tick.
        Dim fRecover As UserInfo2014ViewModelItem = (From fU As UserInfo2014ViewModelItem In cStatic.Database.Users Where fU.LastName = "#Recover#").Select(Function(fU) fU).FirstOrDefault

        If fRecover IsNot Nothing Then
            If fRecover.Active Then
                ' Fewer than two slots counts as nothing restored, so the timer retries. With both
                ' slots present, the application slot loads first and the SOLRATIX slot second,
                ' and only that second load changes the requested range.
                If fRecover.FrequencyModels.Items.Count >= 2 Then
                    'items(0)
                    LoadEventHelper_SettingLoadRequest(fRecover.FrequencyModels.Items(0).FrequencyItems, False)

                    'items(1)
                    LoadEventHelper_SettingLoadRequest(fRecover.FrequencyModels.Items(1).FrequencyItems, True)

                    hasItems = True
                Else

                End If
            Else

            End If
        End If

        Finally
        Try
            Application.Current.MainWindow.Cursor = Nothing
        Catch ex As Exception

        End Try
        End Try
        Return hasItems
    End Function

    Private Sub TmrRecover_Tick(sender As Object, e As EventArgs) Handles TmrRecover.Tick
        ' Stopped before the restore so a slow database read cannot cause overlapping ticks. It is
        ' restarted only after a failed attempt less than thirty seconds after Run went on. An
        ' exception ends the retries, because the timer stays stopped.
        TmrRecover.Stop()

        Try
            If Not RestoreRecovery() Then

                If DateTime.Now.Subtract(_RecoverTimeStart).TotalSeconds < 30 Then
                    TmrRecover.Start()
                End If

            End If
        Catch ex As Exception
        End Try


    End Sub

#End Region '/ Recovery

#Region " Events "

    ''' <summary>
    ''' Shared by all instances; WindowInstance sets it to False whenever it builds a new window.
    ''' </summary>
    Public Shared PageOverviewLoaded As Boolean

    Private Sub _Window_UserChanged(Usr As UserInfo2014ViewModelItem) Handles _Window.UserChanged
        ' Assigned first, so UserIsAvailable and the detail-page user are updated before the title
        ' is sent.
        UserInfo = Usr

        Dim wTitle As String = ""

        If Usr IsNot Nothing Then
            wTitle = Usr.GetName
            ' Long names are cut to 17 characters plus "...", 20 in all: a 25-character name shows
            ' its first 17 characters and the ellipsis, while a name of exactly 20 characters
            ' stays whole.
            If wTitle.Length > 20 Then
                wTitle = wTitle.Substring(0, 17) & "..."
            End If
        End If

        OnSendMessage(Me, "SETMAINWINDOWTITLE", "UserManager", wTitle, Nothing)

        ' Removing before adding keeps a single subscription however many times the user changes.
        RemoveHandler cStatic.PageFrequencySets.GetSoftwareTitle, AddressOf PageFrequencySets_GetSoftwareTitle
        AddHandler cStatic.PageFrequencySets.GetSoftwareTitle, AddressOf PageFrequencySets_GetSoftwareTitle

    End Sub

    Private Sub _FrequencyItemsApplicationOut_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItemsApplicationOut.CollectionChanged

    End Sub

    Private Sub PageFrequencySets_GetSoftwareTitle(ByRef value As String)
        ' Answers the title request by sending GETMAINWINDOWTITLE with the caller's value as the
        ' last argument.
        OnSendMessage(Me, "GETMAINWINDOWTITLE", "", "", value)
    End Sub

#End Region '/ Events

End Class
