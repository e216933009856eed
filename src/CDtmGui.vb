' Connects a data server to an ActiveX-hosted GUI control. Events from the data server arrive
' through GUIEvent and pass through DtmGUIEvent or DtmSyncGUIEvent, which either run
' DoDtmGUISyncEvent at once or marshal it onto the control's thread through two call queues.
' DoDtmGUISyncEvent then hands each event type to the control, the mirror or the data server.
' InitializeGUI must run first, because events other than GuiExit are dropped until the
' initialized flag in m_GuiControlState is set; it also locks data and registers this object as an
' observer, and TerminateGUI undoes those steps. Action-area buttons drive apply, undo and close
' through ActionUpdateGUI, CanClose and ApplyToDataSourceRequest, which may ask the user through
' dialogs, and GetStatusBarData fills localized texts into status bar panels 0 to 7.
Imports System.Windows.Forms
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.Remoting

''' <summary>
''' Acts as a mediator colleague of the ActiveX interface and as a GUI observer registered with the
''' data server, so it both receives data-server events and forwards control updates.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmGui : Inherits CGUILessColleague : Implements IGUIObserver

    ''' <summary>
    ''' Has the same signature as DoDtmGUISyncEvent, so that method can be queued or invoked on the
    ''' control's thread through either call queue with an event and its parameter.
    ''' </summary>
    Private Delegate Function GUISyncEventDelegate(ByVal aEvent As IGUIObserver.GuiManEventType, ByVal aEventParameter As Object) As Object
    ''' <summary>
    ''' Holds the ActiveX interface, the GUI control, the initialized flag and the data lock, which
    ''' every event handler and the teardown path consult.
    ''' </summary>
    Private m_GuiControlState As CDtmGuiState
    ''' <summary>
    ''' Decides per event type whether the event must always be queued asynchronously, even when the
    ''' caller is already on the control's thread.
    ''' </summary>
    Private m_DtmGuiEvents As CDtmGuiEvents

    Private m_Tracer As CMethodTracer = Nothing
    Private m_DataServer As IGUIDataServer = Nothing
    Private m_Mirror As IGUIMirror = Nothing
    Private m_DataState As IGUIDataState = Nothing

    ''' <summary>
    ''' Holds fire-and-forget calls for DtmGUIEvent; it is flushed before any direct or synchronous
    ''' call so that earlier events run first.
    ''' </summary>
    Private m_AsyncCallQueue As CDelegateAsyncCallQueue = Nothing
    ''' <summary>
    ''' Used only by DtmSyncGUIEvent, for calls whose return value is needed, such as the GuiInit
    ''' and GuiExit results.
    ''' </summary>
    Private m_SyncCallQueue As CDelegateSyncCallQueue = Nothing

    ''' <summary>
    ''' Both call queues marshal through actX.SynchronizeInvoke.
    ''' </summary>
    Public Sub New(ByVal aDataServer As IGUIDataServer, ByVal aTracer As CMethodTracer, ByVal actX As CDtmActiveXInterface)
        MyBase.New()

        m_Tracer = aTracer

        m_DataServer = aDataServer
        ' Mirror and data state are read once here and reused for the object's lifetime, so later
        ' changes to the server's properties are not picked up.
        m_Mirror = aDataServer.Mirror
        m_DataState = aDataServer.DataState

        ' The function call is resolved from the control's own FunctionCall, which binds this
        ' state object to one function of the data server.
        m_GuiControlState = New CDtmGuiState(actX, _
                                             aDataServer.GetFunctionCall(CType(actX, IGUIControl).FunctionCall))
        m_DtmGuiEvents = New CDtmGuiEvents()

        m_AsyncCallQueue = New CDelegateAsyncCallQueue(AddressOf actX.SynchronizeInvoke)
        m_SyncCallQueue = New CDelegateSyncCallQueue(AddressOf actX.SynchronizeInvoke)

        ' The mediator is assigned last, after both queues exist, so any mediator traffic that
        ' reaches this colleague finds them ready.
        MyBase.IGUIColleague_Mediator = actX

    End Sub

    ''' <summary>
    ''' Tears down in an order that mirrors InitializeGUI; aInvokeId is passed unchanged to the data
    ''' server's OnTerminateGUI.
    ''' </summary>
    Public Sub TerminateGUI(ByVal aInvokeId As String)

        ' Pending queued events are dropped first, so none of them runs against the control after
        ' unlocking and deregistration.
        m_AsyncCallQueue.Clear()

        ' Read before unlocking and deregistering, so the value handed to OnTerminateGUI reflects
        ' the state before teardown.
        Dim isDeviceDatasource As Boolean = m_DataServer.IsDeviceDataSource()

        m_GuiControlState.UnlockData(m_DataState)

        MyBase.IGUIColleague_Mediator = Nothing

        ' Mirrors the conditional registration in InitializeGUI: the IgnoreDataSourceState
        ' observer exists only for FDT communication.
        If m_DataServer.Communicator.IsFdtCommunication() Then
            m_DataServer.DeregisterGuiObserver( _
                IGUIObserver.eControlingContext.IgnoreDataSourceState, _
                Me)
        End If

        m_DataServer.DeregisterGuiObserver( _
            IGUIObserver.eControlingContext.FollowDataSourceState, _
            Me)

        Me.Release()

        ' Called last, after this object is unhooked, so the data server finishes termination with
        ' no observer from this GUI still registered.
        m_DataServer.OnTerminateGUI( _
            isDeviceDatasource, _
            aInvokeId)
    End Sub

