Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' The operation phases of the frame application.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRTOperationPhase
        Public Enum RTDtmOperationPhase
            Engineering
            Commissioning
        End Enum
    End Class

End Namespace
