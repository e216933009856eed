' Forwards data-state queries and lock requests to a remote data-state stub on behalf of the data
' server. The server's DataState property builds a new instance on each read and yields Nothing if
' CreateRemote fails. Attach stores the stub, and the three state properties read it directly.
' LockData and UnlockData route their calls through AsyncCompletedInvoke instead of calling the
' stub directly.
Namespace Remoting
    ''' <summary>
    ''' Stellvertreter für IGUIDataState
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteDataState
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState

        ''' <summary>
        ''' Must be set by Attach before LockData or UnlockData first runs, because their Static
        ''' delegates bind to whatever this field holds at that moment.
        ''' </summary>
        Private m_DataState As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState Then Return False
            m_DataState = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_DataState
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState)
            End Get
        End Property

        Public ReadOnly Property DataSourceState() As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.DataSourceState
            Get
                Return m_DataState.DataSourceState
            End Get
        End Property

        Public ReadOnly Property InstanceDataSetState() As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.InstanceDataSetState
            Get
                Return m_DataState.InstanceDataSetState
            End Get
        End Property

        ''' <summary>
        ''' liefert, ob fremde Datasets for-lock sind
        ''' </summary>
        Public ReadOnly Property IsForeignLocked() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.IsForeignLocked
            Get
                Return m_DataState.IsForeignLocked
            End Get
        End Property

        Public Function LockData() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.LockData
            ' A Static local is created once per instance on the first call and reused afterwards,
            ' so the delegate keeps pointing at the stub attached at that time.
            Static delLockData As FuncRetBooleanDelegate = AddressOf m_DataState.LockData
            ' The target takes no arguments, so Nothing is passed as the argument list; False goes
            ' in as the third argument, matching the Boolean result that CBool converts back.
            Return CBool(AsyncCompletedInvoke(delLockData, Nothing, False))
        End Function

        Public Function UnlockData() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.UnlockData
            Static delUnlockData As FuncRetBooleanDelegate = AddressOf m_DataState.UnlockData
            ' Same pattern as LockData, with its own Static delegate bound on the first call.
            Return CBool(AsyncCompletedInvoke(delUnlockData, Nothing, False))
        End Function

    End Class
End Namespace
