Imports System.Reflection
Imports MIDETRA.DTM.DeviceDTM.Presentation.Remoting
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting
Imports GuiEvent = MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType

''' <summary>
''' The DTM in another AppDomain: the screen through CRemoteService and the proxies, and the
''' proxies' services one group at a time.
''' </summary>
Public Class RemoteTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the class after each test, so any screen the test left open is disposed
    ''' before the next test runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CTestFrame.DisposeScreens()
    End Sub

    ''' <summary>
    ''' A minimal observer for the registration calls. It accepts every event, answers Release with
    ''' 0 and gives the invoke id "T", which the mirror and terminate calls below also pass.
    ''' </summary>
    Private Class CTestObserver
        Implements IGUIObserver
        Public Function GUIEvent(ByVal aEvent As GuiEvent, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
            Return True
        End Function
        Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
            Get
                Return "T"
            End Get
        End Property
        Public Function Release() As Integer Implements IGUIObserver.Release
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Every property of the interface without parameters and of a plain type reads the same
    ''' through the proxy as on the served object.
    ''' </summary>
    Private Shared Sub AssertForwarded(ByVal aInterface As Type, ByVal aServed As Object, ByVal aProxy As Object)
        ' Both arguments must come from a frame created with Create(True). The served object is
        ' then a transparent proxy into the DTM's AppDomain, so reading it crosses the domain
        ' boundary just as the proxy's forwarding does.
        Assert.True(System.Runtime.Remoting.RemotingServices.IsTransparentProxy(aServed))
        ' GetProperties on an interface type returns only the properties that interface declares,
        ' not those of interfaces it inherits.
        For Each lProperty As PropertyInfo In aInterface.GetProperties()
            Dim lType As Type = lProperty.PropertyType
            ' AndAlso binds tighter than OrElse. Indexed and interface-typed properties are
            ' skipped, and so are class-typed ones unless they are String, an array or a
            ' Hashtable. An Integer or enum property is compared; an ArrayList property is
            ' skipped.
            If lProperty.GetIndexParameters().Length > 0 OrElse lType.IsInterface OrElse lType.IsClass AndAlso Not (lType Is GetType(String) OrElse lType.IsArray OrElse lType Is GetType(Hashtable)) Then Continue For
            Assert.Equal(lProperty.GetValue(aServed, Nothing), lProperty.GetValue(aProxy, Nothing))
        Next
    End Sub

    <Fact()> Public Sub Open_GoesThroughTheProxies_EventsReachTheScreen_AndTerminateDisconnects()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        Dim lControl As CTestControl = lFrame.Open("Offline Parameter")
        ' With the DTM in another AppDomain, Init leaves a remote service in the control's
        ' m_RemoteService.
        Assert.NotNull(lControl.RemoteService)
        Assert.Equal("TT-101", CTestFrame.Box(lControl, "Tag").Text)
        Assert.Equal("Connected", CTestFrame.Panel(lControl, 0).Label.Text)
        ' The event starts in the DTM's domain and disables the control here, so the screen's
        ' observer was registered through the proxies.
        lFrame.Device.SendEvent(GuiEvent.GuiDisable)
        Assert.False(lControl.Enabled)
        Assert.True(CTestFrame.Close(lControl))
        ' Releasing drops the remote service, deregisters the screen's observers and frees the
        ' data lock taken on open.
        Assert.Null(lControl.RemoteService)
        Assert.Equal(0, lFrame.Device.RegisteredGuiCount)
        Assert.Null(lFrame.Device.Lock)
    End Sub

    <Fact()> Public Sub DataServerProxies_ForwardWhatTheServedObjectsHold()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        Dim lServer As CRemoteDataServer = lFrame.Proxy()
        Dim lServed As IGUIDataServer = lFrame.Device
        ' IsRemote is True for a data server built from the root stub, which is how
        ' CTestFrame.Proxy builds it.
        Assert.True(lServer.IsRemote)
        Assert.Equal("Cancel", lServer.GetLanguageText("GuiBtnCancel"))
        Assert.Equal(New String() {"Tag", "Damping"}, lServer.GetDictionaryTexts("Par", New String() {"Tag", "Damping"}))
        Assert.Equal(lServed.GetTableEntries("Par"), lServer.GetTableEntries("Par"))
        Assert.Equal(lServed.GetMainTableEntries(), lServer.GetMainTableEntries())
        Assert.Equal(lServed.GetHelpMenuEntries(), lServer.GetHelpMenuEntries())
        Assert.True(lServer.SetDataSetModified("1"))
        Assert.True(lServer.DoSaveRequest())
        Assert.False(lServer.IsDeviceDataSource())
        ' The function call "Online Parameter" carries id 2 and is online; the screen tests open
        ' it for device reads.
        Assert.Equal(2, lServer.GetFunctionCall("Online Parameter").FunctionId)
        Assert.True(lServer.GetFunctionCall("Online Parameter").IsOnline)
        AssertForwarded(GetType(IGUIApplicationArea), lServed.ApplicationData, lServer.ApplicationData)
        AssertForwarded(GetType(IGUIIdentificationData), lServed.IdentificationData, lServer.IdentificationData)
        AssertForwarded(GetType(IGUICommunicator), lServed.Communicator, lServer.Communicator)
        ' A new device reports Connected, the same state the screen tests find in status panel 0
        ' after opening.
        Assert.Equal(ConnectionStates.Connected, lServer.Communicator.CommState(False))
        AssertForwarded(GetType(IGUIDataState), lServed.DataState, lServer.DataState)
        Dim lState As IGUIDataState = lServer.DataState
        ' Lock and unlock go through one DataState proxy. While the data are locked, a second
        ' LockData through a freshly fetched proxy returns False.
        Assert.True(lState.LockData())
        Assert.False(lServer.DataState.LockData())
        Assert.True(lState.UnlockData())
        ' Registration and deregistration use two different observer instances, and both are
        ' expected to succeed, with one GUI counted in between.
        Assert.True(lServer.RegisterGuiObserver(IGUIObserver.eControlingContext.FollowDataSourceState, New CTestObserver))
        Assert.Equal(1, lServer.RegisteredGuiCount)
        Assert.True(lServer.DeregisterGuiObserver(IGUIObserver.eControlingContext.FollowDataSourceState, New CTestObserver))
        Assert.True(lServer.OnTerminateGUI(False, "T"))
        ' A served call that throws gives the proxy's default.
        Assert.Empty(lServer.GetDictionaryTexts("Par", Nothing))
    End Sub

    <Fact()> Public Sub MirrorProxy_ForwardsToTheServedMirror()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        ' A data server proxy is built fresh for this test, and Mirror is its proxy of the served
        ' mirror.
        Dim lMirror As IGUIMirror = lFrame.Proxy().Mirror
        Assert.Equal(lFrame.Device.Mirror.UserLevel, lMirror.UserLevel)
        ' Maintenance is the role the screen tests see in status panel 7.
        Assert.Equal(UserRoleStates.Maintenance, lMirror.UserRole)
        Assert.True(lMirror.IsValidActiveXFunctionCall("Offline Parameter"))
        Assert.False(lMirror.IsFunctionPrintable("Online Parameter"))
        Assert.True(lMirror.PrintGroupParameter("Offline Parameter", "Parameters", False))
        Dim lParameter As IGUIParameter = lMirror.GetParameter("Upper")
        ' Recording under id "T" starts before the write, so RestoreRecorded can bring the served
        ' value back from 70 to its start value 50.0 before recording stops.
        lMirror.StartRecording("T")
        Assert.True(lMirror.SetParameterValue(lParameter, 1, "70"))
        Assert.Equal("70", lFrame.Device.Parameter("Upper").Value)
        lMirror.RestoreRecorded("T")
        lMirror.StopRecording("T", False, False)
        Assert.Equal("50.0", lFrame.Device.Parameter("Upper").Value)
        Assert.False(lMirror.DoParameterAction("T", lParameter))
        ' The group is registered once; the first deregistration returns True and a repeated one
        ' returns False.
        Assert.True(lMirror.RegisterGroup("Parameters", "", New CTestObserver, True))
        Assert.True(lMirror.DeregisterGroup("Parameters", "", New CTestObserver, True))
        Assert.False(lMirror.DeregisterGroup("Parameters", "", New CTestObserver, True))
        ' A cyclic refresh of group Process every 1000 ms runs under request id "T-C1". The first
        ' cancel of that id returns True and a second returns False.
        Assert.True(lMirror.CyclicRefreshGroupParameter(1000, "T-C1", "Process", "", True))
        Assert.True(lMirror.CancelReadWriteParameter("T-C1"))
        Assert.False(lMirror.CancelReadWriteParameter("T-C1"))
        Assert.True(lMirror.ReadGroupParameter("T-R1", "Process", "", True))
        Assert.True(lMirror.WriteGroupParameter("T-W1", "Process", "", True))
        lMirror.DoGlobalValidate()
        Assert.Null(lMirror.GetGroup("No Such Group"))
        ' A served call that throws gives the proxy's default.
        Assert.False(lMirror.SetParameterValue(Nothing, 1, "70"))
    End Sub

    <Fact()> Public Sub ParameterTreeProxies_ForwardWhatTheServedTreeHolds()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        ' The root group of function "1" is the served "Parameters" group, so the node proxy can
        ' be compared with it property by property.
        Dim lNode As IGUINavigationNode = lFrame.Proxy().Mirror.GetRootGroupOfFunction("1")
        Dim lServed As IGUINavigationNode = lFrame.Device.Group("Parameters")
        AssertForwarded(GetType(IGUINavigationNode), lServed, lNode)
        Assert.Equal(lServed.ToolTipText("Upper"), lNode.ToolTipText("Upper"))
        Assert.Equal("TT-101", lNode.GetParameterPersistentValue("Tag"))
        Assert.True(lNode.IsWriteable(1, NodeChildOption.NodeOnly))
        Assert.True(lNode.DoPreEdit())
        Assert.Equal(ParameterState.Valid, lNode.UpdateNodeState())
        Assert.Null(lNode.GetExternalControl())
        Assert.Equal(lServed.Environment.ApplicationPath, lNode.Environment.ApplicationPath)
        ' Items are compared pairwise by index. In this group item 1 holds a separator and item 2
        ' the parameter Upper.
        Dim lItems As ArrayList = lNode.GetNodeItems()
        For i As Integer = 0 To lItems.Count - 1
            AssertForwarded(GetType(IGUINodeItem), lServed.GetNodeItems()(i), lItems(i))
        Next
        AssertForwarded(GetType(IGUIParameter), lFrame.Device.Parameter("Upper"), CType(lItems(2), IGUINodeItem).GetParameter)
        AssertForwarded(GetType(IGUISeparator), CType(lServed.GetNodeItems()(1), IGUINodeItem).GetSeparator, CType(lItems(1), IGUINodeItem).GetSeparator)
        ' The value written through the node is read back through the item proxy fetched before
        ' the write.
        lNode.SetParameter("Upper", 1, "75")
        Assert.Equal("75", CType(lItems(2), IGUINodeItem).GetParameter.Value)
        Assert.True(lNode.IsModified() = lServed.IsModified())
    End Sub

    <Fact()> Public Sub EnvironmentProxy_AsksTheFrame_OrShowsItsOwnBoxWhenSetSo()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        Dim lEnvironment As IGUIAppEnvironment = lFrame.Proxy().Mirror.Environment
        AssertForwarded(GetType(IGUIAppEnvironment), lFrame.Device.Environment, lEnvironment)
        ' CTestFrame.GetConfigValue returns the Config entry or the given default, so the proxy's
        ' answer shows the call reached the frame.
        lFrame.Config("Key") = "Value"
        Assert.Equal("Value", lEnvironment.GetConfigValue("Key", ""))
        ' CTestFrame.DisplayMessage dequeues its answer, so one is queued before the question.
        lFrame.Answers.Enqueue(DialogResult.Yes)
        Assert.Equal(DialogResult.Yes, lEnvironment.DisplayMessage("Question?", Nothing, MessageBoxButtons.YesNo))
        lEnvironment.LogErrorMessage("Failed")
        ' No answer is queued, so the frame throws and the proxy gives its default.
        Assert.Equal(DialogResult.Cancel, lEnvironment.DisplayMessage("Again?"))
        ' With this config entry set, the proxy shows its own message box instead of asking the
        ' frame, so "Shown here?" never reaches Messages.
        lFrame.Config("GUI.PrivateMessageBox") = True
        ' DisplayMessage blocks while the box is shown. This timer is still served by the modal
        ' message loop and closes the box titled "Local" after about 300 ms.
        Dim lTimer As New Timer With {.Interval = 300}
        AddHandler lTimer.Tick, _
            Sub()
                For Each lForm As Form In Application.OpenForms.OfType(Of Form)().ToArray()
                    If lForm.Text = "Local" Then lForm.Close()
                Next
            End Sub
        lTimer.Start()
        lEnvironment.DisplayMessage("Shown here?", "Local")
        lTimer.Dispose()
        ' Only the three texts that went to the frame are listed, in call order; LogErrorMessage
        ' also lands here.
        Assert.Equal(New String() {"Question?", "Failed", "Again?"}, lFrame.Messages)
    End Sub

End Class
