' Exposes the application environment to GUI code through the remoting layer by forwarding every
' member to an attached stub. Attach must succeed first, because it supplies the target that all
' members read. Config lookups, message display and error logging are sent through
' AsyncCompletedInvoke with delegates created once per instance, while the two properties read the
' target directly. DisplayMessage looks up a config value before each call to choose between a
' local message box and the remote environment.
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
    <ComVisible(False)> _
    Public Class CRemoteAppEnvironment
        Inherits CRemoteProxy
        Implements IGUIAppEnvironment

#Region "Private member"
        Private m_AppEnvironment As IGUIAppEnvironment = Nothing
#End Region

        Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean

            ' A stub that does not implement IGUIAppEnvironment is rejected before the base class
            ' sees it, and the current target is left as it was.
            If TypeOf aStub Is IGUIAppEnvironment = False Then Return False
            m_AppEnvironment = CType(aStub, IGUIAppEnvironment)
            Attach = MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_AppEnvironment
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUIAppEnvironment)
            End Get
        End Property

#Region "IGUIAppEnvironment implementation"

        Public ReadOnly Property ApplicationPath() As String Implements IGUIAppEnvironment.ApplicationPath
            Get
                Return m_AppEnvironment.ApplicationPath
            End Get
        End Property

        Public Overloads Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IGUIAppEnvironment.GetConfigValue
            ' The Static delegate is bound on the first call to the target attached at that moment
            ' and is reused on later calls, so a successful Attach must come before the first
            ' call.
            Static l_GetConfigValueDelegate As GetConfigValueDelegate = AddressOf m_AppEnvironment.GetConfigValue
            GetConfigValue = AsyncCompletedInvoke(l_GetConfigValueDelegate, New Object() {aKey, aDefaultValue}, Nothing)
        End Function

        Private Delegate Function GetConfigValueDelegate(ByVal aKey As String, ByVal aDefaultValue As Object) As Object

        Public Overloads Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = Windows.Forms.MessageBoxButtons.OK, Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = Windows.Forms.MessageBoxIcon.Exclamation, Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = Windows.Forms.MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult Implements IGUIAppEnvironment.DisplayMessage

            ' The Object result is converted to Boolean here, and the False default keeps remote
            ' display unless the key is set.
            If GetConfigValue("GUI.PrivateMessageBox", False) Then
                ' The local message box uses only the first five arguments, so the help file and
                ' help context are ignored on this path.
                Return MessageBox.Show(aMsgText, aTitle, aButtons, aIcon, aDefButton)
            Else
                Static l_DisplayMessageDelegate As DisplayMessageDelegate = AddressOf m_AppEnvironment.DisplayMessage
                ' DirectCast needs the invoke result to be a boxed DialogResult, so the fallback
                ' passed in is of that type as well.
                Return DirectCast(AsyncCompletedInvoke(l_DisplayMessageDelegate, New Object() {aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext}, Windows.Forms.DialogResult.Cancel), System.Windows.Forms.DialogResult)
            End If
        End Function

        Private Delegate Function DisplayMessageDelegate(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As System.Windows.Forms.MessageBoxButtons, ByVal aIcon As System.Windows.Forms.MessageBoxIcon, ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton, ByVal aHelpFile As String, ByVal aHelpContext As String) As System.Windows.Forms.DialogResult

        Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IGUIAppEnvironment.LogErrorMessage
            Static l_LogErrorMessageDelegate As LogErrorMessageDelegate = AddressOf m_AppEnvironment.LogErrorMessage
            ' Whatever the invoke returns is discarded, since logging returns no value.
            AsyncCompletedInvoke(l_LogErrorMessageDelegate, New Object() {aMsgText}, Nothing)
        End Sub

        Private Delegate Sub LogErrorMessageDelegate(ByVal aMsgText As String)

        ''' <summary>
        ''' Read directly from the target without AsyncCompletedInvoke, like ApplicationPath.
        ''' </summary>
        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IGUIAppEnvironment.PrivateDialogEnabled
            Get
                Return m_AppEnvironment.PrivateDialogEnabled
            End Get
        End Property


#End Region
    End Class
End Namespace
