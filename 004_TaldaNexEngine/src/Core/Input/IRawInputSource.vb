Namespace Core.Input
    Public Interface IRawInputSource
        ''' <summary>Reads the raw input packet for a device handle.</summary>
        Function TryRead(handle As IntPtr, ByRef packet As RawInputPacket) As Boolean
        ''' <summary>Whether the given key is held down.</summary>
        Function IsKeyDown(key As Integer) As Boolean
        ''' <summary>Why the devices were last refused or given up; Nothing when none was.</summary>
        ReadOnly Property LastError As String
        ''' <summary>Stops the source when another consumer took its devices.</summary>
        Sub VerifyOwnership()
        ''' <summary>Gives the devices back to their previous owners.</summary>
        Sub [Stop]()
    End Interface

    ''' <summary>Raw input device classification.</summary>
    Public Enum RawInputKind
        ''' <summary>
        ''' Mouse is zero, the value an unset device kind takes.
        ''' </summary>
        Mouse
        Keyboard
    End Enum
End Namespace
