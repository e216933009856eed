' Stands in for the communicator interface of a remote data server and forwards each query to the
' attached stub. Every read of the data server's Communicator property builds a fresh instance
' with the server as creator. That read returns Nothing when CreateRemote fails, so two reads
' never hand back the same object. The properties call the stored stub synchronously, which means
' Attach must have succeeded before any of them is used.
Namespace Remoting
    ''' <summary>
    ''' Stellvertreter für IGUICommunicator
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteCommunicator
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator

        Private m_Communicator As MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            ' The type check guards the cast on the next line; a mismatching stub yields False and
            ' the base Attach is not called.
            If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator Then Return False
            m_Communicator = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator)
            Return MyBase.Attach(aStub)
        End Function

        ''' <summary>
        ''' Returns the attached stub, or Nothing while no stub has been attached.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Communicator
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator)
            End Get
        End Property

        ''' <summary>
        ''' The abAborted flag is handed to the stub unchanged, so the state returned depends on how
        ''' the remote side interprets it.
        ''' </summary>
        Public ReadOnly Property CommState(ByVal abAborted As Boolean) As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.CommState
            Get
                Return m_Communicator.CommState(abAborted)
            End Get
        End Property

        ''' <summary>
        '''liefert, ob momentan vom GUI eine Kommunikation durchgeführt wird, z.B. Talk
        ''' </summary>
        Public ReadOnly Property CommunicationInProgressState() As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.CommunicationInProgressState
            Get
                Return m_Communicator.CommunicationInProgressState
            End Get
        End Property

        ''' <summary>
        ''' Liefert den Status der Kommunikation (FDT oder IO)
        ''' </summary>
        Public ReadOnly Property IsFdtCommunication() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.IsFdtCommunication
            Get
                Return m_Communicator.IsFdtCommunication
            End Get
        End Property

    End Class
End Namespace
