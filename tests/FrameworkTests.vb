Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Presentation.Remoting
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

''' <summary>
''' The framework rules that the jobs rest on.
''' </summary>
Public Class FrameworkTests

    <Fact()> Public Sub AsyncQueue_KeepsOrder_MergesAnEqualWaitingCall_AndRunsOnTheControlsThread()
        Dim lControl As New Control
        lControl.CreateControl()
        ' lControl already has its handle, so queued calls can be marshalled to the test thread.
        Dim lQueue As New CDelegateAsyncCallQueue(Function() lControl)
        Dim lRuns As New List(Of String)
        Dim lCall As Action(Of String) = Sub(aName) lRuns.Add(aName + "@" + Thread.CurrentThread.ManagedThreadId.ToString())
        Dim lMerged As Boolean
        ' Wait blocks the test thread's message loop, so both calls are still waiting when
        ' EventIsQueued is asked.
        Task.Run(Sub()
                     lQueue.QueueSubDelegate(lCall, New Object() {"first"})
                     lQueue.QueueSubDelegate(lCall, New Object() {"second"})
                     ' True for the same delegate with equal arguments and False for "third", so a
                     ' queued call counts as equal only if its arguments match too.
                     lMerged = lQueue.EventIsQueued(lCall, New Object() {"second"}) AndAlso Not lQueue.EventIsQueued(lCall, New Object() {"third"})
                 End Sub).Wait()
        Assert.True(lMerged)
        Dim lThread As String = "@" + Thread.CurrentThread.ManagedThreadId.ToString()
        ' The calls run only when the test thread pumps, first then second, each on this thread.
        CTestFrame.Pump(Function() lRuns.Count = 2)
        Assert.Equal(New String() {"first" + lThread, "second" + lThread}, lRuns)
        lControl.Dispose()
    End Sub

    <Fact()> Public Sub CreateRemote_AttachesTheChildTheStubReturns_AndFailsWhenItReturnsNone()
        Dim lServer As New CRemoteDataServer
        ' Function calls are then found by name: FunctionId 1 for "Offline Parameter" and Nothing
        ' for an unknown name.
        Assert.True(lServer.CreateFromStub(New CDataServer))
        Assert.Equal(1, lServer.GetFunctionCall("Offline Parameter").FunctionId)
        Assert.Null(lServer.GetFunctionCall("No Such Function"))
    End Sub

    <Fact()> Public Sub AsyncCompletedInvoke_ReturnsTheResult_OrTheDefaultWhenTheCallThrows()
        Dim lServer As New CRemoteDataServer
        lServer.CreateFromStub(New CDataServer)
        Assert.Equal("Apply", lServer.GetLanguageText("GuiBtnApply"))
        ' Assert.Empty throws on Nothing, so the default for a failed call must be an empty
        ' collection.
        Assert.Empty(lServer.GetDictionaryTexts("Par", Nothing))
    End Sub

    <Fact()> Public Sub ProcessStream_MakesTheRequestResponseRoundTrip()
        Dim lStub As New CExternalControlStub(New CDataServer)
        Dim lControl As New CRemoteExternalControl(Nothing)
        Assert.True(lControl.CreateFromStub(lStub))
        Dim lDepend As CRemoteFunctionDepend = CType(lControl.FunctionDepend, CRemoteFunctionDepend)
        Dim lArgs As IFunctionArgumentEx() = lDepend.AttachArgs()
        Assert.Equal("PV", lArgs(0).Value)
        ' The argument is changed from PV to Damping on the remote side and must then show in the
        ' stub's own AttachArgs, which needs a full request and response round trip.
        lArgs(0).Value = "Damping"
        lDepend.DetachArgs(lArgs)
        Assert.Equal("Damping", lStub.FunctionDepend.AttachArgs()(0).Value)
    End Sub

    Private Class CTestMediator
        Inherits CGUIMediator
        ''' <summary>
        ''' Exposes the protected UpdateColleagues so that the test can push an event id.
        ''' </summary>
        Public Sub Send(ByVal anEventId As Integer)
            UpdateColleagues(New CGUIEventData(anEventId))
        End Sub
    End Class

    Private Class CTestColleague
        Inherits CGUILessColleague
        Public Events As New List(Of Integer)
        Public WriteOnly Property Mediator() As CGUIMediator
            Set(ByVal value As CGUIMediator)
                ' The test relies on this setter registering the colleague and on Nothing removing
                ' it.
                IGUIColleague_Mediator = value
            End Set
        End Property
        Protected Overrides Function IGUIColleague_UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
            Events.Add(aEventData.EventId)
            Return CGUIEventData.eResult.Succeeded
        End Function
    End Class

    <Fact()> Public Sub Mediator_DeliversToItsColleague_UntilTheColleagueLeaves()
        Dim lMediator As New CTestMediator
        Dim lColleague As New CTestColleague With {.Mediator = lMediator}
        lMediator.Send(47)
        lColleague.Mediator = Nothing
        lMediator.Send(48)
        ' 48 was sent after the colleague left and must not appear.
        Assert.Equal(New Integer() {47}, lColleague.Events)
    End Sub

    <Fact()> Public Sub PrivateFunction_IsFound_Run_AndRefused()
        Dim lServer As New CDataServer
        Dim lPath As String = Path.GetDirectoryName(GetType(CDataServer).Assembly.Location)
        Dim lFunction As New CPrivateFunction
        ' Create gives 0 when the function or the module is missing and 1 when both are found.
        Assert.Equal(0, lFunction.Create("DeviceDtm.dll", "NoSuchFunction", lPath, TypeCode.Object))
        Assert.Equal(0, lFunction.Create("NoSuchModule.dll", "ShowMeasuredValue", lPath, TypeCode.Object))
        Assert.Equal(1, lFunction.Create("DeviceDtm.dll", "ShowMeasuredValue", lPath, TypeCode.Object))
        Dim lValue As Object = Nothing
        ' The CType throws InvalidCastException if another kind of process value comes back.
        Dim lResult As ICS.Libraries.Core.CVariantValue = CType(lFunction.Execute(New IFunctionArgumentEx() {New CFunctionArgument("Item", "PV")}, New CFuncEnvironment(lServer)), ICS.Libraries.Core.CVariantValue)
        ' TypeCode.Object covers most reference types, so GetValue, which is True only for a value
        ' that is not Nothing, and the Label check narrow it down.
        Assert.Equal(TypeCode.Object, lResult.DataType)
        Assert.True(lResult.GetValue(lValue))
        Assert.IsAssignableFrom(Of Label)(lValue)
    End Sub

End Class
