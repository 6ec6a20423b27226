Imports System.IO
Imports System.Runtime.InteropServices

Namespace Rendering.DX12
Public NotInheritable Class PixCapture

    Private Shared _module As IntPtr

    <DllImport("kernel32", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryW(path As String) As IntPtr
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True)>
    Private Shared Function GetProcAddress(moduleHandle As IntPtr, name As String) As IntPtr
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode)>
    Private Shared Function GetModuleHandleW(name As String) As IntPtr
    End Function

    ''' <summary>Why capture is or isn't attached.</summary>
    Public Shared ReadOnly Property Status As String = "PIX capture not requested (set TALDANEX_PIX=1 or pass --pix)."

    ''' <summary>Whether capture was requested at launch.</summary>
    Public Shared ReadOnly Property Requested As Boolean
        Get
            ' Only the exact value "1" or a "--pix" argument in any case enables capture; "true"
            ' does not.
            Return Environment.GetEnvironmentVariable("TALDANEX_PIX") = "1" OrElse
                   Environment.GetCommandLineArgs().Contains("--pix", StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Finds WinPixGpuCapturer.dll in a (default) Microsoft PIX install, preferring the newest
    ''' version. Returns Nothing when PIX isn't installed.
    ''' </summary>
    Public Shared Function FindCapturer(Optional root As String = Nothing) As String
        root = If(root, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Microsoft PIX"))
        ' A missing install returns Nothing rather than throwing. Only direct subfolders are
        ' searched.
        If Not Directory.Exists(root) Then Return Nothing

        ' Folders are ordered by name as text, not as numbers, so "9.1" sorts above "10.0".
        Return Directory.GetDirectories(root) _
            .Select(Function(folder) Path.Combine(folder, "WinPixGpuCapturer.dll")) _
            .Where(AddressOf File.Exists) _
            .OrderByDescending(Function(capturer) Path.GetFileName(Path.GetDirectoryName(capturer)),
                               StringComparer.OrdinalIgnoreCase) _
            .FirstOrDefault()
    End Function

    ''' <summary>
    ''' Loads the capturer when capture was requested, or always when force is True. PIX needs it
    ''' in the process before the D3D12 device is created. Status tells the outcome.
    ''' </summary>
    Public Shared Sub EnsureLoaded(force As Boolean)
        If _module <> IntPtr.Zero OrElse Not (force OrElse Requested) Then Return
        ' A process started from PIX already has the capturer.
        _module = GetModuleHandleW("WinPixGpuCapturer.dll")
        Dim capturer = If(_module = IntPtr.Zero, FindCapturer(), Nothing)
        If capturer IsNot Nothing Then _module = LoadLibraryW(capturer)
        _Status = If(_module <> IntPtr.Zero, "PIX capture attached.",
                     If(capturer Is Nothing, "PIX capture requested, but Microsoft PIX is not installed.",
                        "PIX capture requested, but WinPixGpuCapturer.dll could not be loaded."))
    End Sub

    ''' <summary>
    ''' Asks the capturer DLL to capture the next frames into <paramref name="fileName"/>,
    ''' which must end in .wpix.
    ''' </summary>
    Public Shared Function CaptureNextFrame(fileName As String, Optional frames As Integer = 1) As String
        ' A zero handle means no capturer is loaded; this reports a message instead of throwing.
        If _module = IntPtr.Zero Then Return "PIX capture unavailable: " & Status

        Dim exportPtr = GetProcAddress(_module, "PIXGpuCaptureNextFrames")
        If exportPtr = IntPtr.Zero Then Return "This PIX version does not export PIXGpuCaptureNextFrames."

        ' The capturer gets an absolute path, so relative names resolve against the current
        ' directory, which must exist first.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))

        ' PIXGpuCaptureNextFrames(LPCWSTR fileName, DWORD numFrames), HRESULT __stdcall.
        Dim result = Marshal.GetDelegateForFunctionPointer(Of CaptureNextFramesFn)(exportPtr)(Path.GetFullPath(fileName), CUInt(Math.Clamp(frames, 1, 10)))
        ' A non-negative HRESULT means success, including S_FALSE.
        If result >= 0 Then Return $"PIX capture requested: {fileName}"

        ' Shown as eight hex digits, e.g. -2147467259 prints as 80004005.
        Return $"PIX capture failed (0x{result:X8})."
    End Function

    ''' <summary>
    ''' StdCall and Unicode must match the native export, or the stack or the path string is
    ''' corrupted.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
    Private Delegate Function CaptureNextFramesFn(fileName As String, frames As UInteger) As Integer

End Class
End Namespace
