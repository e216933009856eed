Imports System.Runtime.Remoting.Messaging

Namespace Remoting
    ''' <summary>
    ''' Stellvertreter für IGUIDataServer 
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteDataServer
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer

        ''' <summary>
        ''' This is the root proxy of the remote GUI interfaces. It is built without a creator and
        ''' hands Me as creator to every child proxy below. Set only by Attach.
        ''' </summary>
        Private m_DataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer = Nothing

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds a new mirror proxy on every call. Returns Nothing when CreateRemote fails, and
        ''' the Mirror property passes that Nothing on.
        ''' </summary>
        Private Function CreateMirror() As CRemoteMirror
            Dim lRemoteMirror As New CRemoteMirror(Me)
            If (lRemoteMirror.CreateRemote = True) Then
                Return lRemoteMirror
            Else
                Return Nothing
            End If
        End Function

        Private Function CreateFunctionCall(ByVal astrFunctionCall As String) As CRemoteFunctionCall
            Dim lRemoteFunctionCall As New CRemoteFunctionCall(Me)
            ' The function-call string goes to CreateRemote, so each id gets its own remote
            ' object. A failed creation yields Nothing, not an exception.
            If (lRemoteFunctionCall.CreateRemote(astrFunctionCall) = True) Then
                Return lRemoteFunctionCall
            Else
                Return Nothing
            End If
        End Function

        Private Function CreateCommunicator() As CRemoteCommunicator
            Dim lRemoteCommunicator As New CRemoteCommunicator(Me)
            If (lRemoteCommunicator.CreateRemote = True) Then
                Return lRemoteCommunicator
            Else
                Return Nothing
            End If
        End Function

        Private Function CreateDataState() As CRemoteDataState
            Dim lRemoteDataState As New CRemoteDataState(Me)
            If (lRemoteDataState.CreateRemote = True) Then
                Return lRemoteDataState
            Else
                Return Nothing
            End If
        End Function

        Private Function CreateApplicationArea() As CRemoteApplicationArea
            Dim lRemoteApplicationArea As New CRemoteApplicationArea(Me)
            If (lRemoteApplicationArea.CreateRemote = True) Then
                Return lRemoteApplicationArea
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same pattern as the other factories: a fresh proxy per call, and Nothing on failure.
        ''' </summary>
        Private Function CreateIdentificationData() As CRemoteIdentificationData
            Dim lRemoteIdentificationData As New CRemoteIdentificationData(Me)
            If (lRemoteIdentificationData.CreateRemote = True) Then
                Return lRemoteIdentificationData
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            ' Only an IGUIDataServer stub is accepted. Otherwise Attach returns False before the
            ' field or the base are touched.
            If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer Then Return False
            m_DataServer = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_DataServer
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer)
            End Get
        End Property

        Public ReadOnly Property IsRemote() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IsRemote
            Get
                Return True
            End Get
        End Property


        Public Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.CloseActiveXControlRequest
            ' The delegate is a per-instance Static bound to m_DataServer on the first call. It
            ' needs Attach to have run first and keeps the first stub even if Attach runs again.
            ' The same holds for every Static delegate below.
            Static delCloseActiveX As FuncStringRetBooleanDelegate = AddressOf m_DataServer.CloseActiveXControlRequest
            ' The invoke id is passed in an Object array in parameter order. The third argument,
            ' False, matches the Boolean result.
            Return CBool(AsyncCompletedInvoke(delCloseActiveX, New Object() {astrInvokeId}, False))
        End Function

        ''' <summary>
        ''' liefert die Anzahl der GUI's die als Observer am Data-Server angemeldet sind
        ''' </summary>
        ''' <remarks>
        ''' liefert die Anzahl der GUI's die als Observer am Data-Server angemeldet sind
        ''' </remarks>
        Public ReadOnly Property RegisteredGuiCount() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.RegisteredGuiCount
            Get
                ' A synchronous read from the stub, not routed through AsyncCompletedInvoke.
                Return m_DataServer.RegisteredGuiCount
            End Get
        End Property

        ''' <summary>
        ''' Meldet ein Gui am DataServer als Observer an
        ''' </summary>
        ''' <param name="anContext">Kontext unter dem das GUI läuft</param>
        ''' <param name="aGuiObserver">das Schnittstellen-Objekt des GUIs</param>
        '''<remarks>
        ''' Meldet ein Gui am DataServer als Observer an. 
        ''' Als Kontext wird der Typ des GUIs übergeben: 
        ''' DTM, ApplicationLevel oder der Treiber-GUID 
        ''' (hier: DeviceDTM-Presentation-GUID).
        ''' </remarks>
        Public Function RegisterGuiObserver(ByVal anContext As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver. _
                eControlingContext, ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver) As Boolean _
                Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.RegisterGuiObserver
            Static delRegisterGuiObserver As New RegisterDeregisterGuiObserverDelegate(AddressOf m_DataServer.RegisterGuiObserver)
            ' The observer is wrapped in a new CRemoteObserver before it is sent, so the server
            ' receives the wrapper, not aGuiObserver itself.
            Return CBool(AsyncCompletedInvoke(delRegisterGuiObserver, New Object() {anContext, New CRemoteObserver(aGuiObserver)}, False))
        End Function

        ''' <summary>
        ''' Meldet ein Gui als Observer ab
        ''' </summary>
        ''' <param name="anContext">Kontext unter dem das GUI läuft</param>
        ''' <param name="aGuiObserver">das Schnittstellen-Objekt des GUIs</param>
        '''<remarks>
        ''' Meldet ein Gui als Observer ab.
        ''' </remarks>
        Public Function DeregisterGuiObserver(ByVal anContext As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver. _
                eControlingContext, ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver) As Boolean _
                Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DeregisterGuiObserver
            Static delDeregisterGuiObserver As New RegisterDeregisterGuiObserverDelegate(AddressOf m_DataServer.DeregisterGuiObserver)
            ' A fresh CRemoteObserver is built here as well, so the server receives a different
            ' wrapper object than at registration. Matching there cannot rely on the wrapper being
            ' the same object.
            Return CBool(AsyncCompletedInvoke(delDeregisterGuiObserver, New Object() {anContext, New CRemoteObserver(aGuiObserver)}, False))
        End Function

        ''' <summary>
        ''' vraagt Texte aus einem Dictionary ab
        ''' </summary>
        ''' <param name="astrDictionary">Name des Dictionarys</param>
        ''' <param name="astrKeys">die Schlüssel</param>
        ''' <remarks>
        ''' vraagt Texte aus einem Dictionary ab
        ''' </remarks>
        Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetDictionaryTexts
            Static delGetDictionaryTexts As New GetDictionaryTextsDelegate(AddressOf m_DataServer.GetDictionaryTexts)
            ' All keys travel as one array in a single call. The third argument, an empty String
            ' array, has the same type as the cast result.
            Return CType(AsyncCompletedInvoke(delGetDictionaryTexts, New Object() {astrDictionary, astrKeys}, New String() {}), String())
        End Function

        ''' <summary>
        ''' holt einen Language-Text
        ''' </summary>
        ''' <param name="astrKey">der Key für den Language-Text</param>
        ''' <remarks>
        ''' holt einen Language-Text
        ''' </remarks>
        Public Function GetLanguageText(ByVal astrKey As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetLanguageText
            Static delGetLanguageText As FuncStringRetStringDelegate = AddressOf m_DataServer.GetLanguageText
            ' String.Empty as third argument keeps the value handed to CStr of the method's String
            ' type.
            Return CStr(AsyncCompletedInvoke(delGetLanguageText, New Object() {astrKey}, String.Empty))
        End Function

        ''' <summary>
        ''' Setzt ein Flag am Data-Server und am Data-Gateway,
        ''' dass die Daten in der Datenbank modifiziert wurden.
        ''' </summary>
        ''' <param name="astrFuncId">FunctionId</param>
        ''' <remarks>
        ''' Setzt ein Flag am Data-Server und am Data-Gateway,
        ''' dass die Daten in der Datenbank modifiziert wurden.
        ''' </remarks>
        Public Function SetDataSetModified(ByVal astrFuncId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.SetDataSetModified
            Static delSetDataSetModified As FuncStringRetBooleanDelegate = AddressOf m_DataServer.SetDataSetModified
            Return CBool(AsyncCompletedInvoke(delSetDataSetModified, New Object() {astrFuncId}, False))
        End Function

        ''' <summary>
        ''' liefert eine einzelne Tabelle
        ''' </summary>
        ''' <param name="astrTableName">der name der Tabelle</param>
        ''' <remarks>
        ''' liefert eine einzelne Tabelle
        ''' </remarks>
        Public Function GetTableEntries(ByVal astrTableName As String) As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetTableEntries
            Static delGetTableEntries As FuncStringRetHashTableDelegate = AddressOf m_DataServer.GetTableEntries
            ' A new empty Hashtable is built for the third argument on every call, whether or not
            ' the server answers.
            Return CType(AsyncCompletedInvoke(delGetTableEntries, New Object() {astrTableName}, New System.Collections.Hashtable), System.Collections.Hashtable)
        End Function

        ''' <summary>
        ''' holt die Einträge des MainMenüs
        ''' </summary>
        ''' <remarks>
        ''' holt die Einträge des MainMenüs
        ''' </remarks>
        Public Function GetMainTableEntries() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetMainTableEntries
            Static delGetMainTableEntries As FuncRetHashTableDelegate = AddressOf m_DataServer.GetMainTableEntries
            ' GetMainTableEntries takes no parameters, so an empty argument array is passed.
            Return CType(AsyncCompletedInvoke(delGetMainTableEntries, New Object() {}, New System.Collections.Hashtable), System.Collections.Hashtable)
        End Function

        ''' <summary>
        ''' holt die Einträge des Help-Menüs
        ''' </summary>
        ''' <remarks>
        ''' holt die Einträge des Help-Menüs
        ''' </remarks>
        Public Function GetHelpMenuEntries() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetHelpMenuEntries
            Static delGetHelpMenuEntries As FuncRetHashTableDelegate = AddressOf m_DataServer.GetHelpMenuEntries
            Return CType(AsyncCompletedInvoke(delGetHelpMenuEntries, New Object() {}, New System.Collections.Hashtable), System.Collections.Hashtable)
        End Function

        ''' <summary>
        ''' Terminiere die GUI.
        ''' </summary>
        ''' <param name="abIsDeviceDataSource">Die CommunicationsDataSource</param>
        ''' <param name="astrInvokeId">die InvokeId des Requests</param>
        ''' <remarks>
        ''' Terminiere die GUI.
        ''' </remarks>
        Public Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.OnTerminateGUI
            Static delOnTerminateGUI As FuncBooleanStringRetBooleanDelegate = AddressOf m_DataServer.OnTerminateGUI
            ' Arguments must stay in the order of the OnTerminateGUI signature: the Boolean
            ' data-source flag first, then the invoke id.
            Return CBool(AsyncCompletedInvoke(delOnTerminateGUI, New Object() {abIsDeviceDataSource, astrInvokeId}, False))
        End Function

        ''' <summary>
        ''' erfragt, ob gespeichert werden soll
        ''' </summary>
        ''' <remarks>
        ''' erfragt, ob gespeichert werden soll
        ''' </remarks>
        Public Function DoSaveRequest() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DoSaveRequest
            Static delDoSaveRequest As FuncRetBooleanDelegate = AddressOf m_DataServer.DoSaveRequest
            Return CBool(AsyncCompletedInvoke(delDoSaveRequest, New Object() {}, False))
        End Function

        ''' <summary>
        ''' liefert, ob Device-Datasource vorliegt
        ''' </summary>
        ''' <remarks>
        ''' liefert, ob Device-Datasource vorliegt
        ''' </remarks>
        Public Function IsDeviceDataSource() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IsDeviceDataSource
            Static delIsDeviceDataSource As FuncRetBooleanDelegate = AddressOf m_DataServer.IsDeviceDataSource
            Return CBool(AsyncCompletedInvoke(delIsDeviceDataSource, New Object() {}, False))
        End Function

        ''' <summary>
        ''' liefert ein Mirror
        ''' </summary>
        ''' <remarks>
        ''' liefert ein Mirror
        ''' </remarks>
        Public ReadOnly Property Mirror() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.Mirror
            Get
                ' Each read builds a new remote mirror and may return Nothing. Keep the result
                ' instead of reading the property repeatedly.
                Return CreateMirror()
            End Get
        End Property

        ''' <summary>
        ''' Liefert das FunctionCall mit FuncId
        ''' </summary>
        Public Function GetFunctionCall(ByVal astrFunctionCall As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetFunctionCall
            ' A new function-call proxy per call. The result is Nothing when no remote object
            ' could be created for the given string.
            Return CreateFunctionCall(astrFunctionCall)
        End Function

        ''' <summary>
        ''' liefert den Communicator
        ''' </summary>
        ''' <remarks>
        ''' liefert den Communicator
        ''' </remarks>
        Public ReadOnly Property Communicator() As MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.Communicator
            Get
                ' A new CRemoteCommunicator on every read, or Nothing if its remote object could
                ' not be created.
                Return CreateCommunicator()
            End Get
        End Property

        ''' <summary>
        ''' liefert den DataState
        ''' </summary>
        ''' <remarks>
        ''' liefert den DataState
        ''' </remarks>
        Public ReadOnly Property DataState() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DataState
            Get
                ' A new CRemoteDataState on every read. Its LockData and UnlockData delegates are
                ' bound separately for each such instance.
                Return CreateDataState()
            End Get
        End Property

        ''' <summary>
        ''' liefert die ApplicationArea
        ''' </summary>
        ''' <remarks>
        ''' liefert die ApplicationArea
        ''' </remarks>
        Public ReadOnly Property ApplicationData() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.ApplicationData
            Get
                ' Despite the name ApplicationData, this returns an application-area proxy built
                ' anew on each read.
                Return CreateApplicationArea()
            End Get
        End Property

        ''' <summary>
        ''' liefert die Identifikation
        ''' </summary>
        ''' <remarks>
        ''' liefert die Identifikation
        ''' </remarks>
        Public ReadOnly Property IdentificationData() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IdentificationData
            Get
                ' A new identification proxy on every read, or Nothing when CreateRemote fails.
                Return CreateIdentificationData()
            End Get
        End Property

        ''' <summary>
        ''' Delegate zum Anmelden/Abmelden eines Observers beim Data-Gateway
        ''' </summary>
        Private Delegate Function RegisterDeregisterGuiObserverDelegate(ByVal anContext As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.eControlingContext, ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver) As Boolean
        ''' <summary>
        ''' Delegate zum Anfordern mehrere Texte eines Dictionaries
        ''' </summary>
        Private Delegate Function GetDictionaryTextsDelegate(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()

    End Class
End Namespace
