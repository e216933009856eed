Imports MIDETRA.DTM.GUI.Interface

' The interfaces between a DTM's data server and its screens. The same interfaces are used
' directly in one AppDomain and through the presentation's proxies across AppDomains.
Namespace MIDETRA.DTM.GUI.Interface.Remoting

#Region "States"
    ''' <summary>
    ''' Connection state; the value is the state index of status bar panel 0.
    ''' </summary>
    Public Enum ConnectionStates
        ''' <summary>
        ''' Values run 0 to 7 in this order. Inserting a member would shift the state index of every
        ''' later state on panel 0.
        ''' </summary>
        None
        Connecting
        Validating
        ''' <summary>
        ''' Value 3, which SetGUIDoneWriteParameter puts on panel 0 when it gets an empty id.
        ''' </summary>
        Connected
        InvalidConnected
        Disconnecting
        Disconnected
        Disturbed
    End Enum

    ''' <summary>
    ''' NotInProgress is 0 and InProgress is 1; the value is written as the state of status bar
    ''' panel 1.
    ''' </summary>
    Public Enum CommunicationInProgressStates
        NotInProgress
        InProgress
    End Enum

    ''' <summary>
    ''' Data source state; the value is the state index of status bar panel 2.
    ''' </summary>
    Public Enum DataSourceStates
        None
        Initial
        InitialLocked
        DataSet
        DataSetLocked
        Device
        DeviceLocked
        ''' <summary>
        ''' These are plain sequential values, not bit flags. DataSet Or Device happens to give 7,
        ''' the same as DatasetDevice, but DataSetLocked Or Device gives 5 (Device), while
        ''' DatasetLockedDevice is 8. Combined states must be named members, not Or-ed.
        ''' </summary>
        DatasetDevice
        DatasetLockedDevice
        DatasetDeviceLocked
        DatasetLockedDeviceLocked
    End Enum

    ''' <summary>
    ''' Values 0 to 4 are written to status bar panel 3. The same call also refreshes panel 5 from
    ''' the root group's direct mode.
    ''' </summary>
    Public Enum InstanceDataSetStates
        None
        Initial
        AllDataLoaded
        ValidModified
        InitialInvalidModified
    End Enum
#End Region

