' Proxies a function dependency that runs the function in this process while its arguments live on
' the remote side. Creating the well-known objects builds an environment proxy and sends
' "$GetFunction", whose response gives the module name, name and application path used to create a
' local CPrivateFunction. "$AttachArgs" fetches the arguments into m_FuncArgs, and "$DetachArgs"
' packs them back into the outgoing request. Execute and Update wrap each local run in that attach
' and detach pair.
Imports ICS.Libraries.Core
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace Remoting
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteFunctionDepend
	Inherits CRemoteProxy
	Implements IFunctionDepend

	''' <summary>
	''' Created from the "$GetFunction" response and used as the dispatch target; it is Nothing
	''' until that response arrives.
	''' </summary>
	Private m_Function As CPrivateFunction = Nothing

	''' <summary>
	''' Filled by the "$AttachArgs" response and sent back by "$DetachArgs".
	''' </summary>
	Private m_FuncArgs As IFunctionArgumentEx() = Nothing

	Private m_Environment As IAppEnvironment = Nothing

	Public Sub New(ByVal aCreator As CRemoteProxy)
		MyBase.New(aCreator)
	End Sub

	Private Function CreateAppEnvironment() As CRemoteFuncAppEnvironment
		Dim lRemoteFuncApp As New CRemoteFuncAppEnvironment(Me)
		If lRemoteFuncApp.CreateRemote Then Return lRemoteFuncApp
		Return Nothing
	End Function

	''' <summary>
	''' The environment proxy is created before "$GetFunction" is requested. The result is that of
	''' ProcessStream.
	''' </summary>
	Protected Overrides Function CreateWellKnownObjects() As Boolean
		m_Environment = CreateAppEnvironment()

		Dim lFormatter As New CPackedFormatter
		lFormatter.Add("$Method", "$GetFunction")
		Return ProcessStream(lFormatter)
	End Function

	''' <summary>
	''' "$DetachArgs" packs m_FuncArgs, the array last filled by "$AttachArgs", not the array passed
	''' to DetachArgs. Any other method returns True.
	''' </summary>
	Public Overrides Function ProcessPackedRequest( _
		ByVal aMessageStream As CMessageStream _
		) As Boolean
		Select Case aMessageStream.StringItem("$Method")
			Case "$DetachArgs"
				Return Business.Remoting.CRemoteFunctionDepend.PackArgs(m_FuncArgs, aMessageStream)
		End Select
		Return True
	End Function
	Public Overrides Function ProcessPackedResponse( _
		ByVal aMessageStream As CMessageStream _
		) As Boolean
		Select Case aMessageStream.StringItem("$Method")
			Case "$AttachArgs"
				m_FuncArgs = Business.Remoting.CRemoteFunctionDepend.UnpackArgs(aMessageStream)
				Return (m_FuncArgs IsNot Nothing)

			Case "$GetFunction"
				Dim lModuleName, lName, lAppPath As String
				lModuleName = aMessageStream.StringItem("ModuleName")
				lName = aMessageStream.StringItem("Name")
				lAppPath = aMessageStream.StringItem("AppPath")
				m_Function = New CPrivateFunction
				' Succeeds only when Create returns exactly 1; any other code leaves an unusable
				' m_Function and returns False.
				Return m_Function.Create(lModuleName, lName, lAppPath, TypeCode.Object) = 1
		End Select
		Return True
	End Function

	Public Overrides ReadOnly Property DispatchInterface() As Object
		Get
			Return m_Function
		End Get
	End Property
	Public Overrides ReadOnly Property RemoteType() As System.Type
		Get
			Return GetType(IFunctionDepend)
		End Get
	End Property

	''' <summary>
	''' The response handler stores the unpacked array in m_FuncArgs. Nothing is returned when
	''' stream processing fails or unpacking yields Nothing.
	''' </summary>
	Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
		Dim lFormatter As New CPackedFormatter
		lFormatter.Add("$Method", "$AttachArgs")
		If ProcessStream(lFormatter) Then
			Return m_FuncArgs
		End If
		Return Nothing
	End Function

	Public Sub DetachArgs(ByVal aFuncArgs As IFunctionArgumentEx()) Implements IFunctionDepend.DetachArgs
		Dim lFormatter As New CPackedFormatter
		lFormatter.Add("$Method", "$DetachArgs")
		ProcessStream(lFormatter)
	End Sub

	''' <summary>
	''' Attaches the arguments, runs the function locally with the environment proxy and detaches
	''' the arguments again, whatever the function returns. A value is
	''' returned only when its data type is Object; otherwise the result is Nothing.
	''' </summary>
	Public Function Execute() As Object Implements IFunctionDepend.Execute
		Dim lFuncArgs As IFunctionArgumentEx() = AttachArgs()
		If lFuncArgs Is Nothing Then Return Nothing

		'Im Proxy direkt aufrufen
		Dim lExecuteValue As ICS.Libraries.ProcessModel.CProcessValue = m_Function.Execute(lFuncArgs, m_Environment)
		DetachArgs(lFuncArgs)
		If CType(lExecuteValue, CVariantValue).DataType <> TypeCode.Object Then Return Nothing

		Dim lValue As Object = Nothing
		If Not CType(lExecuteValue, CVariantValue).GetValue(lValue) Then Return Nothing

		Return lValue
	End Function

	''' <summary>
	''' Wraps the shared CPrivateFunction.Update in an attach and detach pair, as Execute does.
	''' Unlike Execute, it calls Update even when AttachArgs returned Nothing.
	''' </summary>
	Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
		Dim bReturn As Boolean
		Dim lFuncArgs As IFunctionArgumentEx() = AttachArgs()
		bReturn = CPrivateFunction.Update(apUpdate, lFuncArgs, m_Environment)
		DetachArgs(lFuncArgs)
		Return bReturn
	End Function

	Public Function GetFunctionInfo() As System.Collections.IDictionary Implements IFunctionDepend.GetFunctionInfo
		Return m_Function.GetFunctionInfo
	End Function

	Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
		Get
			' Each read builds a new environment proxy, separate from the m_Environment used by
			' Execute and Update, and returns Nothing if its remote side cannot be created.
			Return CreateAppEnvironment()
		End Get
	End Property
End Class
End Namespace
