' Proxies the application environment, passing most property reads straight to the IAppEnvironment
' stub stored by Attach. Because every member dereferences that stub, Attach must run before any
' member is used. Communication hands out the communication proxy cached for this environment's
' SystemTag. GetConfigValue and ShowMessage call the stub through AsyncCompletedInvoke with a
' fallback value, and ShowMessage can instead show the box locally, depending on a configuration
' key.
Imports System.Windows.Forms

Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.PrivateFunctions

Namespace Remoting
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteFuncAppEnvironment
	Inherits CRemoteProxy
	Implements IAppEnvironment

	''' <summary>
	''' Nothing until Attach accepts a stub that implements IAppEnvironment.
	''' </summary>
	Private m_AppEnvironment As IAppEnvironment = Nothing
	Public Sub New(ByVal aCreator As CRemoteProxy)
		MyBase.New(aCreator)
	End Sub

	Private Function CreateCommunication() As CRemoteCommunication
		' Keyed by SystemTag, so all callers with the same tag share one cached communication
		' proxy. Returns Nothing if the remote side cannot be created.
		Return CRemoteCommunication.Create(m_AppEnvironment.SystemTag, Me)
	End Function

	Protected Overloads Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
		If TypeOf (aStub) IsNot IAppEnvironment Then Return False
		m_AppEnvironment = CType(aStub, IAppEnvironment)
		Return MyBase.Attach(aStub)
	End Function

	Public Overrides ReadOnly Property DispatchInterface() As Object
		Get
			Return m_AppEnvironment
		End Get
	End Property

	Public Overrides ReadOnly Property RemoteType() As System.Type
		Get
			Return GetType(IAppEnvironment)
		End Get
	End Property

	Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
		Get
			Return m_AppEnvironment.ApplicationRemoteControl
		End Get
	End Property

	Public ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
		Get
			Return m_AppEnvironment.AppPath
		End Get
	End Property

	''' <summary>
	''' Each read calls Create, which returns the same cached proxy for an unchanged SystemTag
	''' instead of building a new one.
	''' </summary>
	Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
		Get
			Return Me.CreateCommunication()
		End Get
	End Property

	Public ReadOnly Property CurrentAction() As MIDETRA.DTM.PrivateFunctions.TCurrentAction Implements IAppEnvironment.CurrentAction
		Get
			Return m_AppEnvironment.CurrentAction
		End Get
	End Property

	Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
		Return m_AppEnvironment.GetObjectFromToken(a_strToken)
	End Function

	Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
		Get
			Return m_AppEnvironment.Language
		End Get
	End Property

	Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
		Get
			Return m_AppEnvironment.OperationPhase
		End Get
	End Property

	Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
		Get
			Return m_AppEnvironment.PrivateDialogEnabled
		End Get
	End Property
	Private Delegate Function ShowMessageDelegate( _
		ByVal aMsgText As String, _
		ByVal aTitle As String, _
		ByVal aButtons As MessageBoxButtons, _
		ByVal aIcon As MessageBoxIcon, _
		ByVal aDefButton As MessageBoxDefaultButton _
		) As DialogResult
	''' <summary>
	''' The "GUI.PrivateMessageBox" flag, default False, is itself read remotely through
	''' GetConfigValue. When it is True, the box is shown in this process. Otherwise the call goes
	''' to the environment, with Cancel given to AsyncCompletedInvoke as the fallback result.
	''' </summary>
	Public Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IAppEnvironment.ShowMessage
		If CType(Me.GetConfigValue("GUI.PrivateMessageBox", False), Boolean) Then
			Return MessageBox.Show(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton)
		Else
			' Static per instance, so the delegate stays bound to the stub that m_AppEnvironment
			' held at the first call; a later Attach does not rebind it.
			Static lShowMessage As New ShowMessageDelegate(AddressOf m_AppEnvironment.ShowMessage)
			Return DirectCast(AsyncCompletedInvoke(lShowMessage, New Object() {a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton}, DialogResult.Cancel), DialogResult)
		End If
	End Function

	Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
		Get
			Return m_AppEnvironment.SystemTag
		End Get
	End Property

	Public ReadOnly Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
		Get
			Return m_AppEnvironment.UserLevel
		End Get
	End Property

	Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
		Get
			Return m_AppEnvironment.VersionInformationName
		End Get
	End Property
	Private Delegate Function GetConfigValueDelegate(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
	Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
		' Bound once per instance, like the ShowMessage delegate. Nothing is given to
		' AsyncCompletedInvoke as the fallback result.
		Static lGetConfigValue As New GetConfigValueDelegate(AddressOf m_AppEnvironment.GetConfigValue)
		Return AsyncCompletedInvoke(lGetConfigValue, New Object() {astrKey, aDefaultValue}, Nothing)
	End Function
End Class
End Namespace