#Region "Observer"
    ''' <summary>
    ''' A screen that the data server sends its events to.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIObserver

        ''' <summary>
        ''' Plain numbering from 0; the values are array indices. ObjValidateAll and
        ''' GuiManEventProgress are other names of Apply and SetGUIProcessProgress.
        ''' </summary>
        Enum GuiManEventType
            ''' <summary>
            ''' The members run from GuiInit at 0 to GuiManEventProgressText at 30, which is 31
            ''' distinct values. An array indexed by this enum therefore needs 31 entries, and
            ''' inserting a member shifts every later index.
            ''' </summary>
            GuiInit
            GuiExit
            GuiEnable
            GuiDisable
            GuiLock
            GuiUnLock
            FailedToLock
            enableHMI
            ''' <summary>
            ''' Apply is 8, so ObjValidateAll compares equal to it. Turning the value 8 back into a
            ''' name with the Enum methods may give either name.
            ''' </summary>
            Apply
            GuiCloseRequest
            ValidateHmi
            GuiIntervalCanceled
            DoneCyclicExchange
            DoneEnterExitSuppressAlarmMode
            DoneEnterExitServiceMode
            DoneReadNodeParameter
            DoneWriteNodeParameter
            DoWriteParameters
            DoneWriteParameter
            SetGUICommunicationInProgressState
            SetGUICommunicationState
            SetGUIConnectionState
            SetGUIDataSourceState
            SetGUIInstanceDataSetState
            SetGUIUserLevel
            ''' <summary>
            ''' SetGUIProcessProgress is 25, the same value as the GuiManEventProgress alias.
            ''' </summary>
            SetGUIProcessProgress
            GuiLanguageChanged
            UpdateGUI
            ControlUpdate
            GuiStatesUpdate
            GuiManEventProgressText
            ''' <summary>
            ''' The two aliases are given explicit values, so they add no indices and their position
            ''' in the list does not matter.
            ''' </summary>
            ObjValidateAll = Apply
            GuiManEventProgress = SetGUIProcessProgress
        End Enum

        ''' <summary>
        ''' IgnoreDataSourceState is 0 and FollowDataSourceState is 1. The value is passed when an
        ''' observer is registered or deregistered.
        ''' </summary>
        Enum eControlingContext
            IgnoreDataSourceState
            FollowDataSourceState
        End Enum

        ''' <summary>
        ''' The event parameter defaults to Nothing for events that carry no data.
        ''' </summary>
        Function GUIEvent(ByVal aEvent As GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
        ReadOnly Property InvokeId() As String
        Function Release() As Integer
    End Interface
#End Region

#Region "Data server"
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIDataServer
        ReadOnly Property IsRemote() As Boolean
        Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean
        ReadOnly Property RegisteredGuiCount() As Integer
        Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
        ''' <summary>
        ''' The screen reads its button captions through this with the keys GuiBtnOK, GuiBtnCancel
        ''' and GuiBtnApply.
        ''' </summary>
        Function GetLanguageText(ByVal astrKey As String) As String
        Function SetDataSetModified(ByVal astrFuncId As String) As Boolean
        Function GetTableEntries(ByVal astrTableName As String) As System.Collections.Hashtable
        Function GetMainTableEntries() As System.Collections.Hashtable
        Function GetHelpMenuEntries() As System.Collections.Hashtable
        Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean
        Function DoSaveRequest() As Boolean
        Function IsDeviceDataSource() As Boolean
        ''' <summary>
        ''' Read once by InitGUIControl and cached by the screen.
        ''' </summary>
        ReadOnly Property Mirror() As IGUIMirror
        ''' <summary>
        ''' Looked up with the screen's FunctionCall string. IsOnline on the result decides whether
        ''' the screen reads from the device and starts a cyclic refresh.
        ''' </summary>
        Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall
        ReadOnly Property Communicator() As IGUICommunicator
        ReadOnly Property DataState() As IGUIDataState
        ReadOnly Property ApplicationData() As IGUIApplicationArea
        ReadOnly Property IdentificationData() As IGUIIdentificationData
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIMirror
        ''' <summary>
        ''' Takes the gui id under which the request was started. The screen uses it with its cyclic
        ''' refresh id.
        ''' </summary>
        Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean
        ''' <summary>
        ''' The argument order is interval in milliseconds, gui id, group key, aspect and child
        ''' flag. The screen passes 1000, its "C" id, the root group key, an empty aspect and True.
        ''' </summary>
        Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Sub DoGlobalValidate()
        Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode
        Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode
        Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean
        ''' <summary>
        ''' The screen passes its "R" id, the root group key, an empty aspect and True, and records
        ''' the id before the call.
        ''' </summary>
        Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Sub RestoreRecorded(ByVal astrInvokeId As String)
        ''' <summary>
        ''' The screen passes the cached user level and the box text unchanged. Any conversion or
        ''' range check happens on the mirror's side.
        ''' </summary>
        Function SetParameterValue(ByVal aParameter As IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean
        ''' <summary>
        ''' The screen calls this with its own InvokeId on the first edit of an unmodified group.
        ''' StopRecording and RestoreRecorded take the same kind of invoke id.
        ''' </summary>
        Sub StartRecording(ByVal astrInvokeId As String)
        Sub StopRecording(ByVal astrInvokeId As String, ByVal abDelete As Boolean, ByVal abCyclicRefresh As Boolean)
        ''' <summary>
        ''' The screen uses this as its user level until SetGUIUserLevel replaces it.
        ''' </summary>
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property UserRole() As UserRoleStates
        ''' <summary>
        ''' The screen passes its "W" id, the root group key, an empty aspect and True.
        ''' </summary>
        Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean
        Function GetParameter(ByVal astrName As String) As IGUIParameter
        Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean
        Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIDataState
        ReadOnly Property DataSourceState() As DataSourceStates
        ReadOnly Property InstanceDataSetState() As InstanceDataSetStates
        ReadOnly Property IsForeignLocked() As Boolean
        Function LockData() As Boolean
        Function UnlockData() As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUICommunicator
        ReadOnly Property CommState(ByVal abAborted As Boolean) As ConnectionStates
        ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates
        ReadOnly Property IsFdtCommunication() As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIFunctionCall
        ''' <summary>
        ''' This is an Integer, whereas the screen's FunctionId given to GetRootGroupOfFunction is a
        ''' String.
        ''' </summary>
        ReadOnly Property FunctionId() As Integer
        ReadOnly Property IsOnline() As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIAppEnvironment
        ReadOnly Property ApplicationPath() As String
        Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        ''' <summary>
        ''' With only a text, the dialog shows an OK button and an exclamation icon, with the first
        ''' button as default and no help. The user's choice is returned as a DialogResult.
        ''' </summary>
        Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult
        Sub LogErrorMessage(ByVal aMsgText As String)
        ReadOnly Property PrivateDialogEnabled() As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIApplicationArea
        ReadOnly Property ParameterImageList() As System.Collections.Hashtable
        ReadOnly Property ValueImageList() As System.Collections.Hashtable
        ReadOnly Property ShowInvisibleParameter() As Boolean
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIIdentificationData
        ReadOnly Property CompanyImagePath() As String
        ReadOnly Property DeviceImagePath() As String
        ReadOnly Property Line1Text() As String
        ReadOnly Property Line2Text() As String
        ReadOnly Property Line3Text() As String
        ReadOnly Property CompanyImageUrlPath() As String
        ReadOnly Property DeviceImageUrlPath() As String
    End Interface
#End Region

#Region "Parameter tree"
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUINavigationNode
        Property CommRequestedByGuiId() As String
        ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode
        ReadOnly Property ChildNodeCount() As Integer
        Function DoPostEdit() As Boolean
        Function DoPreEdit() As Boolean
        Function GetExternalControl() As IGUIExternalControl
        ReadOnly Property NodeItemsCount() As Integer
        ''' <summary>
        ''' The list is untyped. The screen casts each element to IGUINodeItem in its For Each, so
        ''' an element of any other type throws at run time.
        ''' </summary>
        Function GetNodeItems() As System.Collections.ArrayList
        Function GetParameterPersistentValue(ByVal aParameterName As String) As String
        ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean
        ''' <summary>
        ''' When True, the screen shows the group's external control and builds no parameter rows.
        ''' </summary>
        ReadOnly Property IsControl() As Boolean
        ''' <summary>
        ''' The screen shows this on status bar panel 5 as 1 or 0.
        ''' </summary>
        ReadOnly Property IsDirectMode() As Boolean
        Function IsExpanded(ByVal aUserLevel As Integer) As Boolean
        Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean
        Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        Function IsVisible(ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean
        ''' <summary>
        ''' Used as the group id in the screen's read, write and cyclic refresh requests.
        ''' </summary>
        ReadOnly Property Key() As String
        Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String)
        ''' <summary>
        ''' Returned by the screen's GetGUIDataSetState as the state of the whole data set.
        ''' </summary>
        ReadOnly Property State() As ParameterState
        ReadOnly Property Text() As String
        ReadOnly Property ToolTipText(ByVal aParameterName As String) As String
        Function UpdateNodeState() As ParameterState
        ReadOnly Property Environment() As IGUIAppEnvironment
        ''' <summary>
        ''' While this is False, the screen's next committed edit starts recording.
        ''' </summary>
        Function IsModified() As Boolean
        ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean
    End Interface

    ''' <summary>
    ''' One entry of a node's item list: a parameter or a separator.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUINodeItem
        ''' <summary>
        ''' Read by the screen only when IsParameter is True.
        ''' </summary>
        ReadOnly Property GetParameter() As IGUIParameter
        ReadOnly Property GetSeparator() As IGUISeparator
        ''' <summary>
        ''' False makes the screen's box read-only for the given user level.
        ''' </summary>
        Function IsEditable(ByVal anUserLevel As Integer) As Boolean
        Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        ''' <summary>
        ''' The screen builds a value row when this is True and a separator row when IsSeparator is
        ''' True. An item with neither flag still takes an empty row.
        ''' </summary>
        ReadOnly Property IsParameter() As Boolean
        ReadOnly Property IsSeparator() As Boolean
        Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
        Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        ReadOnly Property Name() As String
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUISeparator
        ReadOnly Property Help() As String
        ''' <summary>
        ''' Shown as the separator row's text in the bold title font, across all three columns.
        ''' </summary>
        ReadOnly Property Label() As String
        ReadOnly Property Name() As String
        ReadOnly Property ToolTipText() As String
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIParameter
        ReadOnly Property DefaultValue() As String
        Function DoPostEdit() As Boolean
        Function DoPreEdit() As Boolean
        Function GetExternalControl() As IGUIExternalControl
        ReadOnly Property Help() As String
        ReadOnly Property IsAction() As Boolean
        ReadOnly Property IsCommandError() As Boolean
        ReadOnly Property IsCommunicationError() As Boolean
        ReadOnly Property IsDeviceError() As Boolean
        ReadOnly Property IsExecutable() As Boolean
        ReadOnly Property IsInvalidModified() As Boolean
        ReadOnly Property IsNumeric() As Boolean
        Function IsOutOfRange() As Boolean
        ''' <summary>
        ''' Unlike the overload without arguments, this checks a candidate value instead of the
        ''' current one.
        ''' </summary>
        Function IsOutOfRange(ByVal aValue As String) As Boolean
        ReadOnly Property IsReadable() As Boolean
        ReadOnly Property IsWriteable() As Boolean
        ''' <summary>
        ''' The screen shows Label, the box with Value, and Unit in columns 0, 1 and 2.
        ''' </summary>
        ReadOnly Property Label() As String
        ''' <summary>
        ''' Becomes the Name of the screen's value box.
        ''' </summary>
        ReadOnly Property Name() As String
        ReadOnly Property ParameterIconIndex() As Integer
        ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property RangeCount() As Integer
        ReadOnly Property RangeMaxValueAbsolute() As String
        ReadOnly Property RangeMaxValues() As String()
        ReadOnly Property RangeMinValueAbsolute() As String
        ReadOnly Property RangeMinValues() As String()
        ReadOnly Property ShortName() As String
        ReadOnly Property Source() As ParameterSource
        ''' <summary>
        ''' The screen tests the Invalid bit of this value to colour the box.
        ''' </summary>
        ReadOnly Property State() As ParameterState
        ReadOnly Property StateErrorText() As String
        ReadOnly Property Style() As ParameterStyle
        ReadOnly Property TextLength() As Integer
        ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property Unit() As String
        ''' <summary>
        ''' Copied into the box at each refresh unless the user has typed into it.
        ''' </summary>
        ReadOnly Property Value() As String
        ReadOnly Property ValueIconIndex() As Integer
        ReadOnly Property ValueList() As String
        ReadOnly Property IsUpperCase() As Boolean
        Property ProtectedByEdit() As Boolean
    End Interface

    ''' <summary>
    ''' A node or parameter that is shown by a control of its own.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIExternalControl
    End Interface
#End Region

End Namespace
