Imports System.Runtime.InteropServices
Imports System.Reflection

Imports Jigfdt.Fdt100

Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.GUI.Controls
Imports MIDETRA.DTM.Global.Tracing



'''''''''''''''''''''''''''''''''''''
''' everything that is needed to run GUI
Public Class CDtmActiveXInterface
    Inherits CGUIControl
    Implements IDtmActiveXControl

    ''' <summary>
    ''' this class instance does directly use the GUI - 
    ''' it is only the interface for frame-
    ''' and runtime of the FDT server
    ''' </summary>
    ''' <remarks></remarks>
    Private m_DtmGui As CDtmGui = Nothing

    ''' <summary>
    ''' A non-empty value marks an initialised GUI that has not yet been terminated.
    ''' </summary>
    Private m_InvokeId As String
    Private m_FunctionCall As String
    Private m_FunctionId As String

    ' interfaces of this type are passed to this class
    ' during initialisation. here they are stored as
    ' member variable.
    ' this also simplifies remoting because instead 
    ' of calling the interface passed it is only
    ' necessary ask this class
    ' the reason why this class has to make any gui
    ' remote (if the dtm is in external mode)
    ' is that the dialog for the gui uses the dll 
    ' in which this class resides. because of that
    ' the gui will be loaded to the memory of the transceiver
    ' and interfaces are loaded to the appdomain of the transceiver
    ' if the dtm runs externally.


    Private m_Tracer As CMethodTracer

    ' gets set to true when this control gets asked
    ' from the action (e.g. OK / Cancel) area
    Private m_CloseRequestedByActionArea As Boolean


    Private m_ctrlPrepareToReleaseTimer As Timer = Nothing
    ''' <summary>
    ''' This is set only when the data server was reached through a remote stub.
    ''' </summary>
    Protected m_RemoteService As CRemoteService = Nothing

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' enable resolving at runtime
        AddHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf Global.MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmInterface.CurrentDomain_AssemblyResolve


        ' Add any initialization after the InitializeComponent() call.
        PostInitializeComponent()

    End Sub

    Private Sub PostInitializeComponent()
        m_Tracer = New CMethodTracer(Nothing)
        m_ctrlPrepareToReleaseTimer = New Timer()
        AddHandler m_ctrlPrepareToReleaseTimer.Tick, AddressOf Me.PrepareToReleaseTimerEvent
    End Sub

    ''' <summary>
    ''' takes data from gui and applies it to the data source
    ''' </summary>
    ''' <param name="aCloseRequestedByActionArea"></param>
    ''' <returns>True if success, false if not</returns>
    ''' <remarks></remarks>
    Private Function ApplyToDataSource(ByVal aCloseRequestedByActionArea As Boolean) As Boolean


        ' When OK or Cancel already closed the screen, validation and apply are skipped.
        If aCloseRequestedByActionArea Then
            ApplyToDataSource = True
        Else

            If (m_DtmGui Is Nothing) Then
                Return True
            End If

            ' test wheter data is consistent if no error than continue
            ApplyToDataSource = m_DtmGui.CanClose

            ' release GUI (gui needs to be active to call this function)
            If ApplyToDataSource Then
                ' Data is applied only when the GUI reports that its data is consistent. If
                ' CanClose is False, the result stays False and nothing is written.
                ApplyToDataSource = m_DtmGui.ApplyToDataSourceRequest(True)
            End If
        End If

        ' This is reached on both branches, but not by the early return when no GUI exists. It
        ' makes the action-area shortcut apply to a single release only.
        m_CloseRequestedByActionArea = False

    End Function


    ''' <summary>
    ''' Exit DTM Gui and remove any remoting associations.
    ''' This must be done at the very end of this control's lifetime.
    ''' </summary>
    Private Sub Terminate()

        ' The field is cleared before TerminateGUI runs, so a second call from Dispose, the timer
        ' tick or TerminateGUI skips this block and the GUI is terminated only once. The invoke id
        ' is read through InvokeId and cleared only afterwards, so TerminateGUI still receives it.
        If Not (m_DtmGui Is Nothing) Then
            Dim gui As CDtmGui = m_DtmGui
            m_DtmGui = Nothing
            gui.TerminateGUI(InvokeId)
            m_InvokeId = ""
        End If

        ' The remote connection is dropped only after the GUI is terminated, because that GUI may
        ' still be using the mirrored data server. The field is cleared first for the same reason
        ' as above.
        If (Not m_RemoteService Is Nothing) Then
            Dim rs As CRemoteService = m_RemoteService
            m_RemoteService = Nothing
            rs.DisConnect()
        End If

    End Sub

    Private Function GetMethodName(ByVal aMethod As System.Reflection.MethodBase) As String

        If (Not aMethod.DeclaringType Is Nothing) Then
            GetMethodName = aMethod.DeclaringType.Name
        Else
            GetMethodName = "<unknown>"
        End If

        ' For example, a method Init on CDtmActiveXInterface gives "CDtmActiveXInterface.Init". A
        ' method without a declaring type gives "<unknown>.Init".
        GetMethodName = GetMethodName + "." + aMethod.Name

    End Function

    Private Function GetAssemblyTitle(ByVal aMethod As System.Reflection.MethodBase) As String

        If (Not aMethod.DeclaringType Is Nothing) Then
            GetAssemblyTitle = CMethodTracer.GetAssemblyTitle(aMethod.DeclaringType.Assembly)
        Else
            GetAssemblyTitle = "<unknown>"
        End If

    End Function


    Private Sub TracerInit(ByVal aTracer As CMethodTracer)
        ' This shares the trace service only. m_Tracer stays a separate instance created with
        ' Nothing.
        m_Tracer.TraceService = aTracer.TraceService
    End Sub

    Protected Sub TracerEnterMethod(ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aParameters() As Object)

        If (Not m_Tracer.TraceService Is Nothing) Then
            ' use the tracer for entering method if availabe
            m_Tracer.EnterMethod(aMethod, aParameters)

        Else

            ' The fallback writes no parameters. For example: "<title>:
            ' CDtmActiveXInterface.PrepareToRelease  enters method ".
            Trace.WriteLine(GetAssemblyTitle(aMethod) + ": " + GetMethodName(aMethod) + "  enters method ")

        End If

    End Sub

    Protected Sub TracerLeaveMethod(ByVal aFunctionResult As Object, ByVal aMethod As System.Reflection.MethodBase)

        If (Not m_Tracer.TraceService Is Nothing) Then
            ' use the tracer for leaving method if availabe
            m_Tracer.LeaveMethod(aFunctionResult)

        Else

            Trace.WriteLine(GetAssemblyTitle(aMethod) + ": " + GetMethodName(aMethod) + "  leaves method ")
        End If

    End Sub


    Protected Sub TracerReportException(ByVal aEx As Exception, ByVal aMethod As System.Reflection.MethodBase)

        If (Not m_Tracer.TraceService Is Nothing) Then
            m_Tracer.ReportException(aEx, aMethod)
        Else
            Trace.WriteLine(GetAssemblyTitle(aMethod) + ": " + GetMethodName(aMethod) + " ERROR Exception: " + aEx.Message)
        End If

    End Sub

    Protected Sub TracerReportMessage(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Info)

        If (Not m_Tracer.TraceService Is Nothing) Then
            m_Tracer.ReportMessage(aMethod, aMessage, "", aSeverity)
        Else
            Trace.WriteLine(GetAssemblyTitle(aMethod) + ": " + GetMethodName(aMethod) + " " + aMessage)
        End If

    End Sub


    ''' <summary>
    ''' Creates remote service instance. Implementation invoked via global
    ''' callback.
    ''' </summary>
    ''' <returns>instantiated remote service or nothing at error</returns>
    ''' <remarks>Can be overridded to gain access to created remote service before it is used to connect to hosting application, e.g. to modify its options.</remarks>
    Protected Overridable Function CreateRemoteService() As CRemoteService
        Return New CRemoteService
    End Function

    ''' <summary>
    ''' Starts remote service to get access to the remoting root of hosting application. Implementation invoked via global callback.
    ''' </summary>
    ''' <returns>rsStarted if service has been started to fire up in another process, rsActive if local proxy is used to access dtm interface in the current appdomain, rsNotStarted at error</returns>
    ''' <remarks></remarks>
    Protected Overridable Function StartRemoteService(ByVal remoteService As CRemoteService, ByVal remoteDtm As CDtmInterface) As CRemoteService.rsState
        ' This is the result whenever an exception is thrown below; the exception is swallowed.
        StartRemoteService = CRemoteService.rsState.rsNotStarted

        Try
            ' start remoting in client process
            CRemoteService.startCientRemoting(remoteDtm)

            ' A transparent proxy means the DTM object lives in another appdomain or process, so a
            ' remote stub has to be connected. A plain object is used directly in this appdomain.
            If (System.Runtime.Remoting.RemotingServices.IsTransparentProxy(remoteDtm)) Then
                Return CRemoteService.rsState.rsStarted
            Else
                Return CRemoteService.rsState.rsActive
            End If

        Catch ex As Exception

            ' failed to communicate with dtm?!

        End Try

    End Function

    ''' <summary>
    ''' Connects to data server loacted on hosting application's process or appdomain. 
    ''' Implementation invoked via global callback.
    ''' </summary>
    ''' <returns>instantiated remote service or nothing at error</returns>
    ''' <remarks>This functions uses helper functions "CreateRemoteService" and "StartRemoteService" to allow the overriding of these function in extended GUIs. If you want to change the behavior of this function only override these two helper functions.</remarks>
    Protected Overridable Function ConnectDataServer(ByVal dtm As IDtm) As IGUIDataServer
        ' This implicit conversion requires dtm to be a CDtmInterface. Otherwise an exception is
        ' thrown, which Init catches and traces.
        Dim remoteDtm As CDtmInterface = dtm
        Dim remoteService As CRemoteService
        Dim rsstate As CRemoteService.rsState
        Dim proxy As CRemoteStub
        Dim mirror As Remoting.CRemoteDataServer

        ' start remoting service
        remoteService = CreateRemoteService()
        rsstate = StartRemoteService(remoteService, remoteDtm)

        If (rsstate = CRemoteService.rsState.rsStarted) Then
            ' remoting remoting client now active, get proxy object of remote root stub
            proxy = remoteService.ConnectRootStub(remoteDtm)

            If (proxy Is Nothing) Then
                remoteService.DisConnect()
                Return Nothing
            End If

            ' try instaniate mirror of remote stub
            mirror = New Remoting.CRemoteDataServer

            If (Not mirror.CreateFromStub(proxy)) Then
                remoteService.DisConnect()
                Return Nothing
            End If

            ' The service is kept only after the mirror was created, so Terminate disconnects only
            ' a fully built connection.
            m_RemoteService = remoteService

            ConnectDataServer = mirror
        ElseIf (rsstate = CRemoteService.rsState.rsActive) Then
            ' When the DTM is local, its data server is used directly and no remote service is
            ' stored, so Terminate has nothing to disconnect.
            ConnectDataServer = remoteDtm.DataServer

        Else
            ConnectDataServer = Nothing
        End If

    End Function


    ''' <summary>
    ''' Initializes the GUI in active mode.
    ''' </summary>
    ''' <param name="invokeId">Invoke Id of function invoked. The invoke Id is used while user interaction is performed or during asynchronous communication triggered by function invoked. Method has to be executed with unique Id of invoked function instance.</param>
    ''' <param name="functionCall">Requested function ID.</param>
    ''' <returns>True if correct, else false.</returns>
    ''' <remarks></remarks>
    Public Overridable Function InitDtmGUIControl(ByVal invokeId As String, ByVal functionCall As String, ByVal aDataServer As IGUIDataServer, ByVal aTracer As CMethodTracer) As Boolean

        ' This must run before any other tracing so that the calls below reach the trace service.
        ' Until then, m_Tracer has no service and everything falls back to Trace.WriteLine.
        ' aTracer must not be Nothing.
        TracerInit(aTracer) ' do this first to enable logging asap

        TracerEnterMethod(MethodInfo.GetCurrentMethod, invokeId, functionCall, aDataServer)

        ' Nothing is stored when this check fails, so PrepareToRelease later sees an empty invoke
        ' id and returns True.
        If (invokeId = String.Empty OrElse aDataServer Is Nothing) Then
            Return False
        End If

        If (aDataServer.Mirror.IsValidActiveXFunctionCall(functionCall) = False) Then
            TracerReportMessage("Argument 'functionCall' passed in IDtmActiveXControl.Init is not valid!", MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Error)
            Return False
        End If

        ' m_FunctionCall must be set before GetFunctionCall, because Me.FunctionCall reads this
        ' field.
        m_InvokeId = invokeId
        m_FunctionCall = functionCall
        Dim pCallInfo As IGUIFunctionCall = aDataServer.GetFunctionCall(Me.FunctionCall)
        m_FunctionId = pCallInfo.FunctionId.ToString

        ' The GUI is stored before InitializeGUI. If initialisation fails, it stays stored and
        ' Terminate still calls TerminateGUI on it.
        m_DtmGui = New CDtmGui(aDataServer, aTracer, Me)

        If (m_DtmGui.InitializeGUI = False) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deactivates the GUI.  Within this function everything should be done to clean up the GUI. Following events have to be processed: ObjExitGUI (see IDTM GUI SIM)
    ''' </summary>
    ''' <returns>true if successful, false otherwise (IDtmGui.rtAXError)</returns>
    ''' <remarks></remarks>
    Public Overridable Function ExitDtmGUIControl() As Boolean

        ' m_DtmGui must already be set. PrepareToRelease calls this only after an invoke id was
        ' stored.
        Return m_DtmGui.ExitGUI()

    End Function

    ''' <summary>
    ''' Sets the current GUI language. The GUI language will be defined in a dependend component. The component shall display all text and captions in the language specified by this function.
    ''' </summary>
    ''' <param name="LanguageId"></param>
    ''' <returns>True if successful, false otherwise (IDtmGui.rtAXError)</returns>
    ''' <remarks></remarks>
    Public Overridable Function SetLanguage(ByVal LanguageId As Int32) As Boolean

        Return MyBase.SetGUILanguage(LanguageId)

    End Function

    ''' <summary>
    ''' Sets the GUI to valid mode, to its defined start state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub ValidateDtmGUIControl()

        MyBase.ValidateGUIControl()

    End Sub

    Public Overrides Sub TraceMessage(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Info)
        TracerReportMessage(aMessage, aMethod, aSeverity)
    End Sub

    Public Overrides Sub TraceException(ByVal aEx As System.Exception, ByVal aMethod As System.Reflection.MethodBase)
        TracerReportException(aEx, aMethod)
    End Sub

    ''' <summary>
    ''' These overrides forward to m_DtmGui and require InitDtmGUIControl to have succeeded.
    ''' </summary>
    Protected Overrides Sub GuiUpdateAll(ByVal aDoGlobalValidate As Boolean)
        m_DtmGui.GUIEvent(IGUIObserver.GuiManEventType.ObjValidateAll, aDoGlobalValidate)
    End Sub

    Protected Overrides Sub UpdateGUIStates()
        m_DtmGui.UpdateGUIStates()
    End Sub

    Protected Overrides Sub TerminateGUI()

        ' Without a timer, termination happens at once inside this call. With a timer, it is
        ' deferred to the next tick.
        If (m_ctrlPrepareToReleaseTimer Is Nothing) Then
            ' if we cannot perform asynchronous termination
            TraceMessage("CDtmActiveXInterface.TerminateGUI; synchronous termination", MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Info)
            Terminate()
        Else
            ' if we can perform asynchronous termination
            TraceMessage("CDtmActiveXInterface.TerminateGUI; asynchronous termination using timer", MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Info)
            ' Start the timer to fire the termination code once the GUI is visible again.
            m_ctrlPrepareToReleaseTimer.Start()
        End If

    End Sub

    Protected Overrides Sub ActionUpdateGUI(ByVal aActionAreaButton As ActionAreaButton)
        m_DtmGui.ActionUpdateGUI(aActionAreaButton)
    End Sub

    Protected Overrides Sub GetStatusBarData(ByVal aStatusBar As IGUIStatusBar)
        m_DtmGui.GetStatusBarData(aStatusBar)
    End Sub

    Protected Overrides Function CreateExternalControl(ByVal aIExternalControl As IGUIExternalControl) As IGUIDataControl
        Return CDtmExternalControl.CreateFromInterface(aIExternalControl, GetGuiNodeId())
    End Function

    ''' <summary>
    ''' This function is a helper function for converter vendors. It is not part of the specification!
    ''' </summary>
    ''' <param name="invokeId">Unique invoke id for usage.</param>
    ''' <param name="functionCall">Function call of the GUI function to invoke.</param>
    ''' <param name="dtm">COM-Object of the DTM to show.</param>
    ''' <returns></returns>
    Public Overridable Function Init(ByVal invokeId As String, ByVal functionCall As String, ByVal dtm As IDtm) As Boolean Implements IDtmActiveXControl.Init
        Try
            ' Obtain remoting name of root stub on device's transceiver no matter how this dtm lives in this application.
            Dim dataServer As IGUIDataServer = ConnectDataServer(dtm)
            Dim remoteDtm As CDtmInterface = dtm

            Return InitDtmGUIControl(invokeId, functionCall, dataServer, remoteDtm.Tracer)

        Catch ex As Exception
            TracerReportException(ex, MethodInfo.GetCurrentMethod)

        Finally
            ' Init is the implicit return variable. It holds the value passed to Return, or False
            ' when an exception was caught, so the trace records the real result.
            TracerLeaveMethod(Init, MethodInfo.GetCurrentMethod)
        End Try
    End Function

    Private Sub PrepareToReleaseTimerEvent(ByVal sender As Object, ByVal e As EventArgs)

        ' The timer is stopped first so that its tick runs Terminate only once.
        If Not m_ctrlPrepareToReleaseTimer Is Nothing Then m_ctrlPrepareToReleaseTimer.Stop()

        TraceMessage("CDtmActiveXInterface.PrepareToReleaseTimerEvent; call Terminate ", MethodInfo.GetCurrentMethod, ITracer.RTSeverity.Info)
        Terminate()

    End Sub

    Public Function PrepareToRelease() As Boolean Implements IDtmActiveXControl.PrepareToRelease

        Try
            TracerEnterMethod(MethodInfo.GetCurrentMethod)

            PrepareToRelease = True

            ' An empty invoke id means the GUI was never initialised or has already been
            ' terminated, so release is allowed with nothing to do.
            If m_InvokeId <> "" Then
                ' Data is applied before the GUI is exited. If either step returns False or throws,
                ' the host is told not to release and the GUI stays open.
                If Not ApplyToDataSource(m_CloseRequestedByActionArea) Then
                    PrepareToRelease = False
                    Exit Function
                End If

                If Not ExitDtmGUIControl() Then
                    PrepareToRelease = False
                    Exit Function
                End If
            End If
        Catch ex As Exception
            PrepareToRelease = False
            TracerReportException(ex, MethodInfo.GetCurrentMethod)
        Finally
            TracerLeaveMethod(PrepareToRelease, MethodInfo.GetCurrentMethod)
        End Try

    End Function


    Protected Overrides ReadOnly Property FunctionCall() As String
        Get
            Return m_FunctionCall
        End Get
    End Property

    Protected Overrides ReadOnly Property FunctionId() As String
        Get
            Return m_FunctionId
        End Get
    End Property

    Protected Overrides ReadOnly Property InvokeId() As String
        Get
            Return m_InvokeId
        End Get
    End Property

    ''' <summary>
    ''' The base control sets this when the action area closes the screen. ApplyToDataSource reads
    ''' it and then clears it.
    ''' </summary>
    Protected Overrides Property CloseRequestedByActionArea() As Boolean
        Get
            Return m_CloseRequestedByActionArea
        End Get
        Set(ByVal value As Boolean)
            If m_CloseRequestedByActionArea <> value Then
                m_CloseRequestedByActionArea = value
            End If
        End Set
    End Property

    Private Sub CDtmActiveXInterface_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' The message is empty, so the trace records only that Disposed was raised for this
        ' method.
        TraceMessage("", MethodInfo.GetCurrentMethod)
    End Sub
