Imports System.Reflection

Namespace MIDETRA.DTM.Global.Tracing

    ''' <summary>
    ''' The trace service: writes one line with its severity.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface ITracer
        ''' <summary>
        ''' Enter and leave lines use Info, ReportException uses Exception, and ReportMessage passes
        ''' on the caller's severity.
        ''' </summary>
        Enum RTSeverity
            Normal
            Info
            Warning
            [Error]
            Exception
        End Enum

        Sub WriteTrace(ByVal aSeverity As RTSeverity, ByVal aText As String)
    End Interface

    ''' <summary>
    ''' Writes enter, leave, exception and message lines of methods to its trace service, and
    ''' nothing while it has none.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CMethodTracer
        Inherits MarshalByRefObject

        ''' <summary>
        ''' The constructor or the TraceService setter fills this and may set Nothing at any time;
        ''' Write checks it on each call.
        ''' </summary>
        Private m_TraceService As ITracer

        Public Sub New(ByVal aTraceService As ITracer)
            m_TraceService = aTraceService
        End Sub

        ''' <summary>
        ''' Returning Nothing gives the remoting lease no expiry, so a tracer used from another
        ''' AppDomain stays alive as long as its AppDomain does.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Property TraceService() As ITracer
            Get
                Return m_TraceService
            End Get
            Set(ByVal value As ITracer)
                m_TraceService = value
            End Set
        End Property

        ''' <summary>
        ''' A method Foo of class Bar in an assembly titled Core gives "Core: Bar.Foo"; without a
        ''' declaring type it gives "&lt;unknown&gt;.Foo".
        ''' </summary>
        Private Shared Function MethodName(ByVal aMethod As MethodBase) As String
            If aMethod Is Nothing Then Return "<unknown>"
            If aMethod.DeclaringType Is Nothing Then Return "<unknown>." + aMethod.Name
            Return GetAssemblyTitle(aMethod.DeclaringType.Assembly) + ": " + aMethod.DeclaringType.Name + "." + aMethod.Name
        End Function

        Private Sub Write(ByVal aSeverity As ITracer.RTSeverity, ByVal aText As String)
            If m_TraceService IsNot Nothing Then m_TraceService.WriteTrace(aSeverity, aText)
        End Sub

        ''' <summary>
        ''' Each parameter is shown by its ToString and Nothing as "Nothing", so (5, Nothing) traces
        ''' as "(5, Nothing)"; a Nothing array gives "()".
        ''' </summary>
        Public Sub EnterMethod(ByVal aMethod As MethodBase, ByVal ParamArray aParameters() As Object)
            Dim lParameters As New List(Of String)
            If aParameters IsNot Nothing Then
                For Each lParameter As Object In aParameters
                    lParameters.Add(If(lParameter Is Nothing, "Nothing", lParameter.ToString()))
                Next
            End If
            Write(ITracer.RTSeverity.Info, MethodName(aMethod) + " enters method (" + String.Join(", ", lParameters) + ")")
        End Sub

        ''' <summary>
        ''' The line names no method, so a reader pairs it with the last enter line.
        ''' </summary>
        Public Sub LeaveMethod(ByVal aResult As Object)
            Write(ITracer.RTSeverity.Info, "leaves method, result " + If(aResult Is Nothing, "Nothing", aResult.ToString()))
        End Sub

        ''' <summary>
        ''' Only the message is written, without the stack or any inner exception.
        ''' </summary>
        Public Sub ReportException(ByVal aEx As Exception, ByVal aMethod As MethodBase)
            Write(ITracer.RTSeverity.Exception, MethodName(aMethod) + " ERROR Exception: " + aEx.Message)
        End Sub

        Public Sub ReportMessage(ByVal aMethod As MethodBase, ByVal aMessage As String, ByVal aText As String, ByVal aSeverity As ITracer.RTSeverity)
            ' The text is appended after a space only when it is not empty, so ("failed", "")
            ' gives "Core: Bar.Foo failed".
            Write(aSeverity, MethodName(aMethod) + " " + aMessage + If(String.IsNullOrEmpty(aText), "", " " + aText))
        End Sub

        Public Sub ReportMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity)
            Write(aSeverity, aMessage)
        End Sub

        ''' <summary>
        ''' The assembly's title attribute, or its name when it has none.
        ''' </summary>
        Public Shared Function GetAssemblyTitle(ByVal aAssembly As Assembly) As String
            Dim lTitle As AssemblyTitleAttribute = CType(Attribute.GetCustomAttribute(aAssembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
            ' A title attribute with an empty title counts as no title.
            If lTitle IsNot Nothing AndAlso lTitle.Title <> "" Then Return lTitle.Title
            Return aAssembly.GetName().Name
        End Function
    End Class

End Namespace
