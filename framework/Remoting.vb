Imports System.Threading

Namespace MIDETRA.DTM.Remoting

#Region "Messages"
    ''' <summary>
    ''' Named items of a packed request or response.
    ''' </summary>
    <Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CMessageStream
        Private m_Items As New Hashtable

        ''' <summary>
        ''' An item that was never set reads as String.Empty.
        ''' </summary>
        Public Property StringItem(ByVal aKey As String) As String
            Get
                If Not m_Items.Contains(aKey) Then Return String.Empty
                Return CStr(m_Items(aKey))
            End Get
            Set(ByVal value As String)
                m_Items(aKey) = value
            End Set
        End Property

        ''' <summary>
        ''' An item that was never set reads as 0.
        ''' </summary>
        Public Property IntItem(ByVal aKey As String) As Integer
            Get
                If Not m_Items.Contains(aKey) Then Return 0
                Return CInt(m_Items(aKey))
            End Get
            Set(ByVal value As Integer)
                m_Items(aKey) = value.ToString()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Builds a message stream item by item.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CPackedFormatter
        Private m_Stream As New CMessageStream

        Public Sub Add(ByVal aKey As String, ByVal aValue As String)
            m_Stream.StringItem(aKey) = aValue
        End Sub

        Public ReadOnly Property Stream() As CMessageStream
            Get
                Return m_Stream
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Names the statements of a packed request: "$StmntCount" holds their number and
    ''' StatementId(i) the name of statement i.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFormatter
        Public Shared Function StatementId(ByVal aIndex As Integer) As String
            Return "$Stmnt" + aIndex.ToString()
        End Function
    End Class
#End Region

