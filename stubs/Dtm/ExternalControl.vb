' Stand-in for the DTM's external control function: the private function that shows the measured
' value of the simulated device, its arguments and environment, and the device communication
' whose events the function shows.
Imports System.IO
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.DeviceDTM.Business

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CExternalControlStub
        Inherits CRemoteStub
        Implements IDtmExternalControl

        Public Sub New(ByVal aServer As CDataServer)
            FunctionDepend = New CFunctionDepend(aServer)
        End Sub

        Public ReadOnly Property FunctionDepend() As IFunctionDepend Implements IDtmExternalControl.FunctionDepend

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IFunctionDepend) Then Return CType(FunctionDepend, CRemoteStub)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The private function ShowMeasuredValue of this assembly with its argument, the item shown.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CFunctionDepend
        Inherits CRemoteStub
        Implements IFunctionDepend

        Private m_Args As IFunctionArgumentEx() = {New CFunctionArgument("Item", "PV")}
        Private m_Function As New CPrivateFunction
        Private m_Info As New Hashtable

        Public Sub New(ByVal aServer As CDataServer)
            Environment = New CFuncEnvironment(aServer)
            m_Info("ModuleName") = Path.GetFileName(GetType(CFunctionDepend).Assembly.Location)
            m_Info("Name") = "ShowMeasuredValue"
            m_Info("AppPath") = Environment.AppPath
        End Sub

        Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
            Return m_Args
        End Function

        Public Sub DetachArgs(ByVal aFuncArgs As IFunctionArgumentEx()) Implements IFunctionDepend.DetachArgs
            If aFuncArgs IsNot Nothing Then m_Args = aFuncArgs
        End Sub

        ''' <summary>
        ''' Runs the private function; Nothing when it cannot be found.
        ''' </summary>
        Public Function Execute() As Object Implements IFunctionDepend.Execute
            If m_Function.Create(CStr(m_Info("ModuleName")), CStr(m_Info("Name")), CStr(m_Info("AppPath")), TypeCode.Object) <> 1 Then Return Nothing
            Dim lValue As Object = Nothing
            CType(m_Function.Execute(AttachArgs(), Environment), ICS.Libraries.Core.CVariantValue).GetValue(lValue)
            Return lValue
        End Function

        Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
            Return CPrivateFunction.Update(apUpdate, AttachArgs(), Environment)
        End Function

        Public Function GetFunctionInfo() As IDictionary Implements IFunctionDepend.GetFunctionInfo
            Return m_Info
        End Function

        Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment

        ''' <summary>
        ''' Answers the proxy: where the function is, its arguments, and the arguments handed back.
        ''' </summary>
        Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As CMessageStream
            Select Case aMessageStream.StringItem("$Method")
                Case "$GetFunction"
                    For Each lKey As String In New String() {"ModuleName", "Name", "AppPath"}
                        aMessageStream.StringItem(lKey) = CStr(m_Info(lKey))
                    Next
                Case "$AttachArgs"
                    Remoting.CRemoteFunctionDepend.PackArgs(m_Args, aMessageStream)
                Case "$DetachArgs"
                    DetachArgs(Remoting.CRemoteFunctionDepend.UnpackArgs(aMessageStream))
            End Select
            Return aMessageStream
        End Function

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IAppEnvironment) Then Return CType(Environment, CRemoteStub)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The environment of the private function; its communication is the device's.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CFuncEnvironment
        Inherits CRemoteStub
        Implements IAppEnvironment

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl

        Public ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
            Get
                Return m_Server.Environment.ApplicationPath
            End Get
        End Property

        Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
            Get
                Return m_Server.Communication
            End Get
        End Property

        Public ReadOnly Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
            Get
                Return TCurrentAction.Online
            End Get
        End Property

        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
            Return m_Server.Parameter(a_strToken)
        End Function

        Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
            Get
                Return m_Server.Language.ToString()
            End Get
        End Property

        Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase

        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
            Get
                Return m_Server.Environment.PrivateDialogEnabled
            End Get
        End Property

        Public Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult Implements IAppEnvironment.ShowMessage
            Return m_Server.Environment.DisplayMessage(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton)
        End Function

        ''' <summary>
        ''' The device's tag: one communication per tag.
        ''' </summary>
        Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
            Get
                Return m_Server.Parameter("Tag").PersistentValue(Nothing)
            End Get
        End Property

        Public ReadOnly Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
            Get
                Return m_Server.Mirror.UserLevel
            End Get
        End Property

        Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
            Get
                Return GetType(CFuncEnvironment).Assembly.GetName().Version.ToString()
            End Get
        End Property

        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
            Return m_Server.Environment.GetConfigValue(astrKey, aDefaultValue)
        End Function

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(ICommunicationRemote) Then Return m_Server.Communication
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The device communication: raises the results here, on the sync control's thread, and
    ''' sends them to its proxies as $RaiseEvents statements.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CCommunication
        Inherits CRemoteStub
        Implements ICommunicationRemote

        Public Event OnDisconnect(ByVal aComm As ICommunicationRemote) Implements ICommunicationRemote.OnDisconnect
        Public Event ErrorAsync As CommunicationResultEventHandler Implements ICommunicationRemote.ErrorAsync
        Public Event CreateEventStream() Implements ICommunicationRemote.CreateEventStream
        Public Event WriteAsync As CommunicationResultEventHandler Implements ICommunicationRemote.WriteAsync
        Public Event ReadAsync As ReadResultEventHandler Implements ICommunicationRemote.ReadAsync

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        Public Property SyncControl() As Control Implements ICommunicationRemote.SyncControl

        Public Sub RaiseRead(ByVal astrItem As String, ByVal astrValue As String)
            Raise("$ReadAsyncEvent", New CCommunicationEventArgs(astrItem, astrValue))
        End Sub

        Public Sub RaiseWrite(ByVal astrItem As String)
            Raise("$WriteAsyncEvent", New CCommunicationEventArgs(astrItem, ""))
        End Sub

        Public Sub RaiseError(ByVal astrItem As String)
            Raise("$ErrorAsyncEvent", New CCommunicationEventArgs(astrItem, ""))
        End Sub

        Private Sub Raise(ByVal astrEvent As String, ByVal aArgs As CCommunicationEventArgs)
            Dim lControl As Control = SyncControl
            If lControl IsNot Nothing AndAlso lControl.InvokeRequired Then
                Try
                    lControl.BeginInvoke(New Action(Of String, CCommunicationEventArgs)(AddressOf RaiseHere), astrEvent, aArgs)
                Catch ex As Exception
                    Trace.WriteLine("CCommunication.Raise: " + ex.Message)
                End Try
            Else
                RaiseHere(astrEvent, aArgs)
            End If
            Dim lStream As New CMessageStream
            lStream.StringItem("$Method") = "$RaiseEvents"
            lStream.IntItem("$StmntCount") = 1
            lStream.StringItem(CRemoteFormatter.StatementId(0)) = astrEvent
            Remoting.CRemoteCommunication.PackArg(0, aArgs, lStream)
            SendPackedRequest(lStream)
        End Sub

        Private Sub RaiseHere(ByVal astrEvent As String, ByVal aArgs As CCommunicationEventArgs)
            Select Case astrEvent
                Case "$ReadAsyncEvent"
                    RaiseEvent ReadAsync(aArgs)
                Case "$WriteAsyncEvent"
                    RaiseEvent WriteAsync(aArgs)
                Case "$ErrorAsyncEvent"
                    RaiseEvent ErrorAsync(aArgs)
            End Select
        End Sub

        ''' <summary>
        ''' Tells the proxies that the communication is closed.
        ''' </summary>
        Public Sub Close()
            Dim lStream As New CMessageStream
            lStream.StringItem("$Method") = "$DisconnectEvent"
            SendPackedRequest(lStream)
            RaiseEvent OnDisconnect(Me)
        End Sub
    End Class

    ''' <summary>
    ''' The module of the DTM's private functions.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CPrivateFunctions

        ''' <summary>
        ''' A control that shows the value of the item named by the argument "Item", updated by
        ''' the environment's communication as the device is read;
        ''' Nothing for an item that is no parameter of the device.
        ''' </summary>
        Public Shared Function ShowMeasuredValue(ByVal aArgs As IFunctionArgumentEx(), ByVal aEnvironment As IAppEnvironment) As Object
            Dim lItem As String = aArgs(0).Value
            If aEnvironment.GetObjectFromToken(lItem) Is Nothing Then Return Nothing
            Dim lLabel As New Label With {.Name = "MeasuredValue", .Text = "---", .TextAlign = ContentAlignment.MiddleCenter}
            lLabel.Font = New Font(lLabel.Font.FontFamily, 28, FontStyle.Bold)
            Dim lCommunication As ICommunication = aEnvironment.Communication
            Dim lHandler As ReadResultEventHandler = _
                Sub(lArgs As IReadItemEventArgs)
                    If lArgs.Item = lItem AndAlso Not lLabel.IsDisposed Then lLabel.Text = lArgs.Value
                End Sub
            lCommunication.SyncControl = lLabel
            AddHandler lCommunication.ReadAsync, lHandler
            AddHandler lLabel.Disposed, Sub() RemoveHandler lCommunication.ReadAsync, lHandler
            Return lLabel
        End Function
    End Class

End Namespace
