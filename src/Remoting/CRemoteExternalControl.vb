Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting

Namespace Remoting

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteExternalControl
	Inherits CRemoteProxy
	Implements IDtmExternalControl

	''' <summary>
	''' Holds the stub accepted by Attach, typed as IDtmExternalControl; it stays Nothing until a
	''' stub passes the type check.
	''' </summary>
	Private m_ExternalControl As IDtmExternalControl = Nothing

	Public Sub New(ByVal aCreator As CRemoteProxy)
		MyBase.New(aCreator)
	End Sub

	Private Function CreateFunctionDepend() As CRemoteFunctionDepend
		' The new proxy is given this object as its creator, the same way this class receives its
		' own creator in the constructor.
		Dim lRemoteFunctionDepend As New CRemoteFunctionDepend(Me)
		If lRemoteFunctionDepend.CreateRemote Then Return lRemoteFunctionDepend
		Return Nothing
	End Function

	''' <summary>
	''' Stubs not implementing IDtmExternalControl are rejected.
	''' </summary>
	Protected Overloads Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
		If TypeOf (aStub) IsNot IDtmExternalControl Then Return False
		' This field is set before the base Attach runs, so it keeps the stub even when
		' MyBase.Attach returns False.
		m_ExternalControl = CType(aStub, IDtmExternalControl)
		Return MyBase.Attach(aStub)
	End Function

	Public Overrides ReadOnly Property DispatchInterface() As Object
		Get
			' Gives Nothing until Attach has accepted a stub.
			Return m_ExternalControl
		End Get
	End Property
	Public Overrides ReadOnly Property RemoteType() As System.Type
		Get
			Return GetType(IDtmExternalControl)
		End Get
	End Property

	''' <summary>
	''' Each read builds and connects a new CRemoteFunctionDepend, which is not cached. Nothing
	''' comes back when CreateRemote fails.
	''' </summary>
	Public ReadOnly Property FunctionDepend() As IFunctionDepend Implements IDtmExternalControl.FunctionDepend
		Get
			Return Me.CreateFunctionDepend
		End Get
	End Property

End Class

End Namespace
