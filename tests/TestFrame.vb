Imports System.IO
Imports System.Threading
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.DeviceDTM.Presentation
Imports MIDETRA.DTM.GUI.Controls.StatusBar

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The frame's part in the tests: creates the DTM here or in another AppDomain, opens screens as
''' the frame does, answers the DTM's prompts with the answers queued (an unexpected prompt throws)
''' and records the prompts and close requests.
''' </summary>
Public Class CTestFrame
    Inherits MarshalByRefObject
    Implements IFrameApplication

    Public Answers As New Queue(Of DialogResult)
    Public Messages As New List(Of String)
    Public DefaultButtons As New List(Of MessageBoxDefaultButton)
    Public CloseRequests As New List(Of String)
    Public Config As New Hashtable
    Public Dtm As CDtmInterface
    Private Shared s_Screens As New List(Of Control)

    Public Shared Function Create(ByVal aRemote As Boolean) As CTestFrame
        Dim lFrame As New CTestFrame
        If aRemote Then
            Dim lSetup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(CDtmInterface).Assembly.Location)}
            Dim lDomain As AppDomain = AppDomain.CreateDomain("DTM", Nothing, lSetup)
            lFrame.Dtm = CType(lDomain.CreateInstanceAndUnwrap(GetType(CDtmInterface).Assembly.FullName, GetType(CDtmInterface).FullName), CDtmInterface)
        Else
            lFrame.Dtm = New CDtmInterface
        End If
        lFrame.Dtm.Frame = lFrame
        lFrame.Device.ResponseTime = 20
        Return lFrame
    End Function

    Public ReadOnly Property Device() As CDataServer
        Get
            Return Dtm.Device
        End Get
    End Property

    ''' <summary>
    ''' The data server's proxy, joined as the presentation joins it.
    ''' </summary>
    Public Function Proxy() As MIDETRA.DTM.DeviceDTM.Presentation.Remoting.CRemoteDataServer
        Dim lServer As New MIDETRA.DTM.DeviceDTM.Presentation.Remoting.CRemoteDataServer
        Assert.True(lServer.CreateFromStub(New MIDETRA.DTM.Remoting.CRemoteService().ConnectRootStub(Dtm)))
        Return lServer
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a new presentation in a window and initialises it.
    ''' </summary>
    Public Function Open(ByVal astrFunctionCall As String, Optional ByVal astrInvokeId As String = Nothing) As CTestControl
        Dim lControl As New CTestControl With {.Dock = DockStyle.Fill}
        Dim lForm As New Form
        lForm.Controls.Add(lControl)
        lForm.Show()
        s_Screens.Add(lControl)
        Assert.True(lControl.Init(If(astrInvokeId, Guid.NewGuid().ToString()), astrFunctionCall, Dtm))
        Return lControl
    End Function

    ''' <summary>
    ''' Closes as the frame does: PrepareToRelease, and on True the window goes.
    ''' </summary>
    Public Shared Function Close(ByVal aControl As CDtmActiveXInterface) As Boolean
        If Not aControl.PrepareToRelease() Then Return False
        Dim lForm As Form = aControl.FindForm()
        aControl.Dispose()
        lForm.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Disposes the windows a test left open, so no screen outlives its test.
    ''' </summary>
    Public Shared Sub DisposeScreens()
        For Each lControl As Control In s_Screens
            If Not lControl.IsDisposed Then
                Dim lForm As Form = lControl.FindForm()
                lControl.Dispose()
                lForm.Dispose()
            End If
        Next
        s_Screens.Clear()
    End Sub

    ''' <summary>
    ''' Handles window messages until the condition holds, and asserts it.
    ''' </summary>
    Public Shared Sub Pump(ByVal aCondition As Func(Of Boolean), Optional ByVal anMilliseconds As Integer = 5000)
        Assert.True(PumpUntil(aCondition, anMilliseconds))
    End Sub

    ''' <summary>
    ''' Handles window messages for the given time.
    ''' </summary>
    Public Shared Sub Wait(ByVal anMilliseconds As Integer)
        PumpUntil(Function() False, anMilliseconds)
    End Sub

    Private Shared Function PumpUntil(ByVal aCondition As Func(Of Boolean), ByVal anMilliseconds As Integer) As Boolean
        Dim lEnd As DateTime = DateTime.Now.AddMilliseconds(anMilliseconds)
        While Not aCondition() AndAlso DateTime.Now < lEnd
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return aCondition()
    End Function

    Public Shared Function Box(ByVal aControl As Control, ByVal astrName As String) As TextBox
        Return CType(aControl.Controls.Find(astrName, True)(0), TextBox)
    End Function

    ''' <summary>
    ''' Types a value as the user does and leaves the box.
    ''' </summary>
    Public Shared Sub Edit(ByVal aControl As CDtmActiveXInterface, ByVal astrName As String, ByVal astrValue As String)
        Box(aControl, astrName).Text = astrValue
        Box(aControl, astrName).Modified = True
        aControl.ValidateDtmGUIControl()
    End Sub

    Public Shared Sub Click(ByVal aControl As Control, ByVal astrButton As String)
        CType(aControl.Controls.Find(astrButton, True)(0), Button).PerformClick()
    End Sub

    Public Shared Function Panel(ByVal aControl As Control, ByVal anIndex As Integer) As CPanel
        Return aControl.Controls.OfType(Of CStatusBar)().First().Panel(anIndex)
    End Function

#Region "IFrameApplication"
    Public Function CloseActiveXControl(ByVal astrInvokeId As String) As Boolean Implements IFrameApplication.CloseActiveXControl
        CloseRequests.Add(astrInvokeId)
        Return True
    End Function

    Public ReadOnly Property ApplicationPath() As String Implements IFrameApplication.ApplicationPath
        Get
            Return ""
        End Get
    End Property

    Public Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IFrameApplication.GetConfigValue
        Return If(Config(aKey), aDefaultValue)
    End Function

    Public Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IFrameApplication.DisplayMessage
        Messages.Add(aMsgText)
        DefaultButtons.Add(aDefButton)
        Return Answers.Dequeue()
    End Function

    Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IFrameApplication.LogErrorMessage
        Messages.Add(aMsgText)
    End Sub

    Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IFrameApplication.PrivateDialogEnabled
        Get
            Return True
        End Get
    End Property
#End Region
End Class

''' <summary>
''' The presentation, with its remote service in view.
''' </summary>
Public Class CTestControl
    Inherits CDtmActiveXInterface

    Public ReadOnly Property RemoteService() As MIDETRA.DTM.Remoting.CRemoteService
        Get
            Return m_RemoteService
        End Get
    End Property
End Class
