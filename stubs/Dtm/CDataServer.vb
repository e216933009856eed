' Stand-in for the DTM's data server and its device: a simulated device with a small parameter
' set, served to the presentation directly or, from another AppDomain, through its proxies.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.DeviceDTM.Business

    ''' <summary>
    ''' The data server: functions, parameter groups, texts, the data lock and the screens that
    ''' observe it, and the simulated device that reads and writes the parameters.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDataServer
        Inherits CRemoteStub
        Implements IGUIDataServer

        Private m_Observers As New List(Of KeyValuePair(Of IGUIObserver.eControlingContext, IGUIObserver))
        Private m_Texts As New Dictionary(Of Integer, Dictionary(Of String, String))
        Private m_Functions As New Dictionary(Of String, CFunctionCall)
        Private m_Groups As New Dictionary(Of String, CNavigationNode)
        Private m_Parameters As New Dictionary(Of String, CParameter)
        Private m_DeviceValues As New Dictionary(Of String, String)
        Private m_Refreshes As New Dictionary(Of String, Timer)
        Private m_LockHolder As CDataState
        Private m_Cycle As Integer

        Public Sub New()
            Mirror = New CMirror(Me)
            Environment = New CEnvironment(Me)
            Communicator = New CCommunicator(Me)
            ApplicationData = New CApplicationArea
            IdentificationData = New CIdentificationData(Me)
            LoadTexts(Path.Combine(Path.GetDirectoryName(GetType(CDataServer).Assembly.Location), "DeviceDtm.texts"))

            AddParameter(New CParameter(Me, "Tag", "Par.Tag", "", True, False, "", ""), "TT-101")
            AddParameter(New CParameter(Me, "Upper", "Par.Upper", "bar", True, True, "0", "100"), "50.0")
            AddParameter(New CParameter(Me, "Serial", "Par.Serial", "", False, False, "", ""), "4711")
            AddParameter(New CParameter(Me, "PV", "Par.PV", "bar", False, True, "0", "100"), "20.0")
            AddParameter(New CParameter(Me, "Damping", "Par.Damping", "s", True, True, "0", "60"), "1.0")
            AddGroup("Parameters", "Group.Parameters", Nothing, m_Parameters("Tag"), New CSeparator(Me, "Range", "Sep.Range"), m_Parameters("Upper"), m_Parameters("Serial"))
            AddGroup("Process", "Group.Process", Nothing, m_Parameters("PV"), m_Parameters("Damping"))
            AddGroup("Display", "Group.Display", New CExternalControlStub(Me))
            m_Functions.Add("Offline Parameter", New CFunctionCall(1, False, m_Groups("Parameters")))
            m_Functions.Add("Online Parameter", New CFunctionCall(2, True, m_Groups("Process")))
            m_Functions.Add("Measured Value", New CFunctionCall(3, True, m_Groups("Display")))
        End Sub

#Region "Simulation"
        Public Property Frame() As IFrameApplication
        Public Property Language() As Integer = 1033
        Public Property ConnectionState() As ConnectionStates = ConnectionStates.Connected
        Public Property FdtCommunication() As Boolean = True
        Public Property ForeignLocked() As Boolean
        ''' <summary>
        ''' How long the device takes to answer a read or write, in milliseconds.
        ''' </summary>
        Public Property ResponseTime() As Integer = 200
        Public Property DataSource() As DataSourceStates = DataSourceStates.DataSet
        Public Property InitialInvalid() As Boolean
        Public Property CommunicationInProgress() As Boolean
        Public ReadOnly Property Communication() As New CCommunication(Me)
        Public ReadOnly Property Groups() As Dictionary(Of String, CNavigationNode)
            Get
                Return m_Groups
            End Get
        End Property

        ''' <summary>
        ''' A value as the device holds it.
        ''' </summary>
        Public Property DeviceValue(ByVal astrName As String) As String
            Get
                SyncLock m_DeviceValues
                    Return m_DeviceValues(astrName)
                End SyncLock
            End Get
            Set(ByVal value As String)
                SyncLock m_DeviceValues
                    m_DeviceValues(astrName) = value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Sends an event to every screen once.
        ''' </summary>
        Public Sub SendEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing)
            Dim lSent As New List(Of String)
            Dim lObservers As KeyValuePair(Of IGUIObserver.eControlingContext, IGUIObserver)()
            SyncLock m_Observers
                lObservers = m_Observers.ToArray()
            End SyncLock
            For Each lEntry As KeyValuePair(Of IGUIObserver.eControlingContext, IGUIObserver) In lObservers
                Try
                    Dim lInvokeId As String = lEntry.Value.InvokeId
                    If lSent.Contains(lInvokeId) Then Continue For
                    lSent.Add(lInvokeId)
                    lEntry.Value.GUIEvent(aEvent, aEventParameter)
                Catch ex As Exception
                    Trace.WriteLine("CDataServer.SendEvent " + aEvent.ToString() + ": " + ex.Message)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Switches the texts and tells the screens.
        ''' </summary>
        Public Sub ChangeLanguage(ByVal aLanguageId As Integer)
            Language = aLanguageId
            SendEvent(IGUIObserver.GuiManEventType.GuiLanguageChanged, aLanguageId)
        End Sub

        ''' <summary>
        ''' A change of the DTM's own: the value is set without validation.
        ''' </summary>
        Public Sub SetValue(ByVal astrName As String, ByVal astrValue As String)
            m_Parameters(astrName).Value = astrValue
            SendEvent(IGUIObserver.GuiManEventType.ControlUpdate)
        End Sub

        ''' <summary>
        ''' One refresh cycle: the device measures, the values of the refresh's group that are not
        ''' written by the user are read, the communication reports the measured value and the
        ''' screens are told that the interval ended.
        ''' </summary>
        Public Sub RefreshCycle(ByVal astrGuiId As String, ByVal astrGroupId As String)
            m_Cycle += 1
            DeviceValue("PV") = (20 + (m_Cycle Mod 10) * 0.5).ToString("0.0", CultureInfo.InvariantCulture)
            For Each lParameter As CParameter In m_Groups(astrGroupId).Parameters
                If Not lParameter.IsWriteable Then lParameter.Value = DeviceValue(lParameter.Name)
            Next
            Communication.RaiseRead("PV", DeviceValue("PV"))
            SendEvent(IGUIObserver.GuiManEventType.GuiIntervalCanceled, New Object() {astrGuiId, True, True})
        End Sub
#End Region

#Region "Model"
        Private Sub LoadTexts(ByVal astrFile As String)
            Dim lTexts As Dictionary(Of String, String) = Nothing
            For Each lLine As String In File.ReadAllLines(astrFile)
                If lLine.StartsWith("[") Then
                    lTexts = New Dictionary(Of String, String)
                    m_Texts(CInt(lLine.Trim("["c, "]"c))) = lTexts
                ElseIf lLine.Contains("=") AndAlso Not lLine.StartsWith("#") AndAlso lTexts IsNot Nothing Then
                    lTexts(lLine.Substring(0, lLine.IndexOf("="c))) = lLine.Substring(lLine.IndexOf("="c) + 1)
                End If
            Next
        End Sub

        Private Sub AddParameter(ByVal aParameter As CParameter, ByVal astrValue As String)
            m_Parameters.Add(aParameter.Name, aParameter)
            m_DeviceValues(aParameter.Name) = astrValue
            aParameter.Value = astrValue
            aParameter.Persist()
        End Sub

        Private Sub AddGroup(ByVal astrKey As String, ByVal astrTextKey As String, ByVal aExternalControl As CExternalControlStub, ByVal ParamArray aItems() As Object)
            Dim lItems As New List(Of CNodeItem)
            For Each lItem As Object In aItems
                lItems.Add(New CNodeItem(Me, lItem))
            Next
            m_Groups.Add(astrKey, New CNavigationNode(Me, astrKey, astrTextKey, aExternalControl, lItems))
        End Sub

        Public Function Parameter(ByVal astrName As String) As CParameter
            If astrName Is Nothing OrElse Not m_Parameters.ContainsKey(astrName) Then Return Nothing
            Return m_Parameters(astrName)
        End Function

        Public Function Group(ByVal astrKey As String) As CNavigationNode
            If astrKey Is Nothing OrElse Not m_Groups.ContainsKey(astrKey) Then Return Nothing
            Return m_Groups(astrKey)
        End Function

        Public Function FunctionCallById(ByVal astrFuncId As String) As CFunctionCall
            For Each lCall As CFunctionCall In m_Functions.Values
                If lCall.FunctionId.ToString() = astrFuncId Then Return lCall
            Next
            Return Nothing
        End Function

        Public ReadOnly Property Lock() As CDataState
            Get
                Return m_LockHolder
            End Get
        End Property

        Friend Function LockData(ByVal aState As CDataState) As Boolean
            SyncLock Me
                If m_LockHolder IsNot Nothing AndAlso m_LockHolder IsNot aState Then Return False
                m_LockHolder = aState
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' The screens that failed to lock are told when the holder releases the lock.
        ''' </summary>
        Friend Function UnlockData(ByVal aState As CDataState) As Boolean
            SyncLock Me
                If m_LockHolder IsNot aState Then Return False
                m_LockHolder = Nothing
            End SyncLock
            SendEvent(IGUIObserver.GuiManEventType.FailedToLock)
            Return True
        End Function

        ''' <summary>
        ''' Valid or initially invalid when a recording holds changes, else loaded.
        ''' </summary>
        Public ReadOnly Property InstanceDataSetState() As InstanceDataSetStates
            Get
                If Not CType(Mirror, CMirror).HasChanges Then Return InstanceDataSetStates.AllDataLoaded
                If InitialInvalid Then Return InstanceDataSetStates.InitialInvalidModified
                Return InstanceDataSetStates.ValidModified
            End Get
        End Property

        ''' <summary>
        ''' Runs a device request after the device's response time on a worker thread.
        ''' </summary>
        Private Sub DeviceRequest(ByVal astrGuiId As String, ByVal aRequest As Action)
            CommunicationInProgress = True
            ThreadPool.QueueUserWorkItem( _
                Sub(lState As Object)
                    Thread.Sleep(ResponseTime)
                    SendEvent(IGUIObserver.GuiManEventType.SetGUIProcessProgress, New Object() {astrGuiId, CShort(50), False})
                    aRequest()
                    CommunicationInProgress = False
                    SendEvent(IGUIObserver.GuiManEventType.GuiStatesUpdate)
                    SendEvent(IGUIObserver.GuiManEventType.SetGUIProcessProgress, New Object() {astrGuiId, CShort(100), False})
                End Sub)
        End Sub

        ''' <summary>
        ''' Reads the group's values from the device; the data then come from the device.
        ''' </summary>
        Friend Sub ReadGroup(ByVal astrGuiId As String, ByVal astrGroupId As String)
            DeviceRequest(astrGuiId, _
                Sub()
                    InitialInvalid = False
                    For Each lParameter As CParameter In m_Groups(astrGroupId).Parameters
                        lParameter.Value = DeviceValue(lParameter.Name)
                        If lParameter.IsOutOfRange() Then InitialInvalid = True
                    Next
                    DataSource = DataSourceStates.Device
                    SendEvent(IGUIObserver.GuiManEventType.DoneReadNodeParameter, New Object() {astrGuiId, True})
                End Sub)
        End Sub

        Friend Sub WriteGroup(ByVal astrGuiId As String, ByVal astrGroupId As String)
            DeviceRequest(astrGuiId, _
                Sub()
                    For Each lParameter As CParameter In m_Groups(astrGroupId).Parameters
                        If lParameter.IsWriteable Then DeviceValue(lParameter.Name) = lParameter.Value
                    Next
                    SendEvent(IGUIObserver.GuiManEventType.DoneWriteNodeParameter, New Object() {astrGuiId, True})
                    SendEvent(IGUIObserver.GuiManEventType.DoneWriteParameter, New Object() {astrGuiId, True})
                End Sub)
        End Sub

        Friend Sub StartRefresh(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String)
            StopRefresh(astrGuiId)
            SyncLock m_Refreshes
                m_Refreshes(astrGuiId) = New Timer(Sub(lState As Object) RefreshCycle(astrGuiId, astrGroupId), Nothing, anMilliseconds, anMilliseconds)
            End SyncLock
        End Sub

        Friend Function StopRefresh(ByVal astrGuiId As String) As Boolean
            SyncLock m_Refreshes
                If Not m_Refreshes.ContainsKey(astrGuiId) Then Return False
                m_Refreshes(astrGuiId).Dispose()
                m_Refreshes.Remove(astrGuiId)
            End SyncLock
            Return True
        End Function
#End Region

#Region "IGUIDataServer"
        Public ReadOnly Property IsRemote() As Boolean Implements IGUIDataServer.IsRemote
            Get
                Return False
            End Get
        End Property

        Public Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.CloseActiveXControlRequest
            If Frame Is Nothing Then Return False
            Return Frame.CloseActiveXControl(astrInvokeId)
        End Function

        Public ReadOnly Property RegisteredGuiCount() As Integer Implements IGUIDataServer.RegisteredGuiCount
            Get
                SyncLock m_Observers
                    Return m_Observers.Count
                End SyncLock
            End Get
        End Property

        Public Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.RegisterGuiObserver
            SyncLock m_Observers
                m_Observers.Add(New KeyValuePair(Of IGUIObserver.eControlingContext, IGUIObserver)(anContext, aGuiObserver))
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Observers are matched by their invoke id, since a proxy hands over a new wrapper each time.
        ''' </summary>
        Public Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.DeregisterGuiObserver
            Dim lInvokeId As String = aGuiObserver.InvokeId
            SyncLock m_Observers
                Return m_Observers.RemoveAll(Function(lEntry) lEntry.Key = anContext AndAlso lEntry.Value.InvokeId = lInvokeId) > 0
            End SyncLock
        End Function

        Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements IGUIDataServer.GetDictionaryTexts
            Return Array.ConvertAll(astrKeys, Function(lKey) GetLanguageText(astrDictionary + "." + lKey))
        End Function

        ''' <summary>
        ''' The text in the current language; a key without text is returned as it is.
        ''' </summary>
        Public Function GetLanguageText(ByVal astrKey As String) As String Implements IGUIDataServer.GetLanguageText
            Dim lText As String = Nothing
            If m_Texts.ContainsKey(Language) AndAlso m_Texts(Language).TryGetValue(astrKey, lText) Then Return lText
            Return astrKey
        End Function

        Public Function SetDataSetModified(ByVal astrFuncId As String) As Boolean Implements IGUIDataServer.SetDataSetModified
            Return FunctionCallById(astrFuncId) IsNot Nothing
        End Function

        ''' <summary>
        ''' The texts whose keys begin with the table name and a dot.
        ''' </summary>
        Public Function GetTableEntries(ByVal astrTableName As String) As Hashtable Implements IGUIDataServer.GetTableEntries
            Dim lTable As New Hashtable
            For Each lText As KeyValuePair(Of String, String) In m_Texts(Language)
                If lText.Key.StartsWith(astrTableName + ".") Then lTable(lText.Key.Substring(astrTableName.Length + 1)) = lText.Value
            Next
            Return lTable
        End Function

        ''' <summary>
        ''' The function calls with their function ids.
        ''' </summary>
        Public Function GetMainTableEntries() As Hashtable Implements IGUIDataServer.GetMainTableEntries
            Dim lTable As New Hashtable
            For Each lCall As KeyValuePair(Of String, CFunctionCall) In m_Functions
                lTable(lCall.Key) = lCall.Value.FunctionId
            Next
            Return lTable
        End Function

        Public Function GetHelpMenuEntries() As Hashtable Implements IGUIDataServer.GetHelpMenuEntries
            Return GetTableEntries("Help")
        End Function

        ''' <summary>
        ''' Ends what the screen started; the communication closes with the last screen.
        ''' </summary>
        Public Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.OnTerminateGUI
            Dim lRefreshes As List(Of String)
            SyncLock m_Refreshes
                lRefreshes = New List(Of String)(m_Refreshes.Keys)
            End SyncLock
            For Each lGuiId As String In lRefreshes
                If lGuiId.StartsWith(astrInvokeId) Then StopRefresh(lGuiId)
            Next
            Mirror.StopRecording(astrInvokeId, True, False)
            If RegisteredGuiCount = 0 Then Communication.Close()
            Return True
        End Function

        ''' <summary>
        ''' Saves the values as the persistent values of the data set.
        ''' </summary>
        Public Function DoSaveRequest() As Boolean Implements IGUIDataServer.DoSaveRequest
            For Each lParameter As CParameter In m_Parameters.Values
                lParameter.Persist()
            Next
            Return True
        End Function

        Public Function IsDeviceDataSource() As Boolean Implements IGUIDataServer.IsDeviceDataSource
            Return DataSource = DataSourceStates.Device
        End Function

        Public ReadOnly Property Mirror() As IGUIMirror Implements IGUIDataServer.Mirror

        Public Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall Implements IGUIDataServer.GetFunctionCall
            If astrFunctionCall Is Nothing OrElse Not m_Functions.ContainsKey(astrFunctionCall) Then Return Nothing
            Return m_Functions(astrFunctionCall)
        End Function

        Public ReadOnly Property Communicator() As IGUICommunicator Implements IGUIDataServer.Communicator

        ''' <summary>
        ''' Each screen gets a data state of its own, which holds the lock for it.
        ''' </summary>
        Public ReadOnly Property DataState() As IGUIDataState Implements IGUIDataServer.DataState
            Get
                Return New CDataState(Me)
            End Get
        End Property

        Public ReadOnly Property ApplicationData() As IGUIApplicationArea Implements IGUIDataServer.ApplicationData
        Public ReadOnly Property IdentificationData() As IGUIIdentificationData Implements IGUIDataServer.IdentificationData
        Public ReadOnly Property Environment() As CEnvironment
#End Region

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IGUIMirror) Then Return CType(Mirror, CRemoteStub)
            If aType Is GetType(IGUIFunctionCall) Then Return CType(GetFunctionCall(aArgs(0)), CRemoteStub)
            If aType Is GetType(IGUICommunicator) Then Return CType(Communicator, CRemoteStub)
            If aType Is GetType(IGUIDataState) Then Return CType(DataState, CRemoteStub)
            If aType Is GetType(IGUIApplicationArea) Then Return CType(ApplicationData, CRemoteStub)
            If aType Is GetType(IGUIIdentificationData) Then Return CType(IdentificationData, CRemoteStub)
            Return Nothing
        End Function
    End Class

End Namespace
