' Stand-in for the services of the DTM's data server: mirror, data state, communicator, function
' calls, environment, application area and identification data of the simulated device.
Imports System.IO
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.DeviceDTM.Business

    ''' <summary>
    ''' The parameters as a screen edits them: recordings of the original values per invoke id,
    ''' so that changes can be restored.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CMirror
        Inherits CRemoteStub
        Implements IGUIMirror

        Private m_Server As CDataServer
        Private m_Recordings As New Dictionary(Of String, Dictionary(Of String, String))
        Private m_GroupObservers As New List(Of KeyValuePair(Of String, IGUIObserver))

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        ''' <summary>
        ''' True when a recording holds an original value, of the parameter or of any.
        ''' </summary>
        Public Function HasChanges(Optional ByVal astrName As String = Nothing) As Boolean
            SyncLock m_Recordings
                For Each lRecording As Dictionary(Of String, String) In m_Recordings.Values
                    If If(astrName Is Nothing, lRecording.Count > 0, lRecording.ContainsKey(astrName)) Then Return True
                Next
            End SyncLock
            Return False
        End Function

        Private Sub ValuesChanged()
            m_Server.SendEvent(IGUIObserver.GuiManEventType.GuiStatesUpdate)
            m_Server.SendEvent(IGUIObserver.GuiManEventType.ControlUpdate)
        End Sub

        Public Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean Implements IGUIMirror.CancelReadWriteParameter
            Return m_Server.StopRefresh(astrGuiId)
        End Function

        Public Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.CyclicRefreshGroupParameter
            If m_Server.Group(astrGroupId) Is Nothing Then Return False
            m_Server.StartRefresh(anMilliseconds, astrGuiId, astrGroupId)
            Return True
        End Function

        Public Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.RegisterGroup
            If m_Server.Group(astrGroupId) Is Nothing Then Return False
            SyncLock m_GroupObservers
                m_GroupObservers.Add(New KeyValuePair(Of String, IGUIObserver)(astrGroupId, aTrigger))
            End SyncLock
            Return True
        End Function

        Public Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.DeregisterGroup
            Dim lInvokeId As String = aTrigger.InvokeId
            SyncLock m_GroupObservers
                Return m_GroupObservers.RemoveAll(Function(lEntry) lEntry.Key = astrGroupId AndAlso lEntry.Value.InvokeId = lInvokeId) > 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Validates every parameter against its range.
        ''' </summary>
        Public Sub DoGlobalValidate() Implements IGUIMirror.DoGlobalValidate
            For Each lGroup As CNavigationNode In m_Server.Groups.Values
                lGroup.UpdateNodeState()
            Next
        End Sub

        ''' <summary>
        ''' Runs an action parameter; the device has none, so only an action would succeed.
        ''' </summary>
        Public Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean Implements IGUIMirror.DoParameterAction
            Dim lParameter As CParameter = m_Server.Parameter(aParameter.Name)
            Return lParameter IsNot Nothing AndAlso lParameter.IsAction
        End Function

        Public ReadOnly Property Environment() As IGUIAppEnvironment Implements IGUIMirror.Environment
            Get
                Return m_Server.Environment
            End Get
        End Property

        Public Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode Implements IGUIMirror.GetGroup
            Return m_Server.Group(astrGroupId)
        End Function

        Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode Implements IGUIMirror.GetRootGroupOfFunction
            Dim lCall As CFunctionCall = m_Server.FunctionCallById(astrFuncId)
            If lCall Is Nothing Then Return Nothing
            Return lCall.RootGroup
        End Function

        ''' <summary>
        ''' Prints the group as lines of label, value and unit to the trace.
        ''' </summary>
        Public Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements IGUIMirror.PrintGroupParameter
            Dim lGroup As CNavigationNode = m_Server.Group(astrNodeKey)
            If Not IsFunctionPrintable(astrFunctionCall) OrElse lGroup Is Nothing Then Return False
            Trace.WriteLine(lGroup.Text)
            For Each lParameter As CParameter In lGroup.Parameters
                Trace.WriteLine(lParameter.Label + " = " + lParameter.Value + " " + lParameter.Unit)
            Next
            Return True
        End Function

        Public Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.ReadGroupParameter
            If m_Server.Group(astrGroupId) Is Nothing Then Return False
            m_Server.ReadGroup(astrGuiId, astrGroupId)
            Return True
        End Function

        ''' <summary>
        ''' Sets the recorded original values back.
        ''' </summary>
        Public Sub RestoreRecorded(ByVal astrInvokeId As String) Implements IGUIMirror.RestoreRecorded
            Dim lRecording As Dictionary(Of String, String) = Nothing
            SyncLock m_Recordings
                If Not m_Recordings.TryGetValue(astrInvokeId, lRecording) Then Return
                m_Recordings(astrInvokeId) = New Dictionary(Of String, String)
            End SyncLock
            For Each lOriginal As KeyValuePair(Of String, String) In lRecording
                m_Server.Parameter(lOriginal.Key).Value = lOriginal.Value
                m_Server.Parameter(lOriginal.Key).Validate()
            Next
            ValuesChanged()
        End Sub

        ''' <summary>
        ''' Sets a value; each running recording keeps the parameter's value before its first change.
        ''' </summary>
        Public Function SetParameterValue(ByVal aParameter As IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean Implements IGUIMirror.SetParameterValue
            Dim lParameter As CParameter = m_Server.Parameter(aParameter.Name)
            If lParameter Is Nothing OrElse Not lParameter.IsWriteable Then Return False
            SyncLock m_Recordings
                For Each lRecording As Dictionary(Of String, String) In m_Recordings.Values
                    If Not lRecording.ContainsKey(lParameter.Name) Then lRecording.Add(lParameter.Name, lParameter.Value)
                Next
            End SyncLock
            lParameter.Value = aValue
            lParameter.Validate()
            ValuesChanged()
            Return True
        End Function

        Public Sub StartRecording(ByVal astrInvokeId As String) Implements IGUIMirror.StartRecording
            SyncLock m_Recordings
                If Not m_Recordings.ContainsKey(astrInvokeId) Then m_Recordings.Add(astrInvokeId, New Dictionary(Of String, String))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Ends a recording with its originals; a cyclic refresh records nothing.
        ''' </summary>
        Public Sub StopRecording(ByVal astrInvokeId As String, ByVal abDelete As Boolean, ByVal abCyclicRefresh As Boolean) Implements IGUIMirror.StopRecording
            If abCyclicRefresh Then Return
            Dim lRemoved As Boolean
            SyncLock m_Recordings
                lRemoved = m_Recordings.Remove(astrInvokeId)
            End SyncLock
            If lRemoved Then m_Server.SendEvent(IGUIObserver.GuiManEventType.GuiStatesUpdate)
        End Sub

        Public ReadOnly Property UserLevel() As Integer Implements IGUIMirror.UserLevel
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property UserRole() As UserRoleStates Implements IGUIMirror.UserRole
            Get
                Return UserRoleStates.Maintenance
            End Get
        End Property

        Public Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean Implements IGUIMirror.WriteGroupParameter
            If m_Server.Group(astrGroupId) Is Nothing Then Return False
            m_Server.WriteGroup(astrGuiId, astrGroupId)
            Return True
        End Function

        Public Function GetParameter(ByVal astrName As String) As IGUIParameter Implements IGUIMirror.GetParameter
            Return m_Server.Parameter(astrName)
        End Function

        Public Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsValidActiveXFunctionCall
            Return m_Server.GetFunctionCall(aFunctionCall) IsNot Nothing
        End Function

        ''' <summary>
        ''' Offline functions are printable.
        ''' </summary>
        Public Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsFunctionPrintable
            Dim lCall As IGUIFunctionCall = m_Server.GetFunctionCall(aFunctionCall)
            Return lCall IsNot Nothing AndAlso Not lCall.IsOnline
        End Function

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IGUINavigationNode) AndAlso aArgs(0) = "GetGroup" Then Return m_Server.Group(aArgs(1))
            If aType Is GetType(IGUINavigationNode) AndAlso aArgs(0) = "GetRootGroupOfFunction" Then Return CType(GetRootGroupOfFunction(aArgs(1)), CRemoteStub)
            If aType Is GetType(IGUIAppEnvironment) Then Return m_Server.Environment
            If aType Is GetType(IGUIParameter) Then Return m_Server.Parameter(aArgs(0))
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A screen's view of the data lock and the data states.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDataState
        Inherits CRemoteStub
        Implements IGUIDataState

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        ''' <summary>
        ''' The locked variant while another screen holds the lock.
        ''' </summary>
        Public ReadOnly Property DataSourceState() As DataSourceStates Implements IGUIDataState.DataSourceState
            Get
                Dim lLocked As Boolean = m_Server.Lock IsNot Nothing AndAlso m_Server.Lock IsNot Me
                If m_Server.DataSource = DataSourceStates.Device Then Return If(lLocked, DataSourceStates.DeviceLocked, DataSourceStates.Device)
                Return If(lLocked, DataSourceStates.DataSetLocked, DataSourceStates.DataSet)
            End Get
        End Property

        Public ReadOnly Property InstanceDataSetState() As InstanceDataSetStates Implements IGUIDataState.InstanceDataSetState
            Get
                Return m_Server.InstanceDataSetState
            End Get
        End Property

        Public ReadOnly Property IsForeignLocked() As Boolean Implements IGUIDataState.IsForeignLocked
            Get
                Return m_Server.ForeignLocked
            End Get
        End Property

        Public Function LockData() As Boolean Implements IGUIDataState.LockData
            Return m_Server.LockData(Me)
        End Function

        Public Function UnlockData() As Boolean Implements IGUIDataState.UnlockData
            Return m_Server.UnlockData(Me)
        End Function
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CCommunicator
        Inherits CRemoteStub
        Implements IGUICommunicator

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        Public ReadOnly Property CommState(ByVal abAborted As Boolean) As ConnectionStates Implements IGUICommunicator.CommState
            Get
                Return m_Server.ConnectionState
            End Get
        End Property

        Public ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates Implements IGUICommunicator.CommunicationInProgressState
            Get
                Return If(m_Server.CommunicationInProgress, CommunicationInProgressStates.InProgress, CommunicationInProgressStates.NotInProgress)
            End Get
        End Property

        Public ReadOnly Property IsFdtCommunication() As Boolean Implements IGUICommunicator.IsFdtCommunication
            Get
                Return m_Server.FdtCommunication
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A function of the DTM and the group it shows.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CFunctionCall
        Inherits CRemoteStub
        Implements IGUIFunctionCall

        Public Sub New(ByVal anFunctionId As Integer, ByVal abIsOnline As Boolean, ByVal aRootGroup As CNavigationNode)
            FunctionId = anFunctionId
            IsOnline = abIsOnline
            RootGroup = aRootGroup
        End Sub

        Public ReadOnly Property FunctionId() As Integer Implements IGUIFunctionCall.FunctionId
        Public ReadOnly Property IsOnline() As Boolean Implements IGUIFunctionCall.IsOnline
        Public ReadOnly Property RootGroup() As CNavigationNode
    End Class

    ''' <summary>
    ''' The frame's environment as the DTM hands it on.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CEnvironment
        Inherits CRemoteStub
        Implements IGUIAppEnvironment

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        Public ReadOnly Property ApplicationPath() As String Implements IGUIAppEnvironment.ApplicationPath
            Get
                Return Path.GetDirectoryName(GetType(CEnvironment).Assembly.Location)
            End Get
        End Property

        Public Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IGUIAppEnvironment.GetConfigValue
            If m_Server.Frame Is Nothing Then Return aDefaultValue
            Return m_Server.Frame.GetConfigValue(aKey, aDefaultValue)
        End Function

        Public Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IGUIAppEnvironment.DisplayMessage
            If m_Server.Frame Is Nothing Then Return DialogResult.Cancel
            Return m_Server.Frame.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
        End Function

        Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IGUIAppEnvironment.LogErrorMessage
            If m_Server.Frame IsNot Nothing Then m_Server.Frame.LogErrorMessage(aMsgText)
        End Sub

        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IGUIAppEnvironment.PrivateDialogEnabled
            Get
                Return m_Server.Frame IsNot Nothing AndAlso m_Server.Frame.PrivateDialogEnabled
            End Get
        End Property
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CApplicationArea
        Inherits CRemoteStub
        Implements IGUIApplicationArea

        Public ReadOnly Property ParameterImageList() As Hashtable = New Hashtable From {{"Parameter", "parameter.png"}} Implements IGUIApplicationArea.ParameterImageList
        Public ReadOnly Property ValueImageList() As Hashtable = New Hashtable From {{"Invalid", "invalid.png"}} Implements IGUIApplicationArea.ValueImageList
        Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements IGUIApplicationArea.ShowInvisibleParameter
    End Class

    ''' <summary>
    ''' The device's name plate.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CIdentificationData
        Inherits CRemoteStub
        Implements IGUIIdentificationData

        Private m_Server As CDataServer

        Public Sub New(ByVal aServer As CDataServer)
            m_Server = aServer
        End Sub

        Public ReadOnly Property CompanyImagePath() As String Implements IGUIIdentificationData.CompanyImagePath
            Get
                Return Path.Combine(m_Server.Environment.ApplicationPath, "company.png")
            End Get
        End Property

        Public ReadOnly Property DeviceImagePath() As String Implements IGUIIdentificationData.DeviceImagePath
            Get
                Return Path.Combine(m_Server.Environment.ApplicationPath, "device.png")
            End Get
        End Property

        Public ReadOnly Property Line1Text() As String Implements IGUIIdentificationData.Line1Text
            Get
                Return m_Server.GetLanguageText("Group.Parameters")
            End Get
        End Property

        Public ReadOnly Property Line2Text() As String Implements IGUIIdentificationData.Line2Text
            Get
                Return m_Server.Parameter("Tag").Value
            End Get
        End Property

        Public ReadOnly Property Line3Text() As String Implements IGUIIdentificationData.Line3Text
            Get
                Return m_Server.Parameter("Serial").Value
            End Get
        End Property

        Public ReadOnly Property CompanyImageUrlPath() As String Implements IGUIIdentificationData.CompanyImageUrlPath
            Get
                Return New Uri(CompanyImagePath).AbsoluteUri
            End Get
        End Property

        Public ReadOnly Property DeviceImageUrlPath() As String Implements IGUIIdentificationData.DeviceImageUrlPath
            Get
                Return New Uri(DeviceImagePath).AbsoluteUri
            End Get
        End Property
    End Class

End Namespace
