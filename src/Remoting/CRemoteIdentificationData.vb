' Exposes identification data (image paths, web image paths and three lines of text) held by a
' remote stub through the IGUIIdentificationData interface. The proxy is built with its creator
' proxy, then Attach checks that the stub implements the interface and keeps it. Every property
' then reads straight through to that stored stub, so reading any property before a successful
' Attach fails because the stored reference is still Nothing.
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
    <System.Runtime.InteropServices.ComVisible(False)> Public Class CRemoteIdentificationData
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements IGUIIdentificationData

        ''' <summary>
        ''' Stub cast to the interface; set only by Attach and handed out as the dispatch target.
        ''' </summary>
        Private m_IdentificationData As IGUIIdentificationData = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub
        Protected Overloads Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            Dim lData As IGUIIdentificationData

            ' TryCast yields Nothing rather than throwing when the stub lacks the interface, so a
            ' wrong stub makes Attach return False without reaching the base class; the field is
            ' assigned before MyBase.Attach, so it stays set even if the base call returns False.
            lData = TryCast(aStub, IGUIIdentificationData)
            If lData Is Nothing Then Return False
            Me.m_IdentificationData = lData
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return Me.m_IdentificationData
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUIIdentificationData)
            End Get
        End Property

        ''' <summary>
        ''' Each property forwards synchronously to the stub on every read, with no caching, so
        ''' values reflect the stub at the moment of the call.
        ''' </summary>
        Public ReadOnly Property CompanyImagePath() As String Implements IGUIIdentificationData.CompanyImagePath
            Get
                Return Me.m_IdentificationData.CompanyImagePath
            End Get
        End Property

        Public ReadOnly Property DeviceImagePath() As String Implements IGUIIdentificationData.DeviceImagePath
            Get
                Return Me.m_IdentificationData.DeviceImagePath
            End Get
        End Property

        Public ReadOnly Property Line1Text() As String Implements IGUIIdentificationData.Line1Text
            Get
                Return Me.m_IdentificationData.Line1Text
            End Get
        End Property

        Public ReadOnly Property Line2Text() As String Implements IGUIIdentificationData.Line2Text
            Get
                Return Me.m_IdentificationData.Line2Text
            End Get
        End Property

        Public ReadOnly Property Line3Text() As String Implements IGUIIdentificationData.Line3Text
            Get
                Return Me.m_IdentificationData.Line3Text
            End Get
        End Property

        Public ReadOnly Property CompanyImageUrlPath() As String Implements IGUIIdentificationData.CompanyImageUrlPath
            Get
                Return Me.m_IdentificationData.CompanyImageUrlPath
            End Get
        End Property

        Public ReadOnly Property DeviceImageUrlPath() As String Implements IGUIIdentificationData.DeviceImageUrlPath
            Get
                Return Me.m_IdentificationData.DeviceImageUrlPath
            End Get
        End Property
    End Class
End Namespace