#Region "Objects"
    ''' <summary>
    ''' An object that is used across AppDomains and lives as long as its AppDomain.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteObject
        Inherits MarshalByRefObject
        Implements IDisposable

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Overridable Sub IDisposable_Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The served side: an object of the DTM that proxies attach to. It answers a proxy's
    ''' CreateRemote with the child object, its ProcessStream with a response, and sends packed
    ''' requests to the proxies attached to it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteStub
        Inherits CRemoteObject

        Private m_Proxies As New List(Of CRemoteProxy)

        ''' <summary>
        ''' The object whose interface the proxies use.
        ''' </summary>
        Public Overridable ReadOnly Property DispatchInterface() As Object
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Returns the child object of interface aType that aArgs name, or Nothing.
        ''' </summary>
        Public Overridable Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            Return Nothing
        End Function

        ''' <summary>
        ''' Answers a packed request; the response carries the request's items.
        ''' </summary>
        Public Overridable Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As CMessageStream
            Return aMessageStream
        End Function

        Public Sub AttachProxy(ByVal aProxy As CRemoteProxy)
            SyncLock m_Proxies
                m_Proxies.Add(aProxy)
            End SyncLock
        End Sub

        Public Sub DetachProxy(ByVal aProxy As CRemoteProxy)
            SyncLock m_Proxies
                m_Proxies.RemoveAll(Function(lProxy) lProxy Is aProxy)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sends the request to every attached proxy; a proxy that cannot be reached is dropped.
        ''' </summary>
        Protected Sub SendPackedRequest(ByVal aMessageStream As CMessageStream)
            Dim lProxies() As CRemoteProxy
            SyncLock m_Proxies
                lProxies = m_Proxies.ToArray()
            End SyncLock
            For Each lProxy As CRemoteProxy In lProxies
                Try
                    lProxy.ProcessPackedRequest(aMessageStream)
                Catch ex As Exception
                    Trace.WriteLine("CRemoteStub.SendPackedRequest: " + ex.Message)
                    DetachProxy(lProxy)
                End Try
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The using side: stands for a stub of the DTM, which it asks for its children.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class CRemoteProxy
        Inherits CRemoteObject

        Public Delegate Function FuncRetBooleanDelegate() As Boolean
        Public Delegate Function FuncStringRetBooleanDelegate(ByVal astrValue As String) As Boolean
        Public Delegate Function FuncStringRetStringDelegate(ByVal astrValue As String) As String
        Public Delegate Function FuncStringRetHashTableDelegate(ByVal astrValue As String) As Hashtable
        Public Delegate Function FuncRetHashTableDelegate() As Hashtable
        Public Delegate Function FuncBooleanStringRetBooleanDelegate(ByVal abValue As Boolean, ByVal astrValue As String) As Boolean
        Public Delegate Sub SubStringDelegate(ByVal astrValue As String)
        Public Delegate Sub SubStringBooleanDelegate(ByVal astrValue As String, ByVal abValue1 As Boolean, ByVal abValue2 As Boolean)

        Private m_Creator As CRemoteProxy
        Private m_Stub As CRemoteStub

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal aCreator As CRemoteProxy)
            m_Creator = aCreator
        End Sub

        Public MustOverride ReadOnly Property DispatchInterface() As Object
        Public MustOverride ReadOnly Property RemoteType() As Type

        ''' <summary>
        ''' Asks the creator's stub for the child that aArgs name and attaches it.
        ''' </summary>
        Public Function CreateRemote(ByVal ParamArray aArgs() As String) As Boolean
            If m_Creator Is Nothing OrElse m_Creator.m_Stub Is Nothing Then Return False
            Dim lStub As CRemoteStub
            Try
                lStub = m_Creator.m_Stub.CreateStub(RemoteType, aArgs)
            Catch ex As Exception
                TraceError(ex.Message)
                Return False
            End Try
            If lStub Is Nothing Then Return False
            Return CreateFromStub(lStub)
        End Function

        Public Function CreateFromStub(ByVal aStub As CRemoteStub) As Boolean
            If Not Attach(aStub) Then Return False
            Return CreateWellKnownObjects()
        End Function

        ''' <summary>
        ''' Keeps the stub and registers this proxy with it.
        ''' </summary>
        Protected Overridable Function Attach(ByVal aStub As CRemoteStub) As Boolean
            m_Stub = aStub
            aStub.AttachProxy(Me)
            Return True
        End Function

        Protected Overridable Function CreateWellKnownObjects() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Adds to a request before it is sent, or answers a request the stub sends.
        ''' </summary>
        Public Overridable Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        Public Overridable Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The request/response round trip with the stub.
        ''' </summary>
        Protected Function ProcessStream(ByVal aFormatter As CPackedFormatter) As Boolean
            Dim lRequest As CMessageStream = aFormatter.Stream
            If Not ProcessPackedRequest(lRequest) Then Return False
            Dim lResponse As CMessageStream = m_Stub.ProcessPackedRequest(lRequest)
            If lResponse Is Nothing Then Return False
            Return ProcessPackedResponse(lResponse)
        End Function

        ''' <summary>
        ''' Runs the delegate on a worker thread while this thread keeps pumping window messages,
        ''' so calls of the served side back into this screen cannot deadlock. Returns the result,
        ''' or aDefault when the call throws.
        ''' </summary>
        Protected Function AsyncCompletedInvoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object, ByVal aDefault As Object) As Object
            Dim lResult As Object = aDefault
            Dim lDone As New ManualResetEvent(False)
            ThreadPool.QueueUserWorkItem( _
                Sub(lState As Object)
                    Try
                        lResult = Invoke(aDelegate, aArgs)
                    Catch ex As Exception
                        TraceError(If(ex.InnerException, ex).Message)
                        lResult = aDefault
                    Finally
                        lDone.Set()
                    End Try
                End Sub)
            While Not lDone.WaitOne(10)
                Application.DoEvents()
            End While
            lDone.Close()
            Return lResult
        End Function

        ''' <summary>
        ''' Runs the delegate on a worker thread without waiting for it (callers pass False for
        ''' abWaitForCompletion); an exception is traced.
        ''' </summary>
        Protected Sub AsyncInvoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object, ByVal abWaitForCompletion As Boolean)
            ThreadPool.QueueUserWorkItem( _
                Sub(lState As Object)
                    Try
                        Invoke(aDelegate, aArgs)
                    Catch ex As Exception
                        TraceError(If(ex.InnerException, ex).Message)
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Calls the delegate through its own Invoke method. Mono fails to reflect on the interface
        ''' methods of a remote object when DynamicInvoke would.
        ''' </summary>
        Private Shared Function Invoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object) As Object
            Return aDelegate.GetType().GetMethod("Invoke").Invoke(aDelegate, aArgs)
        End Function

        Protected Sub TraceError(ByVal aMessage As String)
            Trace.WriteLine(Me.GetType().Name + " ERROR: " + aMessage)
        End Sub

        ''' <summary>
        ''' Leaves the stub, which then sends this proxy nothing more.
        ''' </summary>
        Public Overrides Sub IDisposable_Dispose()
            If m_Stub IsNot Nothing Then m_Stub.DetachProxy(Me)
            m_Stub = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Connects a screen to a DTM that lives in another AppDomain.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteService
        Public Enum rsState
            rsNotStarted
            rsStarted
            rsActive
        End Enum

        Private m_RootStub As CRemoteStub

        ''' <summary>
        ''' Readies the client side. Calls into another AppDomain of this process need no channel.
        ''' </summary>
        Public Shared Sub startCientRemoting(ByVal aDtm As Object)
        End Sub

        ''' <summary>
        ''' Returns the DTM's data server as the root stub.
        ''' </summary>
        Public Function ConnectRootStub(ByVal aDtm As Object) As CRemoteStub
            m_RootStub = TryCast(aDtm.DataServer, CRemoteStub)
            Return m_RootStub
        End Function

        Public Sub DisConnect()
            m_RootStub = Nothing
        End Sub
    End Class
