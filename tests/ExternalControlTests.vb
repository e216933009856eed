Imports System.Threading
Imports System.Threading.Tasks
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Presentation
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports RemoteCommunication = MIDETRA.DTM.DeviceDTM.Presentation.Remoting.CRemoteCommunication

''' <summary>
''' The external control function and the device communication it shows.
''' </summary>
Public Class ExternalControlTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the instance after every test, so DisposeScreens runs even when an assertion
    ''' failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CTestFrame.DisposeScreens()
    End Sub

    Private Class COtherControl
        Implements IGUIExternalControl
    End Class

    ''' <summary>
    ''' The external control of the measured value group, from the served data server or its proxy.
    ''' </summary>
    Private Shared Function ExternalControl(ByVal aServer As IGUIDataServer) As IDtmExternalControl
        ' Tests pass lFrame.Device or lFrame.Proxy(), so one lookup serves both the local and the
        ' remote data server; CType throws if the group's control is no IDtmExternalControl.
        Return CType(aServer.Mirror.GetGroup("Display").GetExternalControl(), IDtmExternalControl)
    End Function

    ''' <summary>
    ''' Runs twice, with abRemote False and True; the flag reaches only CTestFrame.Create.
    ''' </summary>
    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub ExternalControl_ShowsTheMeasuredValue_AsTheDeviceIsRead(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lControl As CTestControl = lFrame.Open("Measured Value")
        Dim lValue As Control = lControl.Controls.Find("MeasuredValue", True)(0)
        ' The value arrives only after the device read, so Pump polls for it instead of asserting
        ' at once.
        CTestFrame.Pump(Function() lValue.Text = "20.5")
        Assert.True(CTestFrame.Close(lControl))
    End Sub

    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub CommunicationEvents_ArriveOnTheSyncControlsThread(ByVal abRemote As Boolean)
        Dim lFrame As CTestFrame = CTestFrame.Create(abRemote)
        Dim lCommunication As ICommunication = ExternalControl(If(abRemote, lFrame.Proxy(), lFrame.Device)).FunctionDepend.Environment.Communication
        Dim lSync As New Control
        ' lSync needs its window handle on the test thread before calls can be marshalled there
        ' through it.
        lSync.CreateControl()
        lCommunication.SyncControl = lSync
        Dim lEvents As New List(Of String)
        ' The read handler adds " elsewhere" when it runs on another thread, which would make the
        ' Equal below fail.
        Dim lThread As Integer = Thread.CurrentThread.ManagedThreadId
        AddHandler lCommunication.ReadAsync, Sub(aArgs) lEvents.Add("read " + aArgs.Item + "=" + CType(aArgs, IReadItemEventArgs).Value + If(Thread.CurrentThread.ManagedThreadId = lThread, "", " elsewhere"))
        AddHandler lCommunication.WriteAsync, Sub(aArgs) lEvents.Add("write " + aArgs.Item)
        AddHandler lCommunication.ErrorAsync, Sub(aArgs) lEvents.Add("error " + aArgs.Item)
        ' The events are raised from a pool task that is not awaited, so they can reach the test
        ' thread only through SyncControl while Pump runs.
        Task.Run(Sub()
                     lFrame.Device.Communication.RaiseRead("PV", "1.5")
                     lFrame.Device.Communication.RaiseWrite("Damping")
                     lFrame.Device.Communication.RaiseError("Tag")
                 End Sub)
        CTestFrame.Pump(Function() lEvents.Count = 3)
        Assert.Equal(New String() {"read PV=1.5", "write Damping", "error Tag"}, lEvents)
        ' Closed so that later lookups get a new communication, as the last test shows.
        lFrame.Device.Communication.Close()
    End Sub

    <Fact()> Public Sub CreateFromInterface_GivesNothing_ForAnotherKind_OrAFunctionWithoutAControl()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        Dim lShown As CDtmExternalControl = CType(CDtmExternalControl.CreateFromInterface(ExternalControl(lFrame.Proxy()), "A"), CDtmExternalControl)
        Assert.True(lShown.UpdateData())
        lShown.Close()
        Assert.Null(CDtmExternalControl.CreateFromInterface(New COtherControl, "A"))
        ' On the device side the Item argument now names an unknown item, so Execute through the
        ' proxy is expected to give Nothing and CreateFromInterface to decline too.
        ExternalControl(lFrame.Device).FunctionDepend.DetachArgs(New IFunctionArgumentEx() {New CFunctionArgument("Item", "NoSuchItem")})
        Dim lExternal As IDtmExternalControl = ExternalControl(lFrame.Proxy())
        Assert.Null(lExternal.FunctionDepend.Execute())
        Assert.Null(CDtmExternalControl.CreateFromInterface(lExternal, "A"))
    End Sub

    ''' <summary>
    ''' A private function that changes its argument and shows nothing.
    ''' </summary>
    Public Shared Function MarkTheItem(ByVal aArgs As IFunctionArgumentEx(), ByVal aEnvironment As IAppEnvironment) As Object
        ' Returning Nothing means nothing is shown; an empty aArgs would throw
        ' IndexOutOfRangeException.
        aArgs(0).Value = "Marked"
        Return Nothing
    End Function

    <Fact()> Public Sub Execute_HandsTheArgumentsBack_AlsoWhenTheFunctionShowsNothing()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        ' Edited in place, so the test expects GetFunctionInfo to return the table that Execute
        ' reads, not a copy.
        Dim lInfo As IDictionary = ExternalControl(lFrame.Device).FunctionDepend.GetFunctionInfo()
        ' Points the function at the Shared MarkTheItem of this test assembly, which is given by
        ' file name only.
        lInfo("ModuleName") = System.IO.Path.GetFileName(GetType(ExternalControlTests).Assembly.Location)
        lInfo("Name") = "MarkTheItem"
        ' Run through the proxy but read back on the device, so "Marked" shows that changed
        ' arguments travel back even when Execute gives Nothing.
        Assert.Null(ExternalControl(lFrame.Proxy()).FunctionDepend.Execute())
        Assert.Equal("Marked", ExternalControl(lFrame.Device).FunctionDepend.AttachArgs()(0).Value)
    End Sub

    <Fact()> Public Sub RaiseEvents_StopAtAnUnknownStatement()
        Dim lFrame As CTestFrame = CTestFrame.Create(False)
        Dim lCommunication As RemoteCommunication = CType(ExternalControl(lFrame.Proxy()).FunctionDepend.Environment.Communication, RemoteCommunication)
        Dim lReads As Integer
        AddHandler lCommunication.ReadAsyncEvent, Sub(aArgs) lReads += 1
        Dim lStream As New CMessageStream
        lStream.StringItem("$Method") = "$RaiseEvents"
        ' Two statements: an unknown event name first, then a known read.
        lStream.IntItem("$StmntCount") = 2
        lStream.StringItem(CRemoteFormatter.StatementId(0)) = "$UnknownEvent"
        lStream.StringItem(CRemoteFormatter.StatementId(1)) = "$ReadAsyncEvent"
        Assert.True(lCommunication.ProcessPackedRequest(lStream))
        ' A missing event cannot be awaited, so a fixed pause comes before the check; zero reads
        ' means processing stopped at the unknown statement and skipped the read after it, though
        ' True was returned.
        CTestFrame.Wait(300)
        Assert.Equal(0, lReads)
        lStream.StringItem(CRemoteFormatter.StatementId(0)) = "$ReadAsyncEvent"
        Assert.True(lCommunication.ProcessPackedRequest(lStream))
        CTestFrame.Pump(Function() lReads = 2)
        lStream.StringItem("$Method") = "$UnknownMethod"
        ' An unknown $Method gives False, unlike an unknown statement.
        Assert.False(lCommunication.ProcessPackedRequest(lStream))
        lFrame.Device.Communication.Close()
    End Sub

    <Fact()> Public Sub Communication_IsOnePerSystemTag_UntilItDisconnects()
        Dim lFrame As CTestFrame = CTestFrame.Create(True)
        Dim lFirst As ICommunication = ExternalControl(lFrame.Proxy()).FunctionDepend.Environment.Communication
        Assert.Same(lFirst, ExternalControl(lFrame.Proxy()).FunctionDepend.Environment.Communication)
        lFrame.Device.Communication.Close()
        ' The new communication appears only later, so Pump polls for a different object; the next
        ' Close shuts that one down.
        CTestFrame.Pump(Function() ExternalControl(lFrame.Proxy()).FunctionDepend.Environment.Communication IsNot lFirst)
        lFrame.Device.Communication.Close()
    End Sub

End Class
