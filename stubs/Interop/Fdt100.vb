' Stand-in for the FDT 1.x interop assembly (Jigfdt.Fdt100) that a frame application registers;
' only the two interfaces that the presentation uses, with the members it calls.
Namespace Jigfdt.Fdt100

    ''' <summary>
    ''' The DTM object that the frame hands to its ActiveX controls.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IDtm
    End Interface

    ''' <summary>
    ''' The presentation object that the frame creates, initialises and releases.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IDtmActiveXControl
        Function Init(ByVal invokeId As String, ByVal functionCall As String, ByVal dtm As IDtm) As Boolean
        Function PrepareToRelease() As Boolean
    End Interface

End Namespace
