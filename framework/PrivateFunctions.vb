Imports System.IO
Imports System.Reflection
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.PrivateFunctions

    Public Enum TCurrentAction
        None
        Online
        Offline
    End Enum

    Public Enum TOperationPhase
        Engineering
        Commissioning
    End Enum

    ''' <summary>
    ''' The frame application's remote control, as far as private functions see it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IApplicationRemoteControl
    End Interface

    ''' <summary>
    ''' One argument of a private function.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IFunctionArgument
        ReadOnly Property Name() As String
        Property Value() As String
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IFunctionArgumentEx
        Inherits IFunctionArgument
    End Interface

    ''' <summary>
    ''' The device communication that a private function uses; its events report the results.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface ICommunication
        Event ErrorAsync As CommunicationResultEventHandler
        Event WriteAsync As CommunicationResultEventHandler
        Event ReadAsync As ReadResultEventHandler
        ''' <summary>
        ''' Events are raised on this control's thread.
        ''' </summary>
        Property SyncControl() As System.Windows.Forms.Control
    End Interface

    ''' <summary>
    ''' What a private function sees of the application that runs it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IAppEnvironment
        ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl
        ReadOnly Property AppPath() As String
        ReadOnly Property Communication() As ICommunication
        ReadOnly Property CurrentAction() As TCurrentAction
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ReadOnly Property Language() As String
        ReadOnly Property OperationPhase() As TOperationPhase
        ReadOnly Property PrivateDialogEnabled() As Boolean
        Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
        ReadOnly Property SystemTag() As String
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property VersionInformationName() As String
        Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object
    End Interface

    ''' <summary>
    ''' A function of a module (an assembly file under the application path): a public Shared
    ''' function that takes the arguments and the environment.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CPrivateFunction

        Public Delegate Function PrivFuncDelegate(ByVal aArgs As IFunctionArgumentEx(), ByVal aEnvironment As IAppEnvironment) As Boolean

        Private m_Method As MethodInfo
        Private m_Info As New Hashtable

        ''' <summary>
        ''' Returns 1 when the module holds the function, else 0.
        ''' </summary>
        Public Function Create(ByVal aModuleName As String, ByVal aName As String, ByVal aAppPath As String, ByVal aType As TypeCode) As Integer
            Dim lAssembly As [Assembly]
            Try
                lAssembly = [Assembly].LoadFrom(Path.Combine(aAppPath, aModuleName))
            Catch ex As Exception
                Trace.WriteLine("CPrivateFunction.Create: " + ex.Message)
                Return 0
            End Try
            For Each lType As Type In lAssembly.GetExportedTypes()
                Dim lMethod As MethodInfo = lType.GetMethod(aName, BindingFlags.Public Or BindingFlags.Static)
                If lMethod IsNot Nothing AndAlso lMethod.GetParameters().Length = 2 Then
                    m_Method = lMethod
                    m_Info("ModuleName") = aModuleName
                    m_Info("Name") = aName
                    m_Info("AppPath") = aAppPath
                    m_Info("Type") = aType
                    Return 1
                End If
            Next
            Return 0
        End Function

        Public Function Execute(ByVal aArgs As IFunctionArgumentEx(), ByVal aEnvironment As IAppEnvironment) As CProcessValue
            Return New CVariantValue(m_Method.Invoke(Nothing, New Object() {aArgs, aEnvironment}))
        End Function

        Public Shared Function Update(ByVal aUpdate As PrivFuncDelegate, ByVal aArgs As IFunctionArgumentEx(), ByVal aEnvironment As IAppEnvironment) As Boolean
            Return aUpdate(aArgs, aEnvironment)
        End Function

        Public Function GetFunctionInfo() As IDictionary
            Return m_Info
        End Function
    End Class

End Namespace
