' Gives a GUI client the application-area interface of a remote data server. The data server's
' ApplicationData property builds a new instance with itself as creator. It hands that instance
' out only if CreateRemote succeeds, and returns Nothing otherwise. Attach keeps the matching stub
' in a field, and the three properties read straight through that stub with no asynchronous
' wrapper.
Namespace Remoting
    ''' <summary>
    ''' Stellvertreter für IGUIApplicationArea
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteApplicationArea
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea

        ''' <summary>
        ''' Set only by Attach and Nothing until a stub of the right interface is attached, so the
        ''' forwarding properties below depend on a successful Attach first.
        ''' </summary>
        Private m_ApplicationArea As MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            ' A stub of any other interface is refused with False before the base class sees it,
            ' and the field keeps its previous value.
            If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea Then Return False
            m_ApplicationArea = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_ApplicationArea
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea)
            End Get
        End Property

        Public ReadOnly Property ParameterImageList() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ParameterImageList
            Get
                Return m_ApplicationArea.ParameterImageList
            End Get
        End Property

        Public ReadOnly Property ValueImageList() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ValueImageList
            Get
                Return m_ApplicationArea.ValueImageList
            End Get
        End Property

        ''' <summary>
        ''' liefert, ob unsichtbare Parameter angezeigt werden sollen 
        ''' </summary>
        Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ShowInvisibleParameter
            Get
                Return m_ApplicationArea.ShowInvisibleParameter
            End Get
        End Property
    End Class
End Namespace
