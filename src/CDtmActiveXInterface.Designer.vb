Imports System.Reflection

Imports MIDETRA.DTM.Global.Tracing

<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class CDtmActiveXInterface
    Inherits MIDETRA.DTM.GUI.Controls.CGUIControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            If (Not m_ctrlPrepareToReleaseTimer Is Nothing) Then
                RemoveHandler m_ctrlPrepareToReleaseTimer.Tick, AddressOf Me.PrepareToReleaseTimerEvent
                m_ctrlPrepareToReleaseTimer.Dispose()
                m_ctrlPrepareToReleaseTimer = Nothing
            End If

            If (Not m_DtmGui Is Nothing) Then
                ' PrepareToRelease did never occur. This is likely to occur if the control was never added to a hosting form for presentation or if it occurs if host disposes us.
                TraceMessage("CDtmActiveXInterface.Dispose; Terminate has not yet been called (e.g. because control was killed or destroyed without PrepareToRelease)", MethodBase.GetCurrentMethod, ITracer.RTSeverity.Info)
            End If

            Terminate()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'CDtmActiveXInterface
        '
        Me.Name = "CDtmActiveXInterface"
        Me.Size = New System.Drawing.Size(776, 520)

    End Sub

End Class
