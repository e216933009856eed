' Proxies a remote communication object and keeps one shared instance per key string in a shared
' table. Create returns the cached instance for a key, or builds one and caches it only when its
' remote side is created. Attach stores the stub as the dispatch target. Incoming packed requests
' either schedule event raising or dispose the cached instance. Event raising reads a statement
' count from the stream and raises ErrorAsync, ReadAsync or WriteAsync for each statement, moving
' to SyncControl's thread when a call arrives on another thread.
Imports System.Windows.Forms
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace Remoting

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteCommunication
	Inherits CRemoteProxy
	Implements ICommunicationRemote

#Region "Events"
	Public Shadows Event OnDisconnect(ByVal aComm As ICommunicationRemote) Implements ICommunicationRemote.OnDisconnect
	Public Event ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.ErrorAsync
	Private Event CreateEventStreamEvent As ICommunicationRemote.CreateEventStreamEventHandler Implements ICommunicationRemote.CreateEventStream
	Public Event WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.WriteAsync
	Public Event ReadAsyncEvent As ReadResultEventHandler Implements ICommunicationRemote.ReadAsync
#End Region

#Region "Member"
	''' <summary>
	''' Shared by all instances and keyed by the string given to Create; Create and Disconnect lock
	''' it so that each lookup and its add or remove happen as one step.
	''' </summary>
	Private Shared m_Communications As New Hashtable()
	Private m_Communication As ICommunicationRemote = Nothing
	''' <summary>
	''' When set and called from another thread, RaiseEvents moves the raising of events onto this
	''' control's thread.
	''' </summary>
	Private m_ICSyncControl As Control = Nothing
	Private m_strKey As String = String.Empty
#End Region

	Public Sub New(ByVal astrKey As String, ByVal aCreator As CRemoteProxy)
		MyBase.New(aCreator)
		m_strKey = astrKey
	End Sub

#Region "EventSync"
	''' <summary>
	''' Statement i is read under the id CRemoteFormatter.StatementId(i), and its arguments are
	''' unpacked by the same index. An unknown statement name returns False at once and skips the
	''' rest; an exception in one statement is traced and the loop goes on. Example: with a count of
	''' 3 and an unknown second statement, only the first event is raised and the result is False.
	''' </summary>
	Private Function SyncRaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
		Dim lStmntCount As Integer = aMessageStream.IntItem("$StmntCount")
		For i As Integer = 0 To lStmntCount - 1
			Try
				Dim lStatementStr As String = aMessageStream.StringItem(CRemoteFormatter.StatementId(i))
				Select Case lStatementStr
					Case "$ErrorAsyncEvent" 'RemoteObjectEvent
						Dim lPackedArgs As ICommunicationItemEventArgs = Business.Remoting.CRemoteCommunication.UnpackArg(i, aMessageStream)
						RaiseEvent ErrorAsyncEvent(lPackedArgs)

					Case "$ReadAsyncEvent" 'RemoteObjectEvent
						Dim lPackedArgs As IReadItemEventArgs = Business.Remoting.CRemoteCommunication.UnpackReadArg(i, aMessageStream)
						RaiseEvent ReadAsyncEvent(lPackedArgs)

					Case "$WriteAsyncEvent" 'RemoteObjectEvent
						Dim lPackedArgs As ICommunicationItemEventArgs = Business.Remoting.CRemoteCommunication.UnpackArg(i, aMessageStream)
						RaiseEvent WriteAsyncEvent(lPackedArgs)


					Case Else
						Return False
				End Select
			Catch lException As Exception
				TraceError(lException.Message)
			End Try
		Next i
		Return True
	End Function
	Private Function RaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
		Dim bReturn As Boolean = False
		If Not m_ICSyncControl Is Nothing AndAlso m_ICSyncControl.InvokeRequired Then
			' Static local, created once per instance on the first call that needs marshalling and
			' reused after that.
			Static lRaiseEvents As New RaiseEventsDelegate(AddressOf SyncRaiseEvents)
			' Control.Invoke blocks until the control's thread has run SyncRaiseEvents, then
			' passes its Boolean back.
			bReturn = DirectCast(m_ICSyncControl.Invoke(lRaiseEvents, _
				New Object() {aMessageStream}), Boolean)
		Else
			bReturn = SyncRaiseEvents(aMessageStream)
		End If
		Return bReturn
	End Function
