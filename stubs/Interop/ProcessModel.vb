' Stand-in for the process-value library (ICS.Libraries.ProcessModel / ICS.Libraries.Core) that
' private functions return their results in; only the members that are called.
Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' A value handed back by a private function.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CProcessValue
    End Class

End Namespace

Namespace ICS.Libraries.Core

    ''' <summary>
    ''' A process value that holds any object together with its type code.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CVariantValue
        Inherits ICS.Libraries.ProcessModel.CProcessValue

        Private m_Value As Object

        Public Sub New(ByVal aValue As Object)
            m_Value = aValue
        End Sub

        ''' <summary>
        ''' Object for a reference type, Empty for Nothing, else the code of the value's type.
        ''' </summary>
        Public ReadOnly Property DataType() As TypeCode
            Get
                Return Convert.GetTypeCode(m_Value)
            End Get
        End Property

        Public Function GetValue(ByRef aValue As Object) As Boolean
            aValue = m_Value
            Return m_Value IsNot Nothing
        End Function
    End Class

End Namespace
