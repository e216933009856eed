' Stand-in for the FDT frame application: does the host's part and no more. It creates the DTM,
' here or with --remote in a second AppDomain, shows one function's presentation in a window,
' shows the DTM's message boxes and closes the window when the DTM asks.
Imports System.Configuration
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.DeviceDTM.Presentation

Namespace FdtFrame

    ''' <summary>
    ''' Main takes the last argument not starting with "--" as the function call and builds the DTM,
    ''' either locally or, with --remote, in a new AppDomain. It then links the DTM to the form and
    ''' initialises the hosted control with the form's invoke id, returning 1 if that fails. Closing
    ''' is vetoed when PrepareToRelease returns False. CloseActiveXControl closes only for that id,
    ''' and it queues the close with BeginInvoke. DisplayMessage marshals to the form's thread when
    ''' called from another.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CFrameForm
        Inherits Form
        Implements IFrameApplication

        Private m_Control As New CDtmActiveXInterface
        Private m_InvokeId As String = Guid.NewGuid().ToString()

        ''' <summary>
        ''' FdtFrame.exe [--remote] [function call]
        ''' </summary>
        Public Shared Function Main(ByVal aArgs() As String) As Integer
            Trace.Listeners.Add(New ConsoleTraceListener())
            Dim lFunctionCall As String = "Offline Parameter"
            For Each lArg As String In aArgs
                If Not lArg.StartsWith("--") Then lFunctionCall = lArg
            Next
            Dim lDtm As CDtmInterface
            If Array.IndexOf(aArgs, "--remote") >= 0 Then
                Dim lDomain As AppDomain = AppDomain.CreateDomain("DTM", Nothing, AppDomain.CurrentDomain.SetupInformation)
                lDtm = CType(lDomain.CreateInstanceAndUnwrap(GetType(CDtmInterface).Assembly.FullName, GetType(CDtmInterface).FullName), CDtmInterface)
            Else
                lDtm = New CDtmInterface
            End If
            Dim lForm As New CFrameForm
            lDtm.Frame = lForm
            lForm.Text = "FdtFrame - " + lFunctionCall
            lForm.Show()
            If Not lForm.m_Control.Init(lForm.m_InvokeId, lFunctionCall, lDtm) Then
                Console.Error.WriteLine("Init of the function call '" + lFunctionCall + "' failed; the trace above tells why.")
                Return 1
            End If
            Application.Run(lForm)
            Return 0
        End Function

        Public Sub New()
            ClientSize = m_Control.Size
            m_Control.Dock = DockStyle.Fill
            Controls.Add(m_Control)
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' The presentation is asked first; False keeps the window open.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            e.Cancel = Not m_Control.PrepareToRelease()
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            m_Control.Dispose()
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' Closes the window once the current event has returned.
        ''' </summary>
        Public Function CloseActiveXControl(ByVal astrInvokeId As String) As Boolean Implements IFrameApplication.CloseActiveXControl
            If astrInvokeId <> m_InvokeId Then Return False
            BeginInvoke(New MethodInvoker(AddressOf Close))
            Return True
        End Function

        Public ReadOnly Property ApplicationPath() As String Implements IFrameApplication.ApplicationPath
            Get
                Return Application.StartupPath
            End Get
        End Property

        Public Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IFrameApplication.GetConfigValue
            Return If(ConfigurationManager.AppSettings(aKey), aDefaultValue)
        End Function

        Public Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IFrameApplication.DisplayMessage
            If InvokeRequired Then
                Return CType(Invoke(New Func(Of DialogResult)(Function() DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton))), DialogResult)
            End If
            Return MessageBox.Show(Me, aMsgText, If(aTitle, Text), aButtons, aIcon, aDefButton)
        End Function

        Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IFrameApplication.LogErrorMessage
            Console.Error.WriteLine(aMsgText)
        End Sub

        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IFrameApplication.PrivateDialogEnabled
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