#End Region

	''' <summary>
	''' Disposes the instance cached under this object's key and removes the entry. Does nothing
	''' when the key is not in the table.
	''' </summary>
	Protected Sub Disconnect()
		SyncLock m_Communications
			If Not m_Communications.Contains(m_strKey) Then Exit Sub
			Dim lComm As CRemoteCommunication = CType(m_Communications(m_strKey), CRemoteCommunication)
			lComm.IDisposable_Dispose()
			m_Communications.Remove(m_strKey)
		End SyncLock
	End Sub

	''' <summary>
	''' Rejects a stub that does not implement ICommunicationRemote, so m_Communication stays
	''' unchanged.
	''' </summary>
	Protected Overloads Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
		If TypeOf (aStub) IsNot ICommunicationRemote Then Return False
		m_Communication = CType(aStub, ICommunicationRemote)
		Return MyBase.Attach(aStub)
	End Function

	''' <summary>
	''' For a key already cached, the existing instance is returned and aCreator is ignored. If
	''' CreateRemote fails, nothing is cached and Nothing is returned, so a later call with the same
	''' key tries again.
	''' </summary>
	Public Shared Function Create(ByVal astrKey As String, ByVal aCreator As CRemoteProxy) As CRemoteCommunication
		SyncLock m_Communications
			If m_Communications.Contains(astrKey) Then
				Return CType(m_Communications(astrKey), CRemoteCommunication)
			End If
			Dim lComm As New CRemoteCommunication(astrKey, aCreator)

			If lComm.CreateRemote Then
				m_Communications.Add(astrKey, lComm)
				Return lComm
			End If
		End SyncLock
		Return Nothing
	End Function

	''' <summary>
	''' "$RaiseEvents" is passed to AsyncInvoke rather than run here. Both handled methods return
	''' True, and any other method name returns False.
	''' </summary>
	Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
		Dim lMethod As String = aMessageStream.StringItem("$Method")
		Select Case lMethod
			Case "$RaiseEvents"
				AsyncInvoke(New ProcessPackedRequestDelegate(AddressOf RaiseEvents), _
					New Object() {aMessageStream}, False)
			Case "$DisconnectEvent"
				Disconnect()
			Case Else
				Return False
		End Select
		Return True
	End Function

	Public Overrides ReadOnly Property DispatchInterface() As Object
		Get
			Return m_Communication
		End Get
	End Property

	Public Overrides ReadOnly Property RemoteType() As System.Type
		Get
			Return GetType(ICommunicationRemote)
		End Get
	End Property

	Public Property SyncControl() As Control Implements ICommunicationRemote.SyncControl
		Get
			Return m_ICSyncControl
		End Get
		Set(ByVal Value As Control)
			m_ICSyncControl = Value
		End Set
	End Property

	Private Delegate Function OpenConnectionDelegate(ByVal anValidate As TValidateType) As Boolean
	Private Delegate Function ProcessPackedRequestDelegate(ByVal aMessageStream As CMessageStream) As Boolean
	Private Delegate Function RaiseEventsDelegate(ByVal aMessageStream As CMessageStream) As Boolean
	Private Delegate Sub readAsync2Delegate(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItem As String)
	Private Delegate Sub readAsyncGroup2Delegate(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItems As String())
	Private Delegate Sub readAsyncGroupDelegate(ByVal a_strItems As String())
	Private Delegate Sub readWriteCompleteDeviceAsyncDelegate(ByVal a_ProgressDelegate As ProgressDelegate)
	Private Delegate Sub writeAsyncGroupDelegate(ByVal a_strItems As String(), ByVal a_strValues As String())
End Class

End Namespace