End Class


<Global.System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CDtmExternalControl
    Inherits CExternalControl
    Implements IGUIDataControl

    Protected Sub New(ByVal aExternalControl As IDtmExternalControl)

        ' aExternalControl must not be Nothing, because its FunctionDepend is read here.
        MyBase.New(aExternalControl.FunctionDepend)

    End Sub

    ''' <summary>
    ''' Returns Nothing when the interface is not an IDtmExternalControl or when Create fails, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Overloads Shared Function CreateFromInterface(ByVal aExternalControl As IGUIExternalControl, ByVal aGuiId As String) As IGUIDataControl

        ' check whether interface is supported

        If (Not TypeOf aExternalControl Is IDtmExternalControl) Then
            Return Nothing
        End If

        Dim theExternalControl As IDtmExternalControl = CType(aExternalControl, IDtmExternalControl)

        ' instantiate external control

        Dim dataControl As CDtmExternalControl
        dataControl = New CDtmExternalControl(theExternalControl)

        ' try initialize

        If (dataControl.Create(aGuiId) = False) Then
            Return Nothing
        End If

        Return dataControl

    End Function


    Public Overrides Function Close() As Boolean
        Return MyBase.Close()
    End Function

    Public Overrides ReadOnly Property FormControl() As System.Windows.Forms.Control
        Get
            Return MyBase.FormControl
        End Get
    End Property

    ''' <summary>
    ''' Always True, so callers treat every instance of this class as an external dialog.
    ''' </summary>
    Public ReadOnly Property IsExternal() As Boolean Implements IGUIDataControl.IsExternal
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub SetLanguage(ByVal astrLanguage As String)
        MyBase.SetLanguage(astrLanguage)
    End Sub

    Public Function UpdateData() As Boolean Implements IGUIDataControl.UpdateData
        Return MyBase.UpdateData(False)
    End Function

End Class
