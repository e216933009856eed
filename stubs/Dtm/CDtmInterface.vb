' Stand-in for the DTM's business layer (MIDETRA.DTM.DeviceDTM.Business): the DTM object that a
' frame hands to the presentation, and the packing of arguments and events for its proxies. The
' DTM runs a simulated device (CDataServer) instead of a real one.
Imports System.IO
Imports System.Reflection
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.DeviceDTM.Business

    ''' <summary>
    ''' What the DTM needs of the frame application: its environment and closing a screen.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IFrameApplication
        Inherits IGUIAppEnvironment
        Function CloseActiveXControl(ByVal astrInvokeId As String) As Boolean
    End Interface

    ''' <summary>
    ''' An argument of a private function.
    ''' </summary>
    <Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CFunctionArgument
        Implements IFunctionArgumentEx

        Private m_Name As String
        Private m_Value As String

        Public Sub New(ByVal astrName As String, ByVal astrValue As String)
            m_Name = astrName
            m_Value = astrValue
        End Sub

        Public ReadOnly Property Name() As String Implements IFunctionArgument.Name
            Get
                Return m_Name
            End Get
        End Property

        Public Property Value() As String Implements IFunctionArgument.Value
            Get
                Return m_Value
            End Get
            Set(ByVal value As String)
                m_Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The result of a communication request: the item and, for a read, its value.
    ''' </summary>
    <Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CCommunicationEventArgs
        Implements IReadItemEventArgs

        Private m_Item As String
        Private m_Value As String

        Public Sub New(ByVal astrItem As String, ByVal astrValue As String)
            m_Item = astrItem
            m_Value = astrValue
        End Sub

        Public ReadOnly Property Item() As String Implements ICommunicationItemEventArgs.Item
            Get
                Return m_Item
            End Get
        End Property

        Public ReadOnly Property Value() As String Implements IReadItemEventArgs.Value
            Get
                Return m_Value
            End Get
        End Property
    End Class

End Namespace

Namespace MIDETRA.DTM.DeviceDTM.Business.Remoting

    ''' <summary>
    ''' The DTM: owns the data server of its device and its tracer.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDtmInterface
        Inherits MarshalByRefObject
        Implements IDtm

        Private m_DataServer As New CDataServer
        Private m_Tracer As New CMethodTracer(Nothing)

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public ReadOnly Property DataServer() As IGUIDataServer
            Get
                Return m_DataServer
            End Get
        End Property

        ''' <summary>
        ''' The simulated device behind the data server.
        ''' </summary>
        Public ReadOnly Property Device() As CDataServer
            Get
                Return m_DataServer
            End Get
        End Property

        Public ReadOnly Property Tracer() As CMethodTracer
            Get
                Return m_Tracer
            End Get
        End Property

        ''' <summary>
        ''' The frame that shows this DTM's screens and its message boxes.
        ''' </summary>
        Public Property Frame() As IFrameApplication
            Get
                Return m_DataServer.Frame
            End Get
            Set(ByVal value As IFrameApplication)
                m_DataServer.Frame = value
            End Set
        End Property

        ''' <summary>
        ''' Finds the DTM's assemblies beside its own.
        ''' </summary>
        Public Shared Function CurrentDomain_AssemblyResolve(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
            Dim lPath As String = Path.Combine(Path.GetDirectoryName(GetType(CDtmInterface).Assembly.Location), New AssemblyName(args.Name).Name + ".dll")
            If File.Exists(lPath) Then Return [Assembly].LoadFrom(lPath)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Packs communication events into $RaiseEvents statements and unpacks them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteCommunication

        Public Shared Sub PackArg(ByVal aIndex As Integer, ByVal aArgs As IReadItemEventArgs, ByVal aMessageStream As CMessageStream)
            aMessageStream.StringItem(CRemoteFormatter.StatementId(aIndex) + ".Item") = aArgs.Item
            aMessageStream.StringItem(CRemoteFormatter.StatementId(aIndex) + ".Value") = aArgs.Value
        End Sub

        Public Shared Function UnpackArg(ByVal aIndex As Integer, ByVal aMessageStream As CMessageStream) As ICommunicationItemEventArgs
            Return UnpackReadArg(aIndex, aMessageStream)
        End Function

        Public Shared Function UnpackReadArg(ByVal aIndex As Integer, ByVal aMessageStream As CMessageStream) As IReadItemEventArgs
            Return New CCommunicationEventArgs(aMessageStream.StringItem(CRemoteFormatter.StatementId(aIndex) + ".Item"), _
                                               aMessageStream.StringItem(CRemoteFormatter.StatementId(aIndex) + ".Value"))
        End Function
    End Class

    ''' <summary>
    ''' Packs the arguments of a private function into a message stream and unpacks them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFunctionDepend

        Public Shared Function PackArgs(ByVal aArgs As IFunctionArgument(), ByVal aMessageStream As CMessageStream) As Boolean
            If aArgs Is Nothing Then Return False
            aMessageStream.IntItem("$ArgCount") = aArgs.Length
            For i As Integer = 0 To aArgs.Length - 1
                aMessageStream.StringItem("$Arg" + i.ToString() + ".Name") = aArgs(i).Name
                aMessageStream.StringItem("$Arg" + i.ToString() + ".Value") = aArgs(i).Value
            Next
            Return True
        End Function

        ''' <summary>
        ''' Nothing when the stream carries no arguments.
        ''' </summary>
        Public Shared Function UnpackArgs(ByVal aMessageStream As CMessageStream) As IFunctionArgumentEx()
            If aMessageStream.StringItem("$ArgCount") = "" Then Return Nothing
            Dim lArgs(aMessageStream.IntItem("$ArgCount") - 1) As IFunctionArgumentEx
            For i As Integer = 0 To lArgs.Length - 1
                lArgs(i) = New CFunctionArgument(aMessageStream.StringItem("$Arg" + i.ToString() + ".Name"), _
                                                 aMessageStream.StringItem("$Arg" + i.ToString() + ".Value"))
            Next
            Return lArgs
        End Function
    End Class

End Namespace