#End Region

#Region "Call queues"
    ''' <summary>
    ''' Queues calls for the control's thread and runs them there in order.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDelegateAsyncCallQueue
        Private m_Synchronizer As Func(Of System.ComponentModel.ISynchronizeInvoke)
        Private m_Queue As New List(Of KeyValuePair(Of [Delegate], Object()))

        Public Sub New(ByVal aSynchronizer As Func(Of System.ComponentModel.ISynchronizeInvoke))
            m_Synchronizer = aSynchronizer
        End Sub

        Public Function MarshalRequired() As Boolean
            Return m_Synchronizer().InvokeRequired
        End Function

        ''' <summary>
        ''' Keeps the call and posts a flush to the control's thread.
        ''' </summary>
        Public Sub QueueSubDelegate(ByVal aDelegate As [Delegate], ByVal aParameters() As Object)
            SyncLock m_Queue
                m_Queue.Add(New KeyValuePair(Of [Delegate], Object())(aDelegate, aParameters))
            End SyncLock
            m_Synchronizer().BeginInvoke(New MethodInvoker(AddressOf Flush), Nothing)
        End Sub

        ''' <summary>
        ''' Runs the calls queued now, in order.
        ''' </summary>
        Public Sub Flush()
            Dim lCalls() As KeyValuePair(Of [Delegate], Object())
            SyncLock m_Queue
                lCalls = m_Queue.ToArray()
                m_Queue.Clear()
            End SyncLock
            For Each lCall As KeyValuePair(Of [Delegate], Object()) In lCalls
                lCall.Key.DynamicInvoke(lCall.Value)
            Next
        End Sub

        ''' <summary>
        ''' Flushes on the control's thread and waits for it.
        ''' </summary>
        Public Sub FlushSynchronized()
            If MarshalRequired() Then
                m_Synchronizer().Invoke(New MethodInvoker(AddressOf Flush), Nothing)
            Else
                Flush()
            End If
        End Sub

        Public Sub Clear()
            SyncLock m_Queue
                m_Queue.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' True when a call of the same delegate with equal parameters is waiting.
        ''' </summary>
        Public Function EventIsQueued(ByVal aDelegate As [Delegate], ByVal aParameters() As Object) As Boolean
            SyncLock m_Queue
                For Each lCall As KeyValuePair(Of [Delegate], Object()) In m_Queue
                    If lCall.Key.Equals(aDelegate) AndAlso ParametersEqual(lCall.Value, aParameters) Then Return True
                Next
            End SyncLock
            Return False
        End Function

        Private Shared Function ParametersEqual(ByVal aFirst() As Object, ByVal aSecond() As Object) As Boolean
            If aFirst Is Nothing OrElse aSecond Is Nothing Then Return aFirst Is aSecond
            If aFirst.Length <> aSecond.Length Then Return False
            For i As Integer = 0 To aFirst.Length - 1
                If Not Object.Equals(aFirst(i), aSecond(i)) Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Runs calls on the control's thread and returns their results.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDelegateSyncCallQueue
        Private m_Synchronizer As Func(Of System.ComponentModel.ISynchronizeInvoke)

        Public Sub New(ByVal aSynchronizer As Func(Of System.ComponentModel.ISynchronizeInvoke))
            m_Synchronizer = aSynchronizer
        End Sub

        Public Function MarshalRequired() As Boolean
            Return m_Synchronizer().InvokeRequired
        End Function

        Public Function InvokeSynchronizeThread(ByVal aDelegate As [Delegate], ByVal ParamArray aArgs() As Object) As Object
            If MarshalRequired() Then Return m_Synchronizer().Invoke(aDelegate, aArgs)
            Return aDelegate.DynamicInvoke(aArgs)
        End Function
    End Class
#End Region

End Namespace
