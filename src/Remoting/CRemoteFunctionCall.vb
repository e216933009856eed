' Wraps a remote function-call stub so a GUI can read its function id and online flag. The data
' server's GetFunctionCall passes its string argument to CreateRemote on a new instance and
' returns Nothing if that fails. Once Attach accepts a stub of the function-call interface, both
' properties read from it synchronously.
Namespace Remoting

    ''' <summary>
    ''' Stellvertreter für IGUIFunctionCall 
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFunctionCall
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall

        Private m_FunctionCall As MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            ' Only a stub implementing the function-call interface is accepted; anything else
            ' returns False and skips the base Attach.
            If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall Then Return False
            m_FunctionCall = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' Nothing until Attach succeeds; FunctionId and IsOnline read through this same
                ' field.
                Return m_FunctionCall
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall)
            End Get
        End Property

        ''' <summary>
        ''' Liefert die Funktions-Id
        ''' </summary>
        Public ReadOnly Property FunctionId() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall.FunctionId
            Get
                Return m_FunctionCall.FunctionId
            End Get
        End Property

        ''' <summary>
        ''' Liefert, ob eine Online-Function vorliegt
        ''' </summary>
        Public ReadOnly Property IsOnline() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall.IsOnline
            Get
                Return m_FunctionCall.IsOnline
            End Get
        End Property
    End Class
End Namespace
