' Per-frame shader constants laid out sequentially with 4-byte packing: two offset floats, then
' Padding0 and Padding1, which take the size from 8 to 16 bytes.
Imports System.Runtime.InteropServices

Namespace Rendering.DX12
    ''' <summary>Per-frame shader constants.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure FrameConstants
        ''' <summary>Horizontal offset.</summary>
        Public OffsetX As Single
        ''' <summary>Vertical offset.</summary>
        Public OffsetY As Single
        Public Padding0 As Single
        Public Padding1 As Single
    End Structure
End Namespace
