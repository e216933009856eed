Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.PrivateFunctions

Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' The result of one communication request for an item.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface ICommunicationItemEventArgs
        ReadOnly Property Item() As String
    End Interface

    ''' <summary>
    ''' The result of a read: the item and the value read.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IReadItemEventArgs
        Inherits ICommunicationItemEventArgs
        ReadOnly Property Value() As String
    End Interface

    Public Delegate Sub CommunicationResultEventHandler(ByVal aArgs As ICommunicationItemEventArgs)
    Public Delegate Sub ReadResultEventHandler(ByVal aArgs As IReadItemEventArgs)
    Public Delegate Sub ProgressDelegate(ByVal aPercent As Short)

    Public Enum TValidateType
        NoValidation
        Validate
    End Enum

    ''' <summary>
    ''' A communication that lives with the DTM and is used through a proxy.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface ICommunicationRemote
        Inherits ICommunication
        Event OnDisconnect(ByVal aComm As ICommunicationRemote)
        Event CreateEventStream()
    End Interface

    ''' <summary>
    ''' A private function together with the arguments it runs on.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IFunctionDepend
        Function AttachArgs() As IFunctionArgumentEx()
        Sub DetachArgs(ByVal aFuncArgs As IFunctionArgumentEx())
        Function Execute() As Object
        Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean
        Function GetFunctionInfo() As System.Collections.IDictionary
        ReadOnly Property Environment() As IAppEnvironment
    End Interface

    ''' <summary>
    ''' An external control that a private function shows.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IDtmExternalControl
        Inherits IGUIExternalControl
        ReadOnly Property FunctionDepend() As IFunctionDepend
    End Interface

End Namespace
