Imports System.Threading.Tasks
Imports MIDETRA.DTM.DeviceDTM.Presentation
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports GuiEvent = MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType

''' <summary>
''' A trace service that keeps its lines.
''' </summary>
Public Class CTestTracer
    Inherits MarshalByRefObject
    Implements ITracer

    ''' <summary>
    ''' Each trace is kept as the severity's enum name, a colon and the text, so a test can look for
    ''' lines starting with "Error:".
    ''' </summary>
    Public Lines As New List(Of String)

    Public Sub WriteTrace(ByVal aSeverity As ITracer.RTSeverity, ByVal aText As String) Implements ITracer.WriteTrace
        Lines.Add(aSeverity.ToString() + ": " + aText)
    End Sub
End Class

''' <summary>
''' The jobs of the screen with the DTM in the same AppDomain, as the frame joins them.
''' </summary>
Public Class ScreenTests
    Implements IDisposable

    ''' <summary>
    ''' As in the remote tests, screens a test left open are disposed after it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CTestFrame.DisposeScreens()
    End Sub

    <Fact()> Public Sub Open_ShowsTheRootGroup_LocksTheData_AndFillsTheStatusBar()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        Assert.Equal("TT-101", CTestFrame.Box(lControl, "Tag").Text)
        Assert.False(CTestFrame.Box(lControl, "Tag").ReadOnly)
        Assert.True(CTestFrame.Box(lControl, "Serial").ReadOnly)
        Assert.Equal("Connected", CTestFrame.Panel(lControl, 0).Label.Text)
        ' The tooltip puts the panel's title and the state's description on two lines.
        Assert.Equal("Connection:" + Environment.NewLine + "Connected to the device", CTestFrame.Panel(lControl, 0).Label.ToolTipText)
        Assert.Equal("Maintenance", CTestFrame.Panel(lControl, 7).Label.Text)
        ' Opening the first screen takes the data lock, and one open screen counts as two GUI
        ' registrations with the data server.
        Assert.NotNull(lFrame.Device.Lock)
        Assert.Equal(2, lFrame.Device.RegisteredGuiCount)
        Assert.True(CTestFrame.Close(lControl))
    End Sub

    <Fact()> Public Sub Init_RefusesAnEmptyInvokeId_AndAnUnknownFunctionCall()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lTracer As New CTestTracer
        ' The tracer is installed before Init, so the refusal is traced through it rather than to
        ' Trace.
        lFrame.Dtm.Tracer.TraceService = lTracer
        Dim lControl As New CDtmActiveXInterface
        ' An empty invoke id is refused even though the function call exists.
        Assert.False(lControl.Init("", "Offline Parameter", lFrame.Dtm))
        ' An unknown function call is refused and traced at Error severity with the argument name
        ' 'functionCall'.
        Assert.False(lControl.Init("A", "No Such Function", lFrame.Dtm))
        Assert.Contains(lTracer.Lines, Function(aLine) aLine.StartsWith("Error:") AndAlso aLine.Contains("'functionCall'"))
        Assert.Null(lFrame.Device.Lock)
        ' A control whose Init failed can still be released; PrepareToRelease returns True.
        Assert.True(lControl.PrepareToRelease())
    End Sub

    ''' <summary>
    ''' Collects everything written to Trace, so the fallback path can be checked.
    ''' </summary>
    Private Class CTestListener
        Inherits TraceListener
        Public Text As New Text.StringBuilder
        Public Overrides Sub Write(ByVal message As String)
            Text.Append(message)
        End Sub
        Public Overrides Sub WriteLine(ByVal message As String)
            Text.AppendLine(message)
        End Sub
    End Class

    <Fact()> Public Sub Tracing_GoesToTheDtmsTraceService_ElseToTrace()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lTracer As New CTestTracer
        lFrame.Dtm.Tracer.TraceService = lTracer
        CTestFrame.Close(lFrame.Open("Offline Parameter"))
        Assert.Contains(lTracer.Lines, Function(aLine) aLine.Contains("CDtmActiveXInterface.InitDtmGUIControl enters method"))
        Assert.Contains(lTracer.Lines, Function(aLine) aLine.Contains("CDtmActiveXInterface.PrepareToRelease enters method"))
        ' Exactly two traced method exits report True over one open and close; any further traced
        ' method returning True would change this count.
        Assert.Equal(2, lTracer.Lines.FindAll(Function(aLine) aLine.Contains("leaves method, result True")).Count)
        Dim lListener As New CTestListener
        ' Trace.Listeners is shared by the whole process, so the listener is removed in Finally
        ' even when the assertion fails.
        Trace.Listeners.Add(lListener)
        Try
            ' With Nothing as the DTM there is no trace service to reach, so Init's exception and
            ' its exit go to Trace.
            Assert.False(New CDtmActiveXInterface().Init("A", "Offline Parameter", Nothing))
        Finally
            Trace.Listeners.Remove(lListener)
        End Try
        Assert.Contains("CDtmActiveXInterface.Init ERROR Exception", lListener.Text.ToString())
        ' The expected text has two spaces before "leaves", so it must match the output exactly.
        Assert.Contains("CDtmActiveXInterface.Init  leaves method", lListener.Text.ToString())
    End Sub

    ''' <summary>
    ''' Runs once with the DTM in this AppDomain and once in another.
    ''' </summary>
    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub Apply_SavesTheEdit_AndUpdatesTheScreen(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        CTestFrame.Edit(lControl, "Tag", "TT-102")
        ' The status update arrives through window messages, so the test pumps until panel 3 shows
        ' Modified, for at most 5000 ms.
        CTestFrame.Pump(Function() CTestFrame.Panel(lControl, 3).Label.Text = "Modified")
        CTestFrame.Click(lControl, "Apply")
        ' Apply writes the edit to the persistent value, not only the working value.
        Assert.Equal("TT-102", lFrame.Device.Parameter("Tag").PersistentValue(Nothing))
        CTestFrame.Pump(Function() CTestFrame.Panel(lControl, 3).Label.Text = "Loaded")
        ' No prompt was shown; an unexpected one would have thrown on the empty answer queue.
        Assert.Empty(lFrame.Messages)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub OK_AppliesAndAsksToClose_ThenReleasesWithoutAPrompt(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        ' Invoke id "A" is fixed so the close request can be matched.
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter", "A")
        CTestFrame.Edit(lControl, "Tag", "TT-103")
        CTestFrame.Click(lControl, "OK")
        ' OK both saves the edit and asks the frame to close invoke id A.
        Assert.Equal(New String() {"A"}, lFrame.CloseRequests)
        Assert.Equal("TT-103", lFrame.Device.Parameter("Tag").PersistentValue(Nothing))
        ' With the edit already saved, release needs no prompt and frees the lock and every
        ' registration.
        Assert.True(CTestFrame.Close(lControl))
        Assert.Empty(lFrame.Messages)
        Assert.Null(lFrame.Device.Lock)
        Assert.Equal(0, lFrame.Device.RegisteredGuiCount)
    End Sub

    ''' <summary>
    ''' The rows cover each answer. Yes saves 60 and closes. No reverts to 50.0 and closes. Cancel
    ''' keeps 60 on screen, unsaved, and stays open. The last row repeats No with the DTM remote.
    ''' </summary>
    <Theory(), InlineData(DialogResult.Yes, "60", "60", True), InlineData(DialogResult.No, "50.0", "50.0", True), InlineData(DialogResult.Cancel, "60", "50.0", False), InlineData(DialogResult.No, "50.0", "50.0", True, True)> _
    Public Sub Cancel_AsksWhetherToApply_AndEachAnswerActs(ByVal aAnswer As DialogResult, ByVal astrShown As String, ByVal astrSaved As String, ByVal abCloses As Boolean, Optional ByVal abRemote As Boolean = False)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        CTestFrame.Edit(lControl, "Upper", "60")
        ' The answer is queued before the click, since CTestFrame.DisplayMessage dequeues it while
        ' the click runs.
        lFrame.Answers.Enqueue(aAnswer)
        CTestFrame.Click(lControl, "Cancel")
        Assert.Equal(New String() {"Apply the changes?"}, lFrame.Messages)
        ' With valid data the prompt defaults to its first button; invalid data default to the
        ' second, as the next test shows.
        Assert.Equal(MessageBoxDefaultButton.Button1, lFrame.DefaultButtons(0))
        Assert.Equal(astrShown, CTestFrame.Box(lControl, "Upper").Text)
        Assert.Equal(astrSaved, lFrame.Device.Parameter("Upper").PersistentValue(Nothing))
        Assert.Equal(abCloses, lFrame.CloseRequests.Count = 1)
        ' The screen stayed open with unsaved edits, so release stays refused. The first Close
        ' runs with no answer queued, where a prompt from the frame would throw; the second runs
        ' with Cancel answered.
        If Not abCloses Then
            Assert.False(CTestFrame.Close(lControl))
            lFrame.Answers.Enqueue(DialogResult.Cancel)
            Assert.False(CTestFrame.Close(lControl))
        End If
    End Sub

    <Fact()> Public Sub Cancel_WithInvalidData_DefaultsToNo()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' 500 is invalid for Upper; the global validation test shows the same value marked in the
        ' box.
        CTestFrame.Edit(lControl, "Upper", "500")
        lFrame.Answers.Enqueue(DialogResult.No)
        CTestFrame.Click(lControl, "Cancel")
        Assert.Equal(New String() {"The changes are not valid. Apply them anyway?"}, lFrame.Messages)
        ' For invalid data the default is the second button, No.
        Assert.Equal(MessageBoxDefaultButton.Button2, lFrame.DefaultButtons(0))
        ' Answering No reverts the box to the saved 50.0.
        Assert.Equal("50.0", CTestFrame.Box(lControl, "Upper").Text)
    End Sub

    <Fact()> Public Sub OK_IsDenied_ForAnInitiallyInvalidDataSetReadFromTheDevice()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        ' The device holds 99 before the screen opens, so the online function reads that value
        ' into the box.
        lFrame.Device.DeviceValue("Damping") = "99"
        Dim lControl As CTestControl = lFrame.Open("Online Parameter")
        ' The read finishes asynchronously, so the test pumps until the box shows it.
        CTestFrame.Pump(Function() CTestFrame.Box(lControl, "Damping").Text = "99")
        CTestFrame.Edit(lControl, "Damping", "5")
        lFrame.Answers.Enqueue(DialogResult.No)
        CTestFrame.Click(lControl, "OK")
        ' OK asks first; answering No keeps the screen, so no close request reaches the frame.
        Assert.Equal(New String() {"The device data were changed by another user. Apply anyway?"}, lFrame.Messages)
        Assert.Empty(lFrame.CloseRequests)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub SecondScreen_OpensLocked_AndTakesTheLockWhenTheFirstCloses(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lFirst As CTestControl = lFrame.Open("Offline Parameter", "A")
        Dim lSecond As CTestControl = lFrame.Open("Offline Parameter", "B")
        Assert.True(CTestFrame.Box(lSecond, "Tag").ReadOnly)
        ' Panel 2 names the data source and marks it locked.
        Assert.Equal("Data set (locked)", CTestFrame.Panel(lSecond, 2).Label.Text)
        ' The queued Yes answers the offer to take the lock, which is the only prompt shown when
        ' the first screen closes.
        lFrame.Answers.Enqueue(DialogResult.Yes)
        Assert.True(CTestFrame.Close(lFirst))
        ' The hand-over reaches the second screen through window messages, so the test pumps until
        ' Tag becomes editable.
        CTestFrame.Pump(Function() Not CTestFrame.Box(lSecond, "Tag").ReadOnly)
        Assert.Equal(New String() {"The data were released by another user. Take the lock?"}, lFrame.Messages)
        Assert.NotNull(lFrame.Device.Lock)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub StatusEvents_ChangeWhatThePanelsShow(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' The new state shows on panel 0 only after the SetGUIConnectionState event.
        lFrame.Device.ConnectionState = ConnectionStates.Disturbed
        lFrame.Device.SendEvent(GuiEvent.SetGUIConnectionState)
        Assert.Equal("Disturbed", CTestFrame.Panel(lControl, 0).Label.Text)
        ' The event carries an Integer array, which panel 7 shows as OEM.
        lFrame.Device.SendEvent(GuiEvent.SetGUIUserLevel, New Integer() {5, 1})
        Assert.Equal("OEM", CTestFrame.Panel(lControl, 7).Label.Text)
        lFrame.Device.SendEvent(GuiEvent.SetGUICommunicationInProgressState, True)
        Assert.Equal("Communication:" + Environment.NewLine + "in progress", CTestFrame.Panel(lControl, 1).Label.ToolTipText)
        ' With FdtCommunication False, SetGUICommunicationState without a parameter keeps both
        ' registrations. With True, one registration is dropped and panel 1's tooltip loses its
        ' state line.
        lFrame.Device.FdtCommunication = False
        lFrame.Device.SendEvent(GuiEvent.SetGUICommunicationState)
        Assert.Equal(2, lFrame.Device.RegisteredGuiCount)
        lFrame.Device.SendEvent(GuiEvent.SetGUICommunicationState, True)
        Assert.Equal(1, lFrame.Device.RegisteredGuiCount)
        Assert.Equal("Communication", CTestFrame.Panel(lControl, 1).Label.ToolTipText)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub OnlineFunction_ReadsItsGroup_AndWritesItWhenTheDtmAsks(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        ' The device value is set before opening, so the online function's first read returns it.
        lFrame.Device.DeviceValue("Damping") = "2.0"
        Dim lControl As CTestControl = lFrame.Open("Online Parameter")
        CTestFrame.Pump(Function() CTestFrame.Box(lControl, "Damping").Text = "2.0")
        ' Panel 2 shows Device as the data source of the online function.
        Assert.Equal("Device", CTestFrame.Panel(lControl, 2).Label.Text)
        CTestFrame.Edit(lControl, "Damping", "3.5")
        ' The DTM asks for the write. The device answers after the ResponseTime of 20 set in
        ' CTestFrame.Create, so the test pumps until the device holds 3.5.
        lFrame.Device.SendEvent(GuiEvent.DoWriteParameters)
        CTestFrame.Pump(Function() lFrame.Device.DeviceValue("Damping") = "3.5")
    End Sub

    <Fact()> Public Sub DoneEvents_ForRequestsThisScreenDidNotStart_AreRefused()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lTracer As New CTestTracer
        lFrame.Dtm.Tracer.TraceService = lTracer
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter", "A")
        ' A-R99 carries this screen's invoke id A yet names a request the screen never started, so
        ' SetGUIDoneReadNodeParameter returns False and the refusal is traced.
        lFrame.Device.SendEvent(GuiEvent.DoneReadNodeParameter, New Object() {"A-R99", True})
        Assert.Contains(lTracer.Lines, Function(aLine) aLine.Contains("SetGUIDoneReadNodeParameter returned False"))
        ' After the refused done event, the connection state event here leaves panel 0 on
        ' Connected. In StatusEvents_ChangeWhatThePanelsShow, the same two steps show Disturbed.
        lFrame.Device.ConnectionState = ConnectionStates.Disturbed
        lFrame.Device.SendEvent(GuiEvent.SetGUIConnectionState)
        lFrame.Device.SendEvent(GuiEvent.DoneWriteParameter, New Object() {"Z-W1", True})
        Assert.Equal("Connected", CTestFrame.Panel(lControl, 0).Label.Text)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub CyclicRefresh_UpdatesTheValues_ForItsOwnRefreshIdOnly(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Online Parameter")
        CTestFrame.Pump(Function() CTestFrame.Box(lControl, "PV").Text = "20.5")
        ' The screen's GUI node id serves as its cyclic refresh id.
        Dim lRefreshId As String = lControl.GetGuiNodeId()
        ' The running cyclic refresh is cancelled on the served mirror, so new values reach the
        ' box only through the events sent below.
        lFrame.Device.Mirror.CancelReadWriteParameter(lRefreshId)
        lFrame.Device.Parameter("PV").Value = "33.3"
        ' An interval cancel for another id leaves the box unchanged.
        lFrame.Device.SendEvent(GuiEvent.GuiIntervalCanceled, New Object() {"other", True, True})
        Assert.Equal("20.5", CTestFrame.Box(lControl, "PV").Text)
        ' For its own id with the third element False, the screen rereads and shows 33.3.
        lFrame.Device.SendEvent(GuiEvent.GuiIntervalCanceled, New Object() {lRefreshId, True, False})
        Assert.Equal("33.3", CTestFrame.Box(lControl, "PV").Text)
        lFrame.Device.Parameter("PV").Value = "44.4"
        ' With the third element True, the same id leaves the box at 33.3 even though the device
        ' now holds 44.4.
        lFrame.Device.SendEvent(GuiEvent.GuiIntervalCanceled, New Object() {lRefreshId, True, True})
        Assert.Equal("33.3", CTestFrame.Box(lControl, "PV").Text)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub LanguageChange_SwitchesTheTexts(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' After the language change, the Cancel button and panel 0 switch language while the
        ' parameter value stays as it was.
        lFrame.Device.ChangeLanguage(1031)
        Assert.Equal("Abbrechen", lControl.Controls.Find("Cancel", True)(0).Text)
        Assert.Equal("Verbunden", CTestFrame.Panel(lControl, 0).Label.Text)
        Assert.Equal("TT-101", CTestFrame.Box(lControl, "Tag").Text)
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub DtmEvents_DisableEnableLock_AndRequestTheClose(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter", "A")
        lFrame.Device.SendEvent(GuiEvent.GuiDisable)
        Assert.False(lControl.Enabled)
        lFrame.Device.SendEvent(GuiEvent.GuiEnable)
        Assert.True(lControl.Enabled)
        ' GuiLock makes the editable Tag box read-only.
        lFrame.Device.SendEvent(GuiEvent.GuiLock)
        Assert.True(CTestFrame.Box(lControl, "Tag").ReadOnly)
        ' A close request from the DTM reaches the frame with the screen's invoke id A.
        lFrame.Device.SendEvent(GuiEvent.GuiCloseRequest)
        Assert.Equal(New String() {"A"}, lFrame.CloseRequests)
        Assert.True(CTestFrame.Close(lControl))
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub DtmEvents_CommitAndRereadTheValues(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' Text and Modified are set without ValidateDtmGUIControl, unlike CTestFrame.Edit, so only
        ' the ValidateHmi event carries the value to the parameter.
        CTestFrame.Box(lControl, "Tag").Text = "TT-104"
        CTestFrame.Box(lControl, "Tag").Modified = True
        lFrame.Device.SendEvent(GuiEvent.ValidateHmi)
        Assert.Equal("TT-104", lFrame.Device.Parameter("Tag").Value)
        ' DoneEnterExitServiceMode with True brings panel 3 back to Loaded.
        lFrame.Device.SendEvent(GuiEvent.DoneEnterExitServiceMode, True)
        CTestFrame.Pump(Function() CTestFrame.Panel(lControl, 3).Label.Text = "Loaded")
        lFrame.Device.Parameter("Tag").Value = "TT-105"
        ' DoneCyclicExchange rereads the values, so the box picks up TT-105 set on the device.
        lFrame.Device.SendEvent(GuiEvent.DoneCyclicExchange)
        Assert.Equal("TT-105", CTestFrame.Box(lControl, "Tag").Text)
        ' UpdateGUI with the Apply button saves the shown value as the persistent one.
        lFrame.Device.SendEvent(GuiEvent.UpdateGUI, New Object() {Nothing, ActionAreaButton.Apply})
        Assert.Equal("TT-105", lFrame.Device.Parameter("Tag").PersistentValue(Nothing))
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub Apply_WithTrue_ValidatesGlobally_ThenUpdates(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' SetValue puts an invalid value on the device; the box stays uncoloured until validation
        ' runs.
        lFrame.Device.SetValue("Upper", "500")
        Assert.Equal(SystemColors.Window, CTestFrame.Box(lControl, "Upper").BackColor)
        ' Apply with True validates globally and marks the invalid box MistyRose.
        lFrame.Device.SendEvent(GuiEvent.Apply, True)
        Assert.Equal(Color.MistyRose, CTestFrame.Box(lControl, "Upper").BackColor)
    End Sub

    <Fact()> Public Sub ControlUpdate_IsMergedWhileQueued()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        Dim lUpdates As Integer
        ' Each update shows a new value, since the value changes whenever the box is updated.
        AddHandler CTestFrame.Box(lControl, "Tag").TextChanged, _
            Sub()
                lUpdates += 1
                lFrame.Device.Parameter("Tag").Value = "TT-" + lUpdates.ToString()
            End Sub
        lFrame.Device.Parameter("Tag").Value = "TT-0"
        ' Both events are sent from a worker thread, and the test waits for both before pumping,
        ' so two updates are queued at once.
        Task.Run(Sub()
                     lFrame.Device.SendEvent(GuiEvent.ControlUpdate)
                     lFrame.Device.SendEvent(GuiEvent.ControlUpdate)
                 End Sub).Wait()
        ' The test pumps until the first update, then keeps handling messages for 300 ms more so
        ' that a second, unmerged update would show.
        CTestFrame.Pump(Function() lUpdates > 0)
        CTestFrame.Wait(300)
        ' The two queued ControlUpdate events produced a single box update.
        Assert.Equal(1, lUpdates)
    End Sub

End Class