#Region " DtmGui: Private Functions (subs)"

    ' SYNCHRONIZED
    Private Sub CloseRequest(ByVal aCloseRequestedByActionArea As Boolean)

        Dim guiControl As IGUIControl = m_GuiControlState.GuiControl
        If guiControl Is Nothing Then Exit Sub
        guiControl.CloseRequestedByActionArea = aCloseRequestedByActionArea
        m_DataServer.CloseActiveXControlRequest( _
            guiControl.InvokeId)
    End Sub

    ' SYNCHRONIZED
    Private Sub DoApplyToDataSource()

        Dim guiControl As IGUIControl = m_GuiControlState.GuiControl
        If guiControl IsNot Nothing Then
            m_DataServer.SetDataSetModified(guiControl.FunctionId)
            m_Mirror.StopRecording(guiControl.InvokeId, _
                                   True, _
                                   False)
        End If

        ' The save request runs even without a control, so an apply still reaches the data server
        ' in that case.
        m_DataServer.DoSaveRequest()

        DtmGUIEvent(IGUIObserver.GuiManEventType.Apply)
    End Sub

    ' SYNCHRONIZED
    Private Sub UndoChanges()

        Dim guiControl As IGUIControl = m_GuiControlState.GuiControl

        If guiControl IsNot Nothing Then

            m_Mirror.RestoreRecorded(guiControl.InvokeId)
            m_Mirror.StopRecording(guiControl.InvokeId, _
                                   False, _
                                   False)
        End If
        DtmGUIEvent(IGUIObserver.GuiManEventType.Apply)
    End Sub

    ''' <summary>
    ''' Returns True only when a data server and a communicator exist, the connection state is
    ''' Connected and the communicator reports InProgress; every other case gives False.
    ''' </summary>
    Private Function CommunicationIsInProgress() As Boolean

        If m_DataServer Is Nothing Then Return False
        Dim Communicator As IGUICommunicator = m_DataServer.Communicator
        If Communicator Is Nothing Then Return False

        Dim comState As ConnectionStates = Communicator.CommState( _
                                                        False) ' do not allign communication registration

        If comState <> ConnectionStates.Connected Then

            Return False
        End If

        Return Communicator.CommunicationInProgressState = CommunicationInProgressStates.InProgress
    End Function

    ' Cyclic Refresh (CR)
    Private Function GetCyclicRefreshParameters(ByVal aEventParameter As Object, _
                                                ByRef aCyclicRefreshId As String, _
                                                ByRef aSuccess As Boolean, _
                                                ByRef aCyclicRefreshContinued As Boolean) As Boolean

        Dim parameterArray() As Object

        Try
            parameterArray = CType( _
                                aEventParameter, _
                                Object())
            aCyclicRefreshId = CType( _
                                parameterArray(0), _
                                String)
            aSuccess = CType( _
                                parameterArray(1), _
                                Boolean)
            aCyclicRefreshContinued = CType( _
                                parameterArray(2), _
                                Boolean)
        Catch ex As Exception
            ' Any failure, such as a Nothing parameter, an array shorter than three items or an
            ' element that cannot be converted, is caught and reported as False; output arguments
            ' already assigned keep their values.
            Return False
        End Try

        Return True
    End Function

    ' Cyclic Exchange (CE) /  Read Parameter
    Private Function GetDoneParameters(ByVal aEventParameter As Object, _
                                       ByRef aInvokeId As String, _
                                       ByRef aSuccess As Boolean) As Boolean

        Dim parameterArray() As Object

        Try
            parameterArray = CType( _
                                aEventParameter, _
                                Object())
            aInvokeId = CType( _
                                parameterArray(0), _
                                String)
            aSuccess = CType( _
                                parameterArray(1), _
                                Boolean)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ' Read/Write Parameter
    Private Function GetProcessProgressParameters(ByVal aEventParameter As Object, _
                                                  ByRef aInvokeId As String, _
                                                  ByRef aProcent As Short, _
                                                  ByRef aIsCyclic As Boolean) As Boolean

        Dim parameterArray() As Object

        Try
            parameterArray = CType( _
                                aEventParameter, _
                                Object())
            aInvokeId = CType( _
                                parameterArray(0), _
                                String)
            ' A value outside the Short range, such as 40000, throws an overflow that the catch
            ' turns into a False result, so no progress is shown for that event.
            aProcent = CType( _
                                parameterArray(1), _
                                Short)
            aIsCyclic = CType( _
                                parameterArray(2), _
                                Boolean)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Fills the eight configured states of panel 0. Each state gets a text and a tooltip made of
    ''' the heading text, a colon and a line break, then the state-specific text.
    ''' </summary>
    Private Sub GetStatusBarConnectionData(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panelConnectionState As Controls.StatusBar.CPanel

        Dim cToolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbCnsStateToolTip") & cHeadingSeparator

        panelConnectionState = aStatusBar.Panel(0)
        ' A status bar without this panel is skipped silently; the other panel fillers behave the
        ' same way.
        If panelConnectionState Is Nothing Then Exit Sub

        With panelConnectionState.ConfiguredStates(0)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsNoneTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsNoneToolTip")
        End With
        With panelConnectionState.ConfiguredStates(1)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsConnectingTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsConnectingToolTip")
        End With
        With panelConnectionState.ConfiguredStates(2)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsValidatingTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsValidatingToolTip")
        End With
        With panelConnectionState.ConfiguredStates(3)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsValidConnectedTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsValidConnectedToolTip")
        End With
        With panelConnectionState.ConfiguredStates(4)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsInvalidConnectedTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsInvalidConnectedToolTip")
        End With
        With panelConnectionState.ConfiguredStates(5)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsDisconnectingTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsDisconnectingToolTip")
        End With
        With panelConnectionState.ConfiguredStates(6)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsDisconnectedTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsDisconnectedToolTip")
        End With
        With panelConnectionState.ConfiguredStates(7)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbCnsDisturbedTxt")
            .ToolTipText = cToolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbCnsDisturbedToolTip")
        End With
    End Sub

    ''' <summary>
    ''' Panel 1 has two states and sets tooltips only. State 0 shows the bare heading, while state 1
    ''' adds the separator and the in-progress detail.
    ''' </summary>
    Private Sub GetStatusBarCommunicationInProgressData(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbCipsStateToolTip")

        panel = aStatusBar.Panel(1)
        If panel Is Nothing Then Exit Sub

        panel.ConfiguredStates(0).ToolTipText = toolTipLine1

        panel.ConfiguredStates(1).ToolTipText = toolTipLine1 _
            & cHeadingSeparator & Me.m_DataServer.GetLanguageText("GuiSbCipsInProgressToolTip")
    End Sub

    ''' <summary>
    ''' Fills the eleven configured states of panel 2, one per data-source combination, using the
    ''' same heading, separator and detail pattern as the connection panel.
    ''' </summary>
    Private Sub GetStatusBarDataSourceData(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbDssStateToolTip") & cHeadingSeparator

        panel = aStatusBar.Panel(2)
        If panel Is Nothing Then Exit Sub

        With panel.ConfiguredStates(0)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssNoneTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssNoneToolTip")
        End With
        With panel.ConfiguredStates(1)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssInitialTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssInitialToolTip")
        End With
        With panel.ConfiguredStates(2)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssInitialLockedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssInitialLockedToolTip")
        End With
        With panel.ConfiguredStates(3)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetToolTip")
        End With
        With panel.ConfiguredStates(4)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedToolTip")
        End With
        With panel.ConfiguredStates(5)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDeviceTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDeviceToolTip")
        End With
        With panel.ConfiguredStates(6)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDeviceLockedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDeviceLockedToolTip")
        End With
        With panel.ConfiguredStates(7)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetDeviceTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetDeviceToolTip")
        End With
        With panel.ConfiguredStates(8)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedDeviceTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedDeviceToolTip")
        End With
        With panel.ConfiguredStates(9)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetDeviceLockedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetDeviceLockedToolTip")
        End With
        With panel.ConfiguredStates(10)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedDeviceLockedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbDssDatasetLockedDeviceLockedToolTip")
        End With
    End Sub

    ''' <summary>
    ''' Fills the five configured states of panel 3, the instance dataset, with texts and headed
    ''' tooltips.
    ''' </summary>
    Private Sub GetStatusBarInstanceDataSet(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbIdsStateToolTip") & cHeadingSeparator

        panel = aStatusBar.Panel(3)
        If panel Is Nothing Then Exit Sub

        With panel.ConfiguredStates(0)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbIdsNoneTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbIdsNoneToolTip")
        End With
        With panel.ConfiguredStates(1)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbIdsInitialTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbIdsInitialToolTip")
        End With
        With panel.ConfiguredStates(2)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbIdsAllDataLoadedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbIdsAllDataLoadedToolTip")
        End With
        With panel.ConfiguredStates(3)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbIdsValidModifiedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbIdsValidModifiedToolTip")
        End With
        With panel.ConfiguredStates(4)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbIdsInvalidModifiedTxt")
            .ToolTipText = toolTipLine1 _
                & Me.m_DataServer.GetLanguageText("GuiSbIdsInvalidModifiedToolTip")
        End With
    End Sub

    ''' <summary>
    ''' Panel 4 has two tooltip-only states: state 0 shows the bare heading, and state 1 adds the
    ''' separator and the modified-in-device detail.
    ''' </summary>
    Private Sub GetStatusBarModifiedInDevice(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbMidStateToolTip")

        panel = aStatusBar.Panel(4)
        If panel Is Nothing Then Exit Sub

        panel.ConfiguredStates(0).ToolTipText = toolTipLine1

        panel.ConfiguredStates(1).ToolTipText = toolTipLine1 _
            & cHeadingSeparator & Me.m_DataServer.GetLanguageText("GuiSbMidModifiedInDeviceToolTip")
    End Sub

    ''' <summary>
    ''' Panel 5 follows the same two-state tooltip pattern for direct mode.
    ''' </summary>
    Private Sub GetStatusBarDirectMode(ByVal aStatusBar As IGUIStatusBar)

        Dim cHeadingSeparator As String = ":" & Environment.NewLine

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbDmsStateToolTip")

        panel = aStatusBar.Panel(5)
        If panel Is Nothing Then Exit Sub

        panel.ConfiguredStates(0).ToolTipText = toolTipLine1

        panel.ConfiguredStates(1).ToolTipText = toolTipLine1 _
            & cHeadingSeparator & Me.m_DataServer.GetLanguageText("GuiSbDmsDirectModeActiveToolTip")
    End Sub

    ''' <summary>
    ''' Panel 6 gets only a tooltip on its first state, with no separator or detail text.
    ''' </summary>
    Private Sub GetStatusBarDeviceDiagnosis(ByVal aStatusBar As IGUIStatusBar)

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbDdStateToolTip")
        Dim panel As Controls.StatusBar.CPanel = aStatusBar.Panel(6)
        If panel Is Nothing Then Exit Sub

        panel.ConfiguredStates(0).ToolTipText = toolTipLine1
    End Sub

    ''' <summary>
    ''' Panel 7 gets one text per user role for its six states; every state shares the same heading
    ''' tooltip with no separator.
    ''' </summary>
    Private Sub GetStatusBarUserRoleData(ByVal aStatusBar As IGUIStatusBar)

        Dim panel As Controls.StatusBar.CPanel

        Dim toolTipLine1 As String = Me.m_DataServer.GetLanguageText("GuiSbUsrStateToolTip")

        panel = aStatusBar.Panel(7)
        If panel Is Nothing Then Exit Sub

        With panel.ConfiguredStates(0)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrObserverTxt")
            .ToolTipText = toolTipLine1
        End With
        With panel.ConfiguredStates(1)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrOperatorTxt")
            .ToolTipText = toolTipLine1
        End With
        With panel.ConfiguredStates(2)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrMaintenanceTxt")
            .ToolTipText = toolTipLine1
        End With
        With panel.ConfiguredStates(3)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrPlanningEngineerTxt")
            .ToolTipText = toolTipLine1
        End With
        With panel.ConfiguredStates(4)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrAdministratorTxt")
            .ToolTipText = toolTipLine1
        End With
        With panel.ConfiguredStates(5)
            .Text = Me.m_DataServer.GetLanguageText("GuiSbUsrOEMTxt")
            .ToolTipText = toolTipLine1
        End With
    End Sub

#End Region

#Region " DtmGui: IGUIColleague Overrides "

    ''' <summary>
    ''' Only the value-changed event causes a control update; every other id is reported as
    ''' succeeded without any action.
    ''' </summary>
    Protected Overrides Function IGUIColleague_UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult

        If aEventData.EventId <> Controls.CGUIControl.ValueChangedEventId Then
            Return CGUIEventData.eResult.Succeeded
        End If

        ' Routed through DtmGUIEvent rather than called directly, so the update is marshaled to
        ' the control's thread and a ControlUpdate already waiting in the queue is not queued
        ' twice.
        DtmGUIEvent(IGUIObserver.GuiManEventType.ControlUpdate)

        Return CGUIEventData.eResult.Succeeded
    End Function

#End Region

#Region " DtmGUI: Private Tmf functions (both subs and funcs) "

    ''' <summary>
    ''' Runs on the control's thread, either directly or through a call queue. GuiInit and GuiExit
    ''' are handled first, whatever the initialized flag; every other event is ignored until the
    ''' control is initialized.
    ''' </summary>
    Protected Function DoDtmGUISyncEvent(ByVal aEvent As IGUIObserver.GuiManEventType, _
                                         Optional ByVal aEventParameter As Object = Nothing) As Object

        ' Both values are read once per call; the GuiExit check, close requests and completion
        ' handlers below dereference guiControl without a Nothing check.
        Dim actX As CDtmActiveXInterface = m_GuiControlState.ActiveXInterface
        Dim guiControl As IGUIControl = m_GuiControlState.GuiControl

        Select Case aEvent

            Case IGUIObserver.GuiManEventType.GuiInit

                ' Locally the init result is returned for DtmSyncGUIEvent to pass back to
                ' InitializeGUI; in the remote case it is only stored and Nothing is returned,
                ' since the remote path queues the call and reads no result.
                If Not m_DataServer.IsRemote Then
                    m_GuiControlState.IsInitialized = actX.InitGUIControl(m_DataServer)
                    Return m_GuiControlState.IsInitialized
                Else
                    m_GuiControlState.IsInitialized = actX.InitGUIControl(m_DataServer)
                    Return Nothing
                End If

            Case IGUIObserver.GuiManEventType.GuiExit

                ' An exit that names a different invoke id is refused with a warning and False,
                ' leaving this control initialized; with no parameter, the check is skipped.
                If aEventParameter IsNot Nothing AndAlso _
                   guiControl.InvokeId <> aEventParameter.ToString() Then
                    m_Tracer.ReportMessage("CDtmGui.DoDtmGUISyncEvent GuiManEventType.GuiExit: Not matching InvokeID {" & _
                                           aEventParameter.ToString() & _
                                           "}", ITracer.RTSeverity.Warning)
                    Return False
                End If

                If Not m_DataServer.IsRemote Then

                    ' AllowFinalPrepareToRelease is called before ExitGUIControl in both branches.
                    ' The initialized flag is cleared only when the exit succeeds, so a failed
                    ' exit leaves later events active.
                    actX.AllowFinalPrepareToRelease()
                    If actX.ExitGUIControl() Then
                        m_GuiControlState.IsInitialized = False
                        Return True
                    Else
                        Return False
                    End If
                Else
                    actX.AllowFinalPrepareToRelease()
                    If actX.ExitGUIControl Then
                        m_GuiControlState.IsInitialized = False
                    End If
                    Return Nothing
                End If

        End Select

        ' Do not disturb Windows before inInitializing!
        If Not m_GuiControlState.IsInitialized Then
            Return Nothing
        End If

        Select Case aEvent

            Case IGUIObserver.GuiManEventType.GuiEnable
                actX.GuiEnable()

            Case IGUIObserver.GuiManEventType.GuiDisable
                actX.GuiDisable()

            Case IGUIObserver.GuiManEventType.GuiLock
                actX.GuiLock()

            ' No action is taken here; the GUI is unlocked through the enableHMI event.
            Case IGUIObserver.GuiManEventType.GuiUnLock

            Case IGUIObserver.GuiManEventType.FailedToLock
                ' After a lock attempt fails, the user is asked with Yes as the default; Yes
                ' raises enableHMI, which unlocks the GUI and retries the data lock.
                Dim message As String = m_DataServer.GetLanguageText("Dtm.Dialog.LockAfterForeignUnlock")
                Dim Environment As IGUIAppEnvironment = m_Mirror.Environment
                Dim mbr As DialogResult = Environment.DisplayMessage( _
                                                            message, _
                                                            String.Empty, _
                                                            MessageBoxButtons.YesNo, _
                                                            MessageBoxIcon.Question, _
                                                            MessageBoxDefaultButton.Button1, _
                                                            Nothing, _
                                                            Nothing)

                If mbr = DialogResult.Yes Then
                    ' Goes through DtmGUIEvent, so it may be queued and run after this handler
                    ' returns rather than within it.
                    DtmGUIEvent(IGUIObserver.GuiManEventType.enableHMI)
                End If

            Case IGUIObserver.GuiManEventType.enableHMI
                actX.GuiUnLock()

                ' If the data lock still cannot be taken, the GUI is locked again through GuiLock,
                ' leaving it locked as before.
                If Not m_GuiControlState.LockData(m_DataState) Then
                    DtmGUIEvent(IGUIObserver.GuiManEventType.GuiLock)
                End If

            Case IGUIObserver.GuiManEventType.Apply
                ' States are updated on this thread at once, while the control refresh goes
                ' through DtmGUIEvent so it can be merged with a ControlUpdate already queued.
                UpdateGUIStates()  ' enable/disable functioncall
                DtmGUIEvent(IGUIObserver.GuiManEventType.ControlUpdate) ' update GUI with new states

            Case IGUIObserver.GuiManEventType.GuiCloseRequest
                ' Same prepare step as GuiExit, followed by a close request to the data server for
                ' this control's invoke id.
                actX.AllowFinalPrepareToRelease()
                m_DataServer.CloseActiveXControlRequest( _
                    guiControl.InvokeId)

            Case IGUIObserver.GuiManEventType.ValidateHmi
                actX.ValidateGUIControl()

            Case IGUIObserver.GuiManEventType.GuiIntervalCanceled
                ' A parameter that cannot be parsed leaves these defaults and skips the whole
                ' branch without any trace.
                Dim cyclicRefreshId As String = String.Empty
                Dim cyclicRefreshSuccess As Boolean = False
                Dim cyclicRefreshContinued As Boolean = False

                If GetCyclicRefreshParameters(aEventParameter, _
                                              cyclicRefreshId, _
                                              cyclicRefreshSuccess, _
                                              cyclicRefreshContinued) Then

                    ' Only refresh ids the control recognizes are handled; others are ignored.
                    If actX.IsValidCyclicRefreshId(cyclicRefreshId) Then

                        ' Disable Mirror; SetGuiInterval... enables it again

                        If cyclicRefreshSuccess Then
                            ' Recording is stopped with the GUI node id and (True, True) only on
                            ' success, before GuiCyclicRefresh runs with the continued flag, then
                            ' the control and the GUI states are refreshed.
                            m_Mirror.StopRecording(actX.GetGuiNodeId, _
                                                   True, _
                                                   True)
                        End If

                        actX.GuiCyclicRefresh(cyclicRefreshContinued, _
                                              cyclicRefreshId)
                        actX.UpdateGUIControl(True)
                        UpdateGUIStates()
                    End If
                End If

            Case IGUIObserver.GuiManEventType.DoneCyclicExchange
                actX.UpdateGUIControl(True)
            Case IGUIObserver.GuiManEventType.DoneEnterExitSuppressAlarmMode
                ' CBool of Nothing gives False, so a missing parameter is treated as failure and
                ' only the control update runs.
                Dim success As Boolean = CBool(aEventParameter)
                If success Then
                    m_Mirror.StopRecording(guiControl.InvokeId, _
                                           True, _
                                           False)
                End If
                actX.UpdateGUIControl(True)
            Case IGUIObserver.GuiManEventType.DoneEnterExitServiceMode
                Dim success As Boolean = CBool(aEventParameter)

                If success Then
                    m_Mirror.StopRecording(guiControl.InvokeId, _
                                           True, _
                                           False)
                End If
                actX.UpdateGUIControl(True)

            Case IGUIObserver.GuiManEventType.DoneReadNodeParameter
                Dim invokeId As String = String.Empty
                Dim success As Boolean = False

                If GetDoneParameters(aEventParameter, _
                                     invokeId, _
                                     success) Then

                    ' Completion ids are matched by prefix: a completion id that begins with this
                    ' control's invoke id belongs to it, and any other id is ignored.
                    If invokeId.StartsWith(guiControl.InvokeId) Then
                        ' Recording is stopped for the completion id only when the control accepts
                        ' the completion and the operation succeeded. A rejected completion is
                        ' traced as an exception and the control is not updated.
                        If actX.SetGUIDoneReadNodeParameter(invokeId) Then
                            If success Then
                                m_Mirror.StopRecording(invokeId, _
                                                       True, _
                                                       False)
                            End If
                            actX.UpdateGUIControl(True)
                        Else
                            m_Tracer.ReportMessage("CDtmGui.DtmGUISyncEvent; Case IGUIObserver.GuiManEventType.DoneReadNodeParameter: SetGUIDoneReadNodeParameter returned False ", ITracer.RTSeverity.Exception)
                        End If
                    End If
                End If

            Case IGUIObserver.GuiManEventType.DoneWriteNodeParameter
                Dim invokeId As String = String.Empty
                Dim success As Boolean = False

                If GetDoneParameters(aEventParameter, _
                                     invokeId, _
                                     success) Then

                    ' Same handling as the read completion, using the write-node setter.
                    If invokeId.StartsWith(guiControl.InvokeId) Then
                        If actX.SetGUIDoneWriteNodeParameter(invokeId) Then
                            If success Then
                                m_Mirror.StopRecording(invokeId, _
                                                       True, _
                                                       False)
                            End If
                            actX.UpdateGUIControl(True)
                        Else
                            m_Tracer.ReportMessage("CDtmGui.DtmGUISyncEvent; Case IGUIObserver.GuiManEventType.DoneWriteNodeParameter: SetGUIDoneWriteNodeParameter returned False ", ITracer.RTSeverity.Exception)
                        End If
                    End If
                End If

            Case IGUIObserver.GuiManEventType.DoWriteParameters
                actX.SetGUIDoWriteParameter()

            Case IGUIObserver.GuiManEventType.DoneWriteParameter
                Dim invokeId As String = String.Empty
                Dim success As Boolean = False

                If GetDoneParameters(aEventParameter, _
                                     invokeId, _
                                     success) Then

                    If invokeId.StartsWith(guiControl.InvokeId) Then
                        If actX.SetGUIDoneWriteParameter(invokeId) Then
                            If success Then
                                m_Mirror.StopRecording(invokeId, _
                                                       True, _
                                                       False)
                            End If
                            actX.UpdateGUIControl(True)
                        Else
                            m_Tracer.ReportMessage("CDtmGui.DtmGUISyncEvent; Case IGUIObserver.GuiManEventType.DoneWriteParameter: SetGUIDoneWriteParameter returned False ", ITracer.RTSeverity.Exception)
                        End If
                    Else ' reset write state to 'Connected'
                        actX.SetGUIDoneWriteParameter(String.Empty)
                    End If
                End If

            Case IGUIObserver.GuiManEventType.SetGUICommunicationInProgressState

                Dim IsInProgress As Boolean

                ' A boxed Boolean parameter wins; otherwise, as when UpdateGUIStates raises this
                ' event with no parameter, the state is read from the communicator.
                If aEventParameter IsNot Nothing AndAlso aEventParameter.GetType Is GetType(Boolean) Then
                    IsInProgress = DirectCast(aEventParameter, Boolean)
                Else
                    IsInProgress = CommunicationIsInProgress()
                End If

                If IsInProgress Then
                    actX.SetGUICommunicationInProgressState(CommunicationInProgressStates.InProgress)
                Else
                    actX.SetGUICommunicationInProgressState(CommunicationInProgressStates.NotInProgress)
                End If

            Case IGUIObserver.GuiManEventType.SetGUICommunicationState
                Dim enabled As Boolean
                ' The control's communication flag follows whether the communicator uses FDT
                ' communication.
                enabled = m_DataServer.Communicator.IsFdtCommunication()
                actX.SetGUICommunication(enabled)

                ' The IgnoreDataSourceState observer registration changes only when a Boolean
                ' parameter accompanies the event, so the parameterless call from UpdateGUIStates
                ' leaves registration as it is.
                If aEventParameter IsNot Nothing AndAlso aEventParameter.GetType Is GetType(Boolean) Then

                    If enabled Then
                        m_DataServer.RegisterGuiObserver( _
                            IGUIObserver.eControlingContext.IgnoreDataSourceState, _
                            Me)

                    Else
                        m_DataServer.DeregisterGuiObserver( _
                            IGUIObserver.eControlingContext.IgnoreDataSourceState, _
                            Me)
                    End If
                End If
                ' CommunicationInProgress defaults to false!
                If Not enabled Then
                    actX.SetGUICommunicationInProgressState(CommunicationInProgressStates.NotInProgress)
                End If

            Case IGUIObserver.GuiManEventType.SetGUIConnectionState

                Dim validate As Boolean = False
                Dim comState As ConnectionStates

                If aEventParameter IsNot Nothing Then
                    ' The parameter must be a boxed Boolean, since DirectCast throws for any other
                    ' type; with no parameter validate stays False.
                    validate = DirectCast(aEventParameter, Boolean)
                End If

                comState = m_DataServer.Communicator.CommState(validate)

                actX.SetGUIConnenctionState(comState)

            Case IGUIObserver.GuiManEventType.SetGUIDataSourceState
                actX.SetGUIDataSourceState(m_DataState.DataSourceState)

            Case IGUIObserver.GuiManEventType.SetGUIInstanceDataSetState
                actX.SetGUIInstanceDataSetState(m_DataState.InstanceDataSetState)

            Case IGUIObserver.GuiManEventType.SetGUIUserLevel
                ' Ends the Select when no ActiveX interface is present.
                If actX Is Nothing Then Exit Select

                Dim userParams As Integer()
                Dim userLevel As UserRoleStates
                Dim userGroup As Integer
                ' Expects an Integer array where item 0 is cast to UserRoleStates and item 1 is
                ' the group, as built by UpdateGUIStates.
                userParams = CType( _
                                aEventParameter, _
                                Integer())
                userLevel = CType( _
                                userParams(0), _
                                UserRoleStates)
                userGroup = userParams(1)

                actX.SetGUIUserLevel( _
                    userLevel, _
                    userGroup)

            Case IGUIObserver.GuiManEventType.SetGUIProcessProgress
                Dim invokeId As String = String.Empty
                ' The initial value -1 is used only if parsing fails partway, in which case the
                ' call below is skipped anyway.
                Dim procent As Short = -1
                Dim isCyclic As Boolean = False

                If GetProcessProgressParameters(aEventParameter, _
                                                invokeId, _
                                                procent, _
                                                isCyclic) Then

                    actX.SetGUIProcessProgress(invokeId, _
                                               procent, _
                                               isCyclic)
                End If

            Case IGUIObserver.GuiManEventType.GuiLanguageChanged
                ' The parameter must be a boxed Integer, or DirectCast throws.
                actX.SetLanguage(DirectCast(aEventParameter, Integer))

            Case IGUIObserver.GuiManEventType.UpdateGUI
                ' Expects an Object array whose item 1 is the ActionAreaButton; item 0 is not read
                ' here.
                Dim EventParams() As Object = CType(aEventParameter, Object())
                Dim actionButton As ActionAreaButton = _
                    DirectCast(EventParams(1), ActionAreaButton)

                Me.ActionUpdateGUI(actionButton)

            Case IGUIObserver.GuiManEventType.ControlUpdate
                ' Passes False, while the completion handlers above pass True to UpdateGUIControl.
                actX.UpdateGUIControl(False)

            Case IGUIObserver.GuiManEventType.GuiStatesUpdate
                Me.UpdateGUIStates()

        End Select

        ' Every event handled in the second Select returns Nothing, so DtmSyncGUIEvent yields a
        ' value only for GuiInit and GuiExit.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on the caller's thread before any marshaling: an Apply event carrying a boxed True
    ''' triggers global validation in the mirror, while False or any non-Boolean parameter does
    ''' nothing.
    ''' </summary>
    Private Sub PreDtmGUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, _
                               Optional ByVal aEventParameter As Object = Nothing)

        Dim boParam As Boolean

        Select Case aEvent

            Case IGUIObserver.GuiManEventType.Apply
                If aEventParameter IsNot Nothing AndAlso _
                   aEventParameter.GetType.Equals(GetType(Boolean)) Then

                    boParam = DirectCast( _
                                aEventParameter, _
                                Boolean)

                    If boParam Then
                        m_Mirror.DoGlobalValidate()
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Asynchronous entry point: it returns nothing and may run the event later on the control's
    ''' thread.
    ''' </summary>
    Private Sub DtmGUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, _
                            Optional ByVal aEventParameter As Object = Nothing)

        ' A Static local in an instance method is kept per instance, so each call hands the queue
        ' the same delegate object for the duplicate check below.
        Static mDtmGuidelegate As GUISyncEventDelegate = New GUISyncEventDelegate(AddressOf DoDtmGUISyncEvent)

        ' GuiInit sets the flag before the gate below so it is not dropped; DoDtmGUISyncEvent then
        ' overwrites the flag with the real init result.
        If aEvent = IGUIObserver.GuiManEventType.GuiInit Then m_GuiControlState.IsInitialized = True

        ' Any event other than GuiExit is discarded while the control is not initialized; for
        ' example, a ControlUpdate arriving before GuiInit never runs.
        If aEvent <> IGUIObserver.GuiManEventType.GuiExit AndAlso Not m_GuiControlState.IsInitialized Then Exit Sub

        PreDtmGUIEvent(aEvent, aEventParameter)

        ' Queued when the event type requires it or the caller is not on the control's thread;
        ' otherwise it runs inline.
        If m_DtmGuiEvents.ForcedAsyncRequired(aEvent) OrElse _
           m_AsyncCallQueue.MarshalRequired() Then

            Dim parameters(0 To 1) As Object
            Dim parameterArray As Object()

            parameters(0) = aEvent
            parameters(1) = aEventParameter
            parameterArray = parameters

            ' Only ControlUpdate is deduplicated: a second request with an identical delegate and
            ' parameters already queued is dropped, since one pending refresh covers both.
            If aEvent = IGUIObserver.GuiManEventType.ControlUpdate Then
                If m_AsyncCallQueue.EventIsQueued(mDtmGuidelegate, parameterArray) Then
                    Return
                End If
            End If

            m_AsyncCallQueue.QueueSubDelegate(mDtmGuidelegate, parameterArray)
        Else
            ' Pending queued events are flushed first, so an inline event never overtakes events
            ' queued earlier.
            m_AsyncCallQueue.Flush()
            DoDtmGUISyncEvent(aEvent, aEventParameter)
        End If

    End Sub

    ''' <summary>
    ''' Synchronous entry point that returns DoDtmGUISyncEvent's result. Unlike DtmGUIEvent it has
    ''' no initialized gate and no pre-processing.
    ''' </summary>
    Private Function DtmSyncGUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, ByVal aEventParameter As Object) As Object
        Static mDtmSyncGuidelegate As GUISyncEventDelegate = New GUISyncEventDelegate(AddressOf DoDtmGUISyncEvent)

        If m_DtmGuiEvents.ForcedAsyncRequired(aEvent) OrElse m_SyncCallQueue.MarshalRequired() Then
            ' The asynchronous queue is flushed first so that earlier events still run before this
            ' blocking call.
            m_AsyncCallQueue.FlushSynchronized()
            Return m_SyncCallQueue.InvokeSynchronizeThread(mDtmSyncGuidelegate, aEvent, aEventParameter)
        Else
            m_AsyncCallQueue.Flush()
            Return DoDtmGUISyncEvent(aEvent, aEventParameter)
        End If
    End Function

#End Region

#Region " DtmGUI: Acces functions for CDtmActiveXInterface owner "

    ' SYNCHRONIZED
    Public Function InitializeGUI() As Boolean

        ' Remote initialization is queued asynchronously and its result is not checked. The local
        ' path waits for the init result and returns False when it is Nothing or False.
        If m_DataServer.IsRemote() Then
            m_Tracer.ReportMessage("CDtmGui.InitializeGUI: IsRemote=True", ITracer.RTSeverity.Normal)

            DtmGUIEvent(IGUIObserver.GuiManEventType.GuiInit)
        Else
            m_Tracer.ReportMessage("CDtmGui.InitializeGUI: IsRemote=False", ITracer.RTSeverity.Normal)
            ' called thread of unknown type
            Dim returnValue As Object = DtmSyncGUIEvent( _
                                            IGUIObserver.GuiManEventType.GuiInit, _
                                            Nothing)

            If returnValue Is Nothing Then
                Return False
            Else
                Dim initgui As Boolean = DirectCast(returnValue, Boolean)

                If Not initgui Then
                    Return False
                End If
            End If
        End If

        ' When the data lock fails the GUI is locked through a queued event rather than a blocking
        ' call.
        If Not m_GuiControlState.LockData(m_DataState) Then
            ' no time for a synchronous call is reserved
            DtmGUIEvent(IGUIObserver.GuiManEventType.GuiLock)
        End If

        DtmGUIEvent(IGUIObserver.GuiManEventType.GuiStatesUpdate)

        ' FDT communication adds a second registration that ignores the data-source state;
        ' TerminateGUI deregisters it on the same condition.
        If m_DataServer.Communicator.IsFdtCommunication() Then
            m_DataServer.RegisterGuiObserver( _
                IGUIObserver.eControlingContext.IgnoreDataSourceState, _
                Me)
        End If

        ' Only the FollowDataSourceState registration decides the result; a failure here returns
        ' False, with the lock and earlier registration left in place.
        If Not m_DataServer.RegisterGuiObserver( _
            IGUIObserver.eControlingContext.FollowDataSourceState, _
            Me) Then

            Return False
        End If

        Return True
    End Function

    ' SYNCHRONIZED
    Public Function ExitGUI() As Boolean

        ' Remote exit is raised without waiting and reports True. The local path blocks and
        ' returns the exit result, with Nothing treated as False.
        If m_DataServer.IsRemote() Then
            ' Passes this control's own invoke id, so the id check in the GuiExit handler always
            ' matches for this call.
            DtmGUIEvent( _
                    IGUIObserver.GuiManEventType.GuiExit, _
                    m_GuiControlState.GuiControl.InvokeId)

            Return True
        End If

        ' called thread of unknown type
        Dim returnValue As Object = DtmSyncGUIEvent( _
                                        IGUIObserver.GuiManEventType.GuiExit, _
                                        m_GuiControlState.GuiControl.InvokeId)
        If returnValue Is Nothing Then
            Return False
        End If

        Return DirectCast(returnValue, Boolean)
    End Function

    ''' <summary>
    ''' Calls DoDtmGUISyncEvent directly, without marshaling or queue flushing, so it must run on
    ''' the control's thread; DoDtmGUISyncEvent's own gate still makes it do nothing before
    ''' initialization.
    ''' </summary>
    Public Sub UpdateGUIStates()

        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUIConnectionState)

        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUICommunicationInProgressState)

        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUIDataSourceState)

        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUIInstanceDataSetState)

        ' Runs after the in-progress update on purpose: without FDT communication it resets the
        ' in-progress indicator to NotInProgress.
        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUICommunicationState)

        ' The first array element comes from the mirror's UserRole and the second from its
        ' UserLevel, matching the layout read by the SetGUIUserLevel handler.
        Dim userLevel As UserRoleStates = m_Mirror.UserRole
        Dim userGroup As Integer = m_Mirror.UserLevel

        Me.DoDtmGUISyncEvent(IGUIObserver.GuiManEventType.SetGUIUserLevel, _
                             New Integer() {userLevel, userGroup})
    End Sub

    ' SYNCHRONIZED
    ' called thread of unknown type
    Public Sub GetStatusBarData(ByVal aStatusBar As IGUIStatusBar)

        ' Fills panels 0 through 7 in order; each helper skips a panel the status bar does not
        ' provide.
        GetStatusBarConnectionData(aStatusBar)
        GetStatusBarCommunicationInProgressData(aStatusBar)
        GetStatusBarDataSourceData(aStatusBar)
        GetStatusBarInstanceDataSet(aStatusBar)
        GetStatusBarModifiedInDevice(aStatusBar)
        GetStatusBarDirectMode(aStatusBar)
        GetStatusBarDeviceDiagnosis(aStatusBar)
        GetStatusBarUserRoleData(aStatusBar)

    End Sub

#End Region

#Region " DtmGUI: Public Tmf functions "

    ' SYNCHRONIZED
    Public Function IsDatasetDataSource(ByVal aDataSourceState As DataSourceStates) As Boolean

        ' True for the six states that include a dataset, locked or not, with or without a device;
        ' any other state gives False.
        Select Case aDataSourceState
            Case DataSourceStates.DataSet, _
                 DataSourceStates.DataSetLocked, _
                 DataSourceStates.DatasetDevice, _
                 DataSourceStates.DatasetLockedDevice, _
                 DataSourceStates.DatasetDeviceLocked, _
                 DataSourceStates.DatasetLockedDeviceLocked
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' SYNCHRONIZED
    Public Sub ActionUpdateGUI(ByVal aActionAreaButton As ActionAreaButton)

        m_Tracer.ReportMessage("CDtmDataModel.ActionUpdateGUI", ITracer.RTSeverity.Normal)

        Select Case aActionAreaButton

            ' OK first checks CanClose, then applies without a dialog and closes only when the
            ' apply reports True.
            Case ActionAreaButton.OK  ' First apply, then close

                If Me.CanClose() Then
                    If Me.ApplyToDataSourceRequest(False) Then
                        Me.CloseRequest(True)
                    End If
                End If

            ' Close and Cancel are handled identically: apply with the user dialog, then close
            ' only when the user did not cancel.
            Case ActionAreaButton.Close  ' First apply, then close
                If Me.ApplyToDataSourceRequest(True) Then
                    Me.CloseRequest(True)
                End If

            ' Apply saves without a dialog and never closes; any button not listed is ignored.
            Case ActionAreaButton.Apply
                Me.ApplyToDataSourceRequest(False)

            Case ActionAreaButton.Cancel  ' First apply, then close
                If Me.ApplyToDataSourceRequest(True) Then
                    Me.CloseRequest(True)
                End If
        End Select
    End Sub

    ' SYNCHRONIZED
    Public Function CanClose() As Boolean

        ' the HMI is not allowed to interfere in the normal closure 
        ' process. A FdtForeignLockHasNotBeenReleased event will be 
        ' sent to the Mediator in case it sets the HMI's Device datasets 
        ' to invalid and apply to the device is allowed.
        Dim InstanceDataSetValidModified As Boolean
        Dim InstanceDataSetInitialInvalid As Boolean

        ' Only the ValidModified and InitialInvalidModified states count as modified.
        InstanceDataSetValidModified = _
                   m_DataState.InstanceDataSetState = InstanceDataSetStates.ValidModified
        InstanceDataSetInitialInvalid = _
                    m_DataState.InstanceDataSetState = InstanceDataSetStates.InitialInvalidModified
        Dim instanceDataSetModified As Boolean = InstanceDataSetValidModified Or _
                                                InstanceDataSetInitialInvalid
        Dim isDeviceDatasource As Boolean = m_DataServer.IsDeviceDataSource()

        ' When the instance dataset is not modified there is no risk 
        ' for data corruption and there is no need to ask for ApplyToDataSource:
        If Not instanceDataSetModified Then
            Return True
        End If

        ' In the case of an invalid instance dataset it is better 
        ' to fall back on the initial valid state (avoiding down-load):
        If Not (InstanceDataSetInitialInvalid And isDeviceDatasource) Then
            Return True
        End If

        ' New risk for data corruption arises when:
        '   1) The data source is Device and, 
        '   2) The instance data was invalid and, 
        '   3) Device is modified due to a FDT foreign lock.
        '------------------------------------------------------

        ' The instance dataset is invalid and the device 
        ' is modified after a foreign Fdt lock, therefore 
        ' apply to dataset is denied.  
        ' ------------------------------------------------------------------

        Dim Environment As IGUIAppEnvironment = m_Mirror.Environment
        Dim message As String = m_DataServer.GetLanguageText("GuiMsgDeniedApplyToDataSource")
        ' The denial dialog defaults to No (Button2), so closing goes ahead only on an explicit
        ' Yes.
        Dim mbr As DialogResult = _
                            Environment.DisplayMessage(message, _
                                                       Nothing, _
                                                       MessageBoxButtons.YesNo, _
                                                       MessageBoxIcon.Stop, _
                                                       MessageBoxDefaultButton.Button2, _
                                                       Nothing, _
                                                       Nothing)

        If mbr = DialogResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    ' SYNCHRONIZED
    Public Function ApplyToDataSourceRequest(ByVal bUserRequest As Boolean) As Boolean

        Dim guiControl As IGUIControl
        Dim ApplyDataSetValid As Boolean
        Dim ApplyDataSetModified As Boolean
        Dim dataSetState As ParameterState

        guiControl = Me.m_GuiControlState.GuiControl
        ' With no control attached there is nothing to apply, and closing is allowed.
        If guiControl Is Nothing Then
            Return True
        End If

        ' Validation is raised through DtmGUIEvent and may be queued rather than finished before
        ' the states below are read.
        DtmGUIEvent(IGUIObserver.GuiManEventType.ValidateHmi)

        ' A foreign lock may have modified the device's parameters. When from this 
        ' modification from one "Device" dataset to another "Device" occurs, the Hmi  
        ' maps these datasets as invalid. 
        ' In this case ApplyToDataSource is not allowed.
        ' --------------------------------------------------------------------------------------
        If Me.m_DataState.IsForeignLocked Then

            ' With a foreign lock, True is returned without applying, so callers proceed to close.
            Return True         ' reject apply
        End If

        If bUserRequest Then

            Dim rootGroup As IGUINavigationNode

            dataSetState = guiControl.GetGUIDataSetState
            ' Validity is a bit test: any dataset state containing the Valid flag, alone or
            ' combined with other flags, counts as valid.
            ApplyDataSetValid = ((dataSetState And ParameterState.Valid) <> 0)

            rootGroup = m_Mirror.GetRootGroupOfFunction(guiControl.FunctionId)
            ApplyDataSetModified = rootGroup.IsModified()

            ' When the function's root group is unmodified there is nothing to ask about, and True
            ' is returned.
            If Not ApplyDataSetModified Then

                Return True
            End If

            Dim Environment As IGUIAppEnvironment = m_Mirror.Environment
            Dim message As String

            If ApplyDataSetValid Then

                message = m_DataServer.GetLanguageText("GuiMsgApplyToDataSource")

                ' The valid-data dialog defaults to Yes. Yes applies, No restores the recorded
                ' values, and both return True, while Cancel or any other result returns False.
                Select Case Environment.DisplayMessage( _
                                        message, _
                                        Nothing, _
                                        MessageBoxButtons.YesNoCancel, _
                                        MessageBoxIcon.Exclamation, _
                                        MessageBoxDefaultButton.Button1, _
                                        Nothing, _
                                        Nothing)

                    Case DialogResult.OK, DialogResult.Yes
                        Me.DoApplyToDataSource()

                    Case DialogResult.No
                        Me.UndoChanges()

                    Case DialogResult.Cancel
                        Return False

                    Case Else
                        Return False
                End Select
            Else

                message = m_DataServer.GetLanguageText("GuiMsgApplyInvalidToDataSource")

                ' The invalid-data dialog offers the same choices but defaults to No (Button2), so
                ' applying invalid data needs an explicit Yes.
                Select Case Environment.DisplayMessage( _
                                        message, _
                                        Nothing, _
                                        MessageBoxButtons.YesNoCancel, _
                                        MessageBoxIcon.Exclamation, _
                                        MessageBoxDefaultButton.Button2, _
                                        Nothing, _
                                        Nothing)

                    Case DialogResult.OK, DialogResult.Yes
                        Me.DoApplyToDataSource()

                    Case DialogResult.No
                        Me.UndoChanges()

                    Case DialogResult.Cancel
                        Return False

                    Case Else
                        Return False
                End Select
            End If
        Else

            ' System request or no dialog requested by the properties
            Me.DoApplyToDataSource()
        End If

        Return True
    End Function

#End Region

#Region " DtmGUI: IGUIObserver Implementation "

    ''' <summary>
    ''' Observer entry point used by the data server; the event goes through DtmGUIEvent, so it may
    ''' be queued or dropped before initialization while True is still returned.
    ''' </summary>
    Public Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, _
                             Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent

        DtmGUIEvent(aEvent, aEventParameter)

        Return True         ' always accept event and trigger actions
    End Function

#End Region

#Region " DtmGUI: Public variables "

    Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
        Get
            ' Reads the invoke id from the current control with no Nothing check.
            Return m_GuiControlState.GuiControl.InvokeId
        End Get
    End Property

    Public Function Release() As Integer Implements IGUIObserver.Release
        ' Returns 0 and releases nothing itself; TerminateGUI calls it after deregistering.
        Return 0
    End Function

#End Region

End Class
