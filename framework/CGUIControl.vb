Imports System.ComponentModel
Imports System.Reflection
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Pattern.Mediator

Namespace MIDETRA.DTM.GUI.Controls

    ''' <summary>
    ''' The screen of one function: the parameters of the function's root group (or the control
    ''' of an external control group), an action area with OK, Cancel and Apply, a progress bar and
    ''' a status bar of eight panels.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class CGUIControl
        Inherits CGUIMediator
        Implements IGUIControl

        ''' <summary>
        ''' The mediator event sent after a value was changed on the screen.
        ''' </summary>
        Public Const ValueChangedEventId As Integer = 47

        ''' <summary>
        ''' Set only by InitGUIControl; SetTexts reads the button texts through it, so SetTexts and
        ''' SetGUILanguage need InitGUIControl to have run first.
        ''' </summary>
        Private m_DataServer As IGUIDataServer
        ''' <summary>
        ''' Cached from the data server at init. Every read, write, cyclic refresh, recording and
        ''' value change goes through it, and CommitEdit and ExitGUIControl check it for Nothing so
        ''' they do nothing before init.
        ''' </summary>
        Private m_Mirror As IGUIMirror
        ''' <summary>
        ''' Stays Nothing until InitGUIControl finds the function's root group. UpdateGUIControl,
        ''' SetGUILanguage, GetGUIDataSetState and SetGUIDoWriteParameter return early or return a
        ''' neutral result while it is Nothing.
        ''' </summary>
        Private m_RootGroup As IGUINavigationNode
        ''' <summary>
        ''' Created at most once from the root group's external control and reused by every later
        ''' ShowGroup. ExitGUIControl clears it.
        ''' </summary>
        Private m_DataControl As IGUIDataControl
        ''' <summary>
        ''' Maps each value box to the parameter it shows. ShowGroup rebuilds it, UpdateGUIControl
        ''' reads values through it, and CommitEdit writes values through it.
        ''' </summary>
        Private m_Editors As New Dictionary(Of TextBox, IGUIParameter)
        ''' <summary>
        ''' Starts as the mirror's user level and is replaced by the user group given to
        ''' SetGUIUserLevel. It is passed to IsEditable and SetParameterValue.
        ''' </summary>
        Private m_UserLevel As Integer
        ''' <summary>
        ''' While True, every value box is read-only, whatever the parameter's editability.
        ''' </summary>
        Private m_Locked As Boolean
        ''' <summary>
        ''' Gates TerminateGUI in ExitGUIControl.
        ''' </summary>
        Private m_FinalPrepareToReleaseAllowed As Boolean
        ''' <summary>
        ''' An empty string means no cyclic refresh is active. IsValidCyclicRefreshId and
        ''' GetGuiNodeId rely on this.
        ''' </summary>
        Private m_CyclicRefreshId As String = ""
        ''' <summary>
        ''' Ids of the read and write requests this screen started that have not yet been reported
        ''' as done. The cyclic refresh id is kept apart in m_CyclicRefreshId.
        ''' </summary>
        Private m_Requests As New List(Of String)
        ''' <summary>
        ''' Shared counter for all request kinds. It is never reset, so each id an instance hands
        ''' out has a new number.
        ''' </summary>
        Private m_RequestCount As Integer

        Private m_Title As New Label
        Private m_Values As New TableLayoutPanel
        Private m_ActionArea As New FlowLayoutPanel
        Private m_OK As New Button
        Private m_Cancel As New Button
        Private m_Apply As New Button
        Private m_Progress As New ProgressBar
        ''' <summary>
        ''' Only panels 0, 1, 2, 3, 5 and 7 are set by the state methods below. The constructor's
        ''' numbers are passed to CStatusBar as they stand.
        ''' </summary>
        Private m_StatusBar As New StatusBar.CStatusBar(8, 2, 11, 5, 2, 2, 1, 6)

        Protected Sub New()
            m_Title.Dock = DockStyle.Top
            m_Title.Font = New Font(m_Title.Font, FontStyle.Bold)
            m_Values.Dock = DockStyle.Fill
            m_Values.AutoScroll = True
            m_Values.ColumnCount = 3
            m_ActionArea.Dock = DockStyle.Bottom
            m_ActionArea.FlowDirection = FlowDirection.RightToLeft
            m_ActionArea.AutoSize = True
            m_OK.Name = "OK"
            m_Cancel.Name = "Cancel"
            m_Apply.Name = "Apply"
            ' All three buttons go to the presentation's ActionUpdateGUI, which tells them apart
            ' by the button value.
            AddHandler m_OK.Click, Sub() ActionUpdateGUI(ActionAreaButton.OK)
            AddHandler m_Cancel.Click, Sub() ActionUpdateGUI(ActionAreaButton.Cancel)
            AddHandler m_Apply.Click, Sub() ActionUpdateGUI(ActionAreaButton.Apply)
            ' Stays hidden until SetGUIProcessProgress reports a percentage from 0 to 99.
            m_Progress.Visible = False
            ' With right-to-left flow, the first control sits at the right edge, so the row reads
            ' Progress, OK, Cancel, Apply from left to right.
            m_ActionArea.Controls.AddRange(New Control() {m_Apply, m_Cancel, m_OK, m_Progress})
            ' WinForms docks from the last control in the collection to the first. m_Values comes
            ' first, so the Fill panel gets only the space that the title and the action area
            ' leave.
            Controls.AddRange(New Control() {m_Values, m_Title, m_ActionArea, m_StatusBar})
        End Sub

#Region "Overridden by the presentation"
        ''' <summary>
        ''' The default writes the method name and the message to Trace; the severity does not
        ''' change the output.
        ''' </summary>
        Public Overridable Sub TraceMessage(ByVal aMessage As String, ByVal aMethod As MethodBase, Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Info)
            Trace.WriteLine(aMethod.Name + " " + aMessage)
        End Sub

        Public Overridable Sub TraceException(ByVal aEx As Exception, ByVal aMethod As MethodBase)
            Trace.WriteLine(aMethod.Name + " ERROR Exception: " + aEx.Message)
        End Sub

        Protected MustOverride Sub GuiUpdateAll(ByVal aDoGlobalValidate As Boolean)
        Protected MustOverride Sub UpdateGUIStates()
        Protected MustOverride Sub TerminateGUI()
        Protected MustOverride Sub ActionUpdateGUI(ByVal aActionAreaButton As ActionAreaButton)
        Protected MustOverride Sub GetStatusBarData(ByVal aStatusBar As IGUIStatusBar)
        Protected MustOverride Function CreateExternalControl(ByVal aIExternalControl As IGUIExternalControl) As IGUIDataControl
        Protected MustOverride ReadOnly Property FunctionCall() As String Implements IGUIControl.FunctionCall
        Protected MustOverride ReadOnly Property FunctionId() As String Implements IGUIControl.FunctionId
        Protected MustOverride ReadOnly Property InvokeId() As String Implements IGUIControl.InvokeId
        Protected MustOverride Property CloseRequestedByActionArea() As Boolean Implements IGUIControl.CloseRequestedByActionArea
#End Region

#Region "Screen"
        ''' <summary>
        ''' The screen itself is returned, so callers on other threads can marshal calls through
        ''' Invoke on this control.
        ''' </summary>
        Public Function SynchronizeInvoke() As ISynchronizeInvoke
            Return Me
        End Function

        ''' <summary>
        ''' Shows the root group of the function; an online function reads it from the device and
        ''' refreshes it cyclically.
        ''' </summary>
        Public Function InitGUIControl(ByVal aDataServer As IGUIDataServer) As Boolean
            m_DataServer = aDataServer
            m_Mirror = aDataServer.Mirror
            m_UserLevel = m_Mirror.UserLevel
            m_RootGroup = m_Mirror.GetRootGroupOfFunction(FunctionId)
            ' If there is no root group, the data server and mirror stay set but nothing is shown.
            ' Methods that check m_RootGroup then stay inert.
            If m_RootGroup Is Nothing Then Return False
            ' Texts are set before ShowGroup so the buttons and status bar are labelled before the
            ' rows are built.
            SetTexts()
            ShowGroup()
            If aDataServer.GetFunctionCall(FunctionCall).IsOnline Then
                ' Both ids come from one counter. With InvokeId "X", the read gets "X-R1" and the
                ' cyclic refresh gets "X-C2".
                Dim lReadId As String = NewRequestId("R")
                ' The id is recorded before the request is sent, so a completion that arrives at
                ' once is found by SetGUIDoneReadNodeParameter.
                m_Requests.Add(lReadId)
                m_Mirror.ReadGroupParameter(lReadId, m_RootGroup.Key, "", True)
                m_CyclicRefreshId = NewRequestId("C")
                ' The root group is refreshed every 1000 ms, with an empty aspect and its children
                ' included. The id is not added to m_Requests.
                m_Mirror.CyclicRefreshGroupParameter(1000, m_CyclicRefreshId, m_RootGroup.Key, "", True)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds an id from InvokeId, a kind letter (R, C or W) and the next counter value, such
        ''' as "X-W3" for the third request.
        ''' </summary>
        Private Function NewRequestId(ByVal aKind As String) As String
            m_RequestCount += 1
            Return InvokeId + "-" + aKind + m_RequestCount.ToString()
        End Function

        Private Sub SetTexts()
            m_OK.Text = m_DataServer.GetLanguageText("GuiBtnOK")
            m_Cancel.Text = m_DataServer.GetLanguageText("GuiBtnCancel")
            m_Apply.Text = m_DataServer.GetLanguageText("GuiBtnApply")
            ' The presentation fills the status bar panels before they are all shown.
            GetStatusBarData(m_StatusBar)
            m_StatusBar.ShowAll()
        End Sub

        ''' <summary>
        ''' One row per parameter (label, value, unit) and per separator.
        ''' </summary>
        Private Sub ShowGroup()
            ' The table and the editor map are rebuilt from scratch, so calling ShowGroup again on
            ' a language change does not duplicate rows.
            m_Values.Controls.Clear()
            m_Editors.Clear()
            m_Values.RowCount = 0
            m_Title.Text = m_RootGroup.Text
            ' For a control group, the external control is placed in row 0 across all three
            ' columns, and no parameter rows are built. Only a CExternalControl with a FormControl
            ' is placed. The method returns before UpdateGUIControl.
            If m_RootGroup.IsControl Then
                If m_DataControl Is Nothing Then m_DataControl = CreateExternalControl(m_RootGroup.GetExternalControl())
                Dim lExternal As CExternalControl = TryCast(m_DataControl, CExternalControl)
                If lExternal IsNot Nothing AndAlso lExternal.FormControl IsNot Nothing Then
                    lExternal.FormControl.Dock = DockStyle.Fill
                    m_Values.Controls.Add(lExternal.FormControl, 0, 0)
                    m_Values.SetColumnSpan(lExternal.FormControl, 3)
                End If
                Return
            End If
            For Each lItem As IGUINodeItem In m_RootGroup.GetNodeItems()
                ' RowCount grows before the type check, so an item that is neither a separator nor
                ' a parameter still takes an empty row.
                Dim lRow As Integer = m_Values.RowCount
                m_Values.RowCount += 1
                If lItem.IsSeparator Then
                    Dim lSeparator As New Label With {.Text = lItem.GetSeparator.Label, .AutoSize = True, .Font = m_Title.Font}
                    m_Values.Controls.Add(lSeparator, 0, lRow)
                    m_Values.SetColumnSpan(lSeparator, 3)
                ElseIf lItem.IsParameter Then
                    Dim lParameter As IGUIParameter = lItem.GetParameter
                    ' The Tag keeps the node item so that UpdateGUIControl can ask it for
                    ' editability by user level.
                    Dim lBox As New TextBox With {.Name = lParameter.Name, .Width = 200, .Tag = lItem}
                    m_Values.Controls.Add(New Label With {.Text = lParameter.Label, .AutoSize = True}, 0, lRow)
                    m_Values.Controls.Add(lBox, 1, lRow)
                    m_Values.Controls.Add(New Label With {.Text = lParameter.Unit, .AutoSize = True}, 2, lRow)
                    m_Editors.Add(lBox, lParameter)
                    ' The value is committed when the box loses focus and validates, not on each
                    ' keystroke.
                    AddHandler lBox.Validated, Sub(aSender As Object, aArgs As EventArgs) CommitEdit(CType(aSender, TextBox))
                End If
            Next
            ' One spare row follows the items, so a group of three parameters gets a RowCount of
            ' 4.
            m_Values.RowCount += 1
            UpdateGUIControl(True)
        End Sub

        ''' <summary>
        ''' Re-reads the values; a value being edited is kept.
        ''' </summary>
        Public Sub UpdateGUIControl(ByVal aValue As Boolean)
            If m_RootGroup Is Nothing Then Return
            ' Only a call with aValue True asks the data control to refresh; GuiLock and GuiUnLock
            ' pass False.
            If m_DataControl IsNot Nothing AndAlso aValue Then m_DataControl.UpdateData()
            For Each lEditor As KeyValuePair(Of TextBox, IGUIParameter) In m_Editors
                ' A box the user has typed into keeps its text, so a cyclic refresh does not
                ' overwrite a pending edit.
                If Not lEditor.Key.Modified Then lEditor.Key.Text = lEditor.Value.Value
                lEditor.Key.ReadOnly = m_Locked OrElse Not CType(lEditor.Key.Tag, IGUINodeItem).IsEditable(m_UserLevel)
                ' ParameterState is tested as a bit set: any state that contains the Invalid bit
                ' turns the box MistyRose.
                lEditor.Key.BackColor = If((lEditor.Value.State And ParameterState.Invalid) <> 0, Color.MistyRose, SystemColors.Window)
            Next
        End Sub

        ''' <summary>
        ''' Writes an edited value through the mirror; the first edit starts recording.
        ''' </summary>
        Private Sub CommitEdit(ByVal aBox As TextBox)
            ' Modified is cleared before the write, so a second Validated event without new typing
            ' sends nothing.
            If Not aBox.Modified OrElse m_Mirror Is Nothing Then Return
            aBox.Modified = False
            ' Recording under this screen's InvokeId starts only when the root group is not yet
            ' modified, which is the first edit since the last unmodified state.
            If Not m_RootGroup.IsModified() Then m_Mirror.StartRecording(InvokeId)
            m_Mirror.SetParameterValue(m_Editors(aBox), m_UserLevel, aBox.Text)
            ' Colleagues are told about the change with event id 47.
            UpdateColleagues(New CGUIEventData(ValueChangedEventId))
        End Sub

        ''' <summary>
        ''' Commits the edits still pending.
        ''' </summary>
        Public Sub ValidateGUIControl()
            ' The loop runs over a copy of the keys, so it is not affected if a commit leads to
            ' the map being rebuilt.
            For Each lBox As TextBox In New List(Of TextBox)(m_Editors.Keys)
                CommitEdit(lBox)
            Next
        End Sub

        Public ReadOnly Property GetGUIDataSetState() As ParameterState Implements IGUIControl.GetGUIDataSetState
            Get
                ' Returns None before init or when no root group was found.
                If m_RootGroup Is Nothing Then Return ParameterState.None
                Return m_RootGroup.State
            End Get
        End Property

        ''' <summary>
        ''' The language id itself is not read. The texts come again from the data server, and
        ''' ShowGroup rebuilds the boxes, so typed text that has not been committed is dropped.
        ''' </summary>
        Public Function SetGUILanguage(ByVal aLanguageId As Int32) As Boolean
            If m_RootGroup Is Nothing Then Return False
            SetTexts()
            ShowGroup()
            GuiUpdateAll(False)
            Return True
        End Function

        Public Sub AllowFinalPrepareToRelease()
            m_FinalPrepareToReleaseAllowed = True
        End Sub

        ''' <summary>
        ''' Ends the screen: the refresh stops and the external control closes. Once
        ''' AllowFinalPrepareToRelease was called, the presentation is terminated.
        ''' </summary>
        Public Function ExitGUIControl() As Boolean
            ' The cyclic refresh is cancelled only while one is active. The id is then emptied, so
            ' a second call does not cancel again and GetGuiNodeId falls back to InvokeId.
            If m_CyclicRefreshId <> "" AndAlso m_Mirror IsNot Nothing Then m_Mirror.CancelReadWriteParameter(m_CyclicRefreshId)
            m_CyclicRefreshId = ""
            Dim lExternal As CExternalControl = TryCast(m_DataControl, CExternalControl)
            ' Close disposes the external form control. Clearing m_DataControl makes a later
            ' ShowGroup create a new one.
            If lExternal IsNot Nothing Then lExternal.Close()
            m_DataControl = Nothing
            ' TerminateGUI runs only if AllowFinalPrepareToRelease was called before this method.
            If m_FinalPrepareToReleaseAllowed Then TerminateGUI()
            Return True
        End Function
#End Region

#Region "States"
        Public Sub GuiEnable()
            Enabled = True
        End Sub

        Public Sub GuiDisable()
            Enabled = False
        End Sub

        Public Sub GuiLock()
            m_Locked = True
            ' The lock state is reapplied to the boxes without refreshing the data control.
            UpdateGUIControl(False)
        End Sub

        Public Sub GuiUnLock()
            m_Locked = False
            UpdateGUIControl(False)
        End Sub

        Public Sub SetGUIConnenctionState(ByVal aState As ConnectionStates)
            ' Panel index 0 takes the ConnectionStates value as its state index.
            m_StatusBar.Panel(0).State = aState
        End Sub

        Public Sub SetGUICommunicationInProgressState(ByVal aState As CommunicationInProgressStates)
            ' Panel 1 shows whether communication is in progress; SetGUICommunication only enables
            ' or disables its label.
            m_StatusBar.Panel(1).State = aState
        End Sub

        Public Sub SetGUICommunication(ByVal aEnabled As Boolean)
            m_StatusBar.Panel(1).Label.Enabled = aEnabled
        End Sub

        Public Sub SetGUIDataSourceState(ByVal aState As DataSourceStates)
            m_StatusBar.Panel(2).State = aState
        End Sub

        Public Sub SetGUIInstanceDataSetState(ByVal aState As InstanceDataSetStates)
            m_StatusBar.Panel(3).State = aState
            ' Panel 5 shows 1 in direct mode and 0 otherwise. It changes only together with the
            ' instance data set state.
            If m_RootGroup IsNot Nothing Then m_StatusBar.Panel(5).State = If(m_RootGroup.IsDirectMode, 1, 0)
        End Sub

        Public Sub SetGUIUserLevel(ByVal aUserRole As UserRoleStates, ByVal aUserGroup As Integer)
            m_StatusBar.Panel(7).State = aUserRole
            ' The boxes' editability follows the new level only at the next UpdateGUIControl.
            m_UserLevel = aUserGroup
        End Sub

        Public Sub SetGUIProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean)
            ' The value is clamped to 0 to 100, and the bar is visible only from 0 to 99. For
            ' example, -5 gives 0 and hidden, 50 gives 50 and shown, and 150 gives 100 and hidden.
            m_Progress.Value = Math.Max(0, Math.Min(100, CInt(aPercent)))
            m_Progress.Visible = aPercent >= 0 AndAlso aPercent < 100
        End Sub
#End Region

#Region "Device requests"
        Public Function IsValidCyclicRefreshId(ByVal aCyclicRefreshId As String) As Boolean
            ' An incoming empty id never matches, even when no refresh is active.
            Return m_CyclicRefreshId <> "" AndAlso aCyclicRefreshId = m_CyclicRefreshId
        End Function

        Public Sub GuiCyclicRefresh(ByVal aContinued As Boolean, ByVal aCyclicRefreshId As String)
            ' When the refresh has ended on the server side, the id is forgotten, so
            ' ExitGUIControl does not cancel it again.
            If Not aContinued AndAlso IsValidCyclicRefreshId(aCyclicRefreshId) Then m_CyclicRefreshId = ""
        End Sub

        ''' <summary>
        ''' The id under which this screen's node is refreshed.
        ''' </summary>
        Public Function GetGuiNodeId() As String
            ' While a cyclic refresh runs, its id is returned; otherwise the screen's InvokeId is
            ' returned.
            If m_CyclicRefreshId <> "" Then Return m_CyclicRefreshId
            Return InvokeId
        End Function

        Public Sub SetGUIDoWriteParameter()
            If m_RootGroup Is Nothing Then Return
            ' The write covers the whole root group with its children and is tracked like a read.
            Dim lWriteId As String = NewRequestId("W")
            m_Requests.Add(lWriteId)
            m_Mirror.WriteGroupParameter(lWriteId, m_RootGroup.Key, "", True)
        End Sub

        Public Function SetGUIDoneReadNodeParameter(ByVal aInvokeId As String) As Boolean
            ' Remove returns True only for an outstanding id and drops it, so a second report with
            ' the same id returns False.
            Return m_Requests.Remove(aInvokeId)
        End Function

        Public Function SetGUIDoneWriteNodeParameter(ByVal aInvokeId As String) As Boolean
            ' This only checks the id and leaves it outstanding; SetGUIDoneWriteParameter removes
            ' it.
            Return m_Requests.Contains(aInvokeId)
        End Function

        ''' <summary>
        ''' Ends a write this screen started; an empty id resets the connection display.
        ''' </summary>
        Public Function SetGUIDoneWriteParameter(ByVal aInvokeId As String) As Boolean
            ' An empty id does not touch m_Requests. It sets panel 0 to Connected and returns
            ' True.
            If aInvokeId = "" Then
                SetGUIConnenctionState(ConnectionStates.Connected)
                Return True
            End If
            Return m_Requests.Remove(aInvokeId)
        End Function
#End Region

    End Class

End Namespace
