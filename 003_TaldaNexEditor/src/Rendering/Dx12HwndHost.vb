' Embeds a native child window in WPF and runs a DirectX 12 device with a background render loop
' on it. BuildWindowCore creates the window, sets drop and message-filter options, builds the
' device, swapchain and pipeline, connects the engine runtime from the main window, and then
' starts the loop. DestroyWindowCore stops the loop before disposing the device. Most public
' members forward to the device through null-conditional calls, so they do nothing or return
' defaults before setup or after a failed preview, and setters signal the loop to redraw. Camera
' input either edits the preview map's camera and republishes it, or falls back to the device's
' own camera when no preview map is set.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.VFS
Imports System.Text

Namespace Rendering
Partial Public Class Dx12HwndHost
    Inherits HwndHost

    ''' <summary>
    ''' Stays Zero until BuildWindowCore runs. TabIntoCore checks this before taking focus, and
    ''' TranslateAcceleratorCore compares against it so that only keys aimed at this window move the
    ''' camera.
    ''' </summary>
    Private _hwnd As IntPtr = IntPtr.Zero
    Private _device As D3D12DeviceHost
    ''' <summary>
    ''' Whether this is set also decides, in UpdateGridCamera, if camera changes are queued or
    ''' applied to the device directly.
    ''' </summary>
    Private _bg As BackgroundRenderer
    Private _runtime As EngineRuntime
    ''' <summary>
    ''' Set by SetGridPreview and cleared by LoadModel and ResetProjectContent. While it is Nothing,
    ''' look and move input goes to the device's own camera instead of a map camera.
    ''' </summary>
    Private _previewMap As GridMap
    ''' <summary>
    ''' Fixed at construction. In standalone mode the host never reads the main window for runtime
    ''' or VFS, never shuts the application down, and raises events instead of moving the camera.
    ''' </summary>
    Private ReadOnly _standalone As Boolean
    ''' <summary>
    ''' When given, this takes priority over the main window's VFS in BuildWindowCore.
    ''' </summary>
    Private ReadOnly _assetVfs As IVirtualFileSystem
    ''' <summary>
    ''' Raised only from FailedPreview, so it fires only in standalone mode.
    ''' </summary>
    Public Event InitializationFailed(message As String)
    Public Event PreviewOrbit(horizontal As Integer, vertical As Integer)
    Public Event PreviewZoom(notches As Single)
    ''' <summary>
    ''' Raised by MovePreviewCamera in standalone mode in place of moving any camera here.
    ''' </summary>
    Public Event PreviewMove(forward As Single, right As Single, up As Single)
    Private _rotating As Boolean = False
    Private _lastMouseX As Integer = 0
    Private _lastMouseY As Integer = 0

    Private Const SWP_NOMOVE As UInteger = &H2UI
    Private Const SWP_NOZORDER As UInteger = &H4UI

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateWindowEx(
        dwExStyle As Integer,
        lpClassName As String,
        lpWindowName As String,
        dwStyle As Integer,
        x As Integer, y As Integer,
        nWidth As Integer, nHeight As Integer,
        hWndParent As IntPtr, hMenu As IntPtr,
        hInstance As IntPtr, lpParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetParent(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetCapture")>
    Private Shared Function NativeSetCapture(hwnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetFocus(hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Actions for ChangeWindowMessageFilterEx; BuildWindowCore uses only Allow.
    ''' </summary>
    Private Enum MessageFilterAction
        Reset = 0
        Allow = 1
        Disallow = 2
    End Enum

    ''' <summary>
    ''' Size must hold the struct's marshaled size before each call, which BuildWindowCore sets once
    ''' and reuses for all three calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CHANGEFILTERSTRUCT
        Public Size As UInteger
        Public Info As UInteger
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ChangeWindowMessageFilterEx(hWnd As IntPtr, msg As UInteger, action As MessageFilterAction, ByRef changeInfo As CHANGEFILTERSTRUCT) As Boolean
    End Function

    <DllImport("shell32.dll", SetLastError:=True)>
    Private Shared Sub DragAcceptFiles(hWnd As IntPtr, fAccept As Boolean)
    End Sub

    ''' <summary>
    ''' When iFile is UInteger.MaxValue and the buffer is Nothing, this returns the number of
    ''' dropped files. Otherwise it copies the path at that index into the buffer, up to cch
    ''' characters.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function DragQueryFile(hDrop As IntPtr, iFile As UInteger, lpszFile As StringBuilder, cch As UInteger) As UInteger
    End Function

    <DllImport("shell32.dll")>
    Private Shared Sub DragFinish(hDrop As IntPtr)
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function CreatePopupMenu() As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function AppendMenu(hMenu As IntPtr, uFlags As UInteger, uIDNewItem As IntPtr, lpNewItem As String) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function TrackPopupMenu(hMenu As IntPtr, uFlags As UInteger, x As Integer, y As Integer, nReserved As Integer, hWnd As IntPtr, prcRect As IntPtr) As UInteger
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyMenu(hMenu As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetCursorPos(ByRef lpPoint As POINT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The field order X then Y matches the native point layout; VB structures are laid out
    ''' sequentially by default.
    ''' </summary>
    Private Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Focusable lets WPF keyboard navigation reach the host, which TabIntoCore then passes on to
    ''' the native window.
    ''' </summary>
    Sub New(Optional standalone As Boolean = False, Optional assetVfs As IVirtualFileSystem = Nothing)
        _standalone = standalone
        _assetVfs = assetVfs
        Focusable = True
    End Sub

    ReadOnly Property IsReady As Boolean
        Get
            ' FailedPreview clears both fields, so this turns False after a failed standalone
            ' start.
            Return _device IsNot Nothing AndAlso _bg IsNot Nothing
        End Get
    End Property

    Protected Overrides Function BuildWindowCore(parent As HandleRef) As HandleRef
        Try
            ' Create window
            Dim w = Math.Max(320, CInt(ActualWidth))
            Dim h = Math.Max(240, CInt(ActualHeight))
            ' Uses the built-in Static class as a plain child surface under WPF's parent handle;
            ' the swapchain below is bound to this handle.
            _hwnd = CreateWindowEx(&H10, "Static", "DX12Host",
                                   &H56000000, 0, 0, w, h,
                                   parent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
            SetFocus(_hwnd)
            ' Drop acceptance is turned on only for the editor; a standalone preview takes no file
            ' drops.
            DragAcceptFiles(_hwnd, Not _standalone)
            Dim messageFilter As New CHANGEFILTERSTRUCT()
            messageFilter.Size = CUInt(Marshal.SizeOf(GetType(CHANGEFILTERSTRUCT)))
            ' Lets three message codes through this window's message filter, so they are not
            ' blocked when sent from less privileged processes.
            ChangeWindowMessageFilterEx(_hwnd, &H233UI, MessageFilterAction.Allow, messageFilter)
            ChangeWindowMessageFilterEx(_hwnd, &H4AUI, MessageFilterAction.Allow, messageFilter)
            ChangeWindowMessageFilterEx(_hwnd, &H49UI, MessageFilterAction.Allow, messageFilter)


            ' Initialize device and start background render loop
            _device = New D3D12DeviceHost()
            ' Order matters: the device is initialized, then the swapchain is created on _hwnd
            ' with the clamped size, then the pipeline is built.
            _device.Initialize()
            _device.CreateSwapchain(_hwnd, w, h)
            _device.CreateBasicPipeline()

            ' Standalone hosts skip the main window entirely. TryCast also yields Nothing if the
            ' main window is of another type, which leaves _runtime Nothing and the VFS taken only
            ' from _assetVfs.
            Dim window = If(_standalone, Nothing, TryCast(Application.Current.MainWindow, MainWindow))
            _device.AssetVfs = If(_assetVfs, window?.VirtualFileSystem)
            _runtime = window?.Runtime
            ' The runtime gets a backend that wraps this device before the background renderer
            ' receives the same runtime.
            _runtime?.SetRenderBackend(New RenderBackendAdapter(_device))

            _bg = New BackgroundRenderer(_device, _runtime)
            ' The loop starts last, so it only runs once the device, swapchain and pipeline exist.
            _bg.Start()

            ' WPF keeps this handle and passes it back to DestroyWindowCore.
            Return New HandleRef(Me, _hwnd)
        Catch ex As AccessViolationException
            If _standalone Then
                ' A standalone preview tears down what was built and reports through
                ' InitializationFailed, leaving the application running.
                Return FailedPreview(ex.Message)
            End If

            MessageBox.Show("Graphics driver crash detected. Please update your NVIDIA drivers and restart the application." & Environment.NewLine & Environment.NewLine & "Error: " & ex.Message,
                    "Graphics Driver Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Exit code 1 marks a failed start. The created window is still returned so the host
            ' stays valid and destroys it.
            Application.Current.Shutdown(1)
            Return New HandleRef(Me, _hwnd)
        Catch ex As Exception
            If _standalone Then
                Return FailedPreview(ex.Message)
            End If

            MessageBox.Show("Failed to initialize DirectX 12 viewport. Please ensure your graphics drivers are up to date and DirectX 12 is supported." & Environment.NewLine & Environment.NewLine & "Error: " & ex.Message,
                        "DirectX 12 Initialization Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Same shutdown path as the driver case: the handle is still returned so WPF can
            ' destroy the window.
            Application.Current.Shutdown(1)
            Return New HandleRef(Me, _hwnd)
        End Try
    End Function

    Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
        ' Stops the loop before disposing the device it renders with, then destroys the native
        ' window WPF passes back.
        _bg?.Stop()
        _device?.Dispose()
        DestroyWindow(hwnd.Handle)
    End Sub

    ''' <summary>
    ''' Follows GetParent until it returns Zero and returns the last handle; a window with no parent
    ''' returns itself.
    ''' </summary>
    Private Shared Function GetTopLevel(hwnd As IntPtr) As IntPtr
        Dim parent = GetParent(hwnd)
        While parent <> IntPtr.Zero
            hwnd = parent
            parent = GetParent(hwnd)
        End While
        Return hwnd
    End Function

    ''' <summary>
    ''' Clearing both fields makes IsReady False and turns the forwarding members into no-ops; the
    ''' handle is still returned to satisfy BuildWindowCore.
    ''' </summary>
    Private Function FailedPreview(message As String) As HandleRef
        _bg?.Stop()
        _bg = Nothing
        _device?.Dispose()
        _device = Nothing
        RaiseEvent InitializationFailed("Unable to initialize the preview renderer: " & message)
        Return New HandleRef(Me, _hwnd)

    End Function
    ''' <summary>
    ''' In the editor, imports the file into project assets and selects its list entry.
    ''' FirstOrDefault gives Nothing when no entry matches the returned VFS path, which clears the
    ''' selection. Import errors become feedback text and are not thrown.
    ''' </summary>
    Public Sub LoadTexture(path As String)
        Dim window = TryCast(Application.Current.MainWindow, MainWindow)
        If window IsNot Nothing Then
            Try
                Dim vfsPath = window.ImportTextureAsset(path)
                window.TextureList.SelectedItem = window.TextureList.Items.Cast(Of TextureListItem)().FirstOrDefault(Function(item) item.VfsPath = vfsPath)
                window.ProjectMapEditor.SetFeedback("Image imported into Assets. Choose Use as surface or Place as sprite to apply it.")
            Catch ex As Exception
                window.ProjectMapEditor.SetFeedback("Unable to import image: " & ex.Message)
            End Try
            Return
        End If

        ' Runs only when the application's main window is not a MainWindow. It searches the open
        ' windows and registers the texture keyed by its file path.
        Dim standaloneWindow = Application.Current.Windows.OfType(Of MainWindow)().FirstOrDefault()
        If standaloneWindow IsNot Nothing AndAlso standaloneWindow.AssetRegistry IsNot Nothing Then
            standaloneWindow.AssetRegistry.Add(path, New Engine.Core.Assets.TextureAsset(path))
        End If
    End Sub

    Public Function LoadModel(path As String) As Boolean
        ' Returns False and shows feedback when there is no device or the device rejects the file;
        ' nothing is registered in that case.
        If _device Is Nothing OrElse Not _device.LoadModelFromFile(path) Then
            Dim window = TryCast(Application.Current.MainWindow, MainWindow)
            If window IsNot Nothing Then window.ProjectMapEditor.SetFeedback("Unable to preview this model. Use Frame 3D to return to the level.")
            Return False
        End If
        ' Dropping the preview map sends later look and move input to the device camera, which
        ' views the loaded model.
        _previewMap = Nothing
        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        If mainWindow IsNot Nothing AndAlso mainWindow.AssetRegistry IsNot Nothing Then
            mainWindow.AssetRegistry.Add(path, New Engine.Core.Assets.ModelAsset(path))
        End If
        Return True
    End Function


    ' Forward gizmo line points (overlay path) to device for dynamic overlay rendering
    Public Sub SetGizmoPoints(points As List(Of System.Drawing.PointF))
        _device?.SetGizmoPoints(points)
    End Sub

    ' Forward dynamic gizmo instances to device for mesh pass rendering
    Public Sub SetGizmoInstances(instances As List(Of GizmoPass.GizmoInstance))
        _device?.SetGizmoInstances(instances)
    End Sub


    ''' <summary>
    ''' Ignored entirely before the device exists, so the map is not remembered either.
    ''' </summary>
    Public Sub SetGridPreview(map As GridMap, Optional materials As IReadOnlyDictionary(Of String, MaterialComponent) = Nothing)
        If _device Is Nothing Then Return
        _previewMap = map
        _device.SetGridPreview(map, Nothing, materials)
        _bg?.SignalActivity()
    End Sub

    ''' <summary>
    ''' The gizmo sets are replaced with empty lists rather than Nothing, which clears whatever
    ''' overlay the device was drawing.
    ''' </summary>
    Public Sub ResetProjectContent()
        _previewMap = Nothing
        _device?.ResetProjectContent()
        _device?.SetGizmoPoints(New List(Of System.Drawing.PointF))
        _device?.SetGizmoInstances(New List(Of GizmoPass.GizmoInstance))
    End Sub

    ' Provide generic actor visuals (Grid-independent contract) to the device.
    Public Sub SetActors(actors() As Engine.Rendering.Grid.ActorVisual, width As Integer, height As Integer)
        _device?.QueueActors(actors, width, height)
        _bg?.SignalActivity()
    End Sub

    ''' <summary>
    ''' Unlike the other forwarding members, this throws when uninitialized instead of returning a
    ''' default.
    ''' </summary>
    Public Function CaptureFrameAsync() As System.Threading.Tasks.Task(Of CapturedFrame)
        If _device Is Nothing Then
            Throw New InvalidOperationException("Viewport is not initialized.")
        End If

        Return _device.CaptureFrameAsync()
    End Function

    Public Sub SetLighting(scene As Engine.Rendering.Lighting.SceneLighting)
        _device?.QueueLighting(scene)
        _bg?.SignalActivity()
    End Sub

    Public ReadOnly Property LightClusterAverage As Single
        Get
            ' Each diagnostic property below returns a neutral default, such as 0 or empty text,
            ' while there is no device.
            Return If(_device?.LightClusterAverage, 0.0F)
        End Get
    End Property

    Public Sub SetRayTracingAllowed(allowed As Boolean)
        _device?.SetRayTracingAllowed(allowed)
        _bg?.SignalActivity()
    End Sub

    Public ReadOnly Property RayTracingSupported As Boolean
        Get
            Return _device IsNot Nothing AndAlso _device.RayTracingSupported
        End Get
    End Property

    Public ReadOnly Property RayTracingActive As Boolean
        Get
            Return _device IsNot Nothing AndAlso _device.RayTracingActive
        End Get
    End Property

    Public ReadOnly Property RayTracingStatus As String
        Get
            ' The placeholder text is shown until a device exists to report a real status.
            Return If(_device?.RayTracingStatus, "Checking ray tracing support…")
        End Get
    End Property

    Public ReadOnly Property RayAccelerationMilliseconds As Double
        Get
            Return If(_device?.RayAccelerationMilliseconds, 0.0)
        End Get
    End Property
    Public ReadOnly Property RayTraceMilliseconds As Double
        Get
            Return If(_device?.RayTraceMilliseconds, 0.0)
        End Get
    End Property
    Public ReadOnly Property RayBottomLevelUpdates As Integer
        Get
            Return If(_device?.RayBottomLevelUpdates, 0)
        End Get
    End Property
    Public ReadOnly Property RayTopLevelUpdates As Integer
        Get
            Return If(_device?.RayTopLevelUpdates, 0)
        End Get
    End Property
    Public ReadOnly Property RayTriangleCount As Integer
        Get
            Return If(_device?.RayTriangleCount, 0)
        End Get
    End Property
    Public ReadOnly Property RayHistoryFrames As Integer
        Get
            Return If(_device?.RayHistoryFrames, 0)
        End Get
    End Property

    Public ReadOnly Property LightingRevision As Integer
        Get
            Return If(_device?.LightingRevision, 0)
        End Get
    End Property

    Public ReadOnly Property GpuFrameMilliseconds As Double
        Get
            Return If(_device?.GpuFrameMilliseconds, 0.0)
        End Get
    End Property

    Public ReadOnly Property ShadowViewCount As Integer
        Get
            Return If(_device?.ShadowViewCount, 0)
        End Get
    End Property
    Public ReadOnly Property WorldMaterialError As String
        Get
            Return If(_device?.WorldMaterialError, "")
        End Get
    End Property
    Public ReadOnly Property WorldGeometryRevision As Integer
        Get
            Return If(_device?.WorldGeometryRevision, 0)
        End Get
    End Property

    ''' <summary>
    ''' Changes are queued when the background loop exists or in standalone mode. A direct update
    ''' happens only in the editor when no loop is running.
    ''' </summary>
    Public Sub UpdateGridCamera(camera As GridCamera)
        If _device Is Nothing Then Return
        If _standalone OrElse _bg IsNot Nothing Then
            _device.QueueGridCamera(camera)
        Else
            _device.UpdateGridCamera(camera)
        End If
        _bg?.SignalActivity()
    End Sub

    Public Sub MovePreviewCamera(forward As Single, right As Single, up As Single)
        If _standalone Then
            RaiseEvent PreviewMove(forward, right, up)
            Return
        End If
        If _previewMap?.Camera Is Nothing Then
            _device?.MoveCamera(forward, right, up)
            Return
        End If
        With _previewMap.Camera
            ' Yaw is in degrees, and each input unit moves 0.5. For example, at yaw 0, forward 1
            ' adds 0.5 to Y and right 1 subtracts 0.5 from X; at yaw 90, forward 1 adds 0.5 to X.
            Dim radians = .Yaw * Math.PI / 180.0
            .X += CSng(Math.Sin(radians) * forward - Math.Cos(radians) * right) * 0.5F
            .Y += CSng(Math.Cos(radians) * forward + Math.Sin(radians) * right) * 0.5F
            .Z += up * 0.5F
            PublishPreviewCamera()
        End With
    End Sub

    Public Sub LookPreviewCamera(horizontal As Integer, vertical As Integer)
        If _previewMap?.Camera Is Nothing Then
            _device?.RotateCamera(horizontal, vertical)
            Return
        End If
        ' Yaw drops by 0.25 degrees per unit. Mod keeps its magnitude under 360 but keeps the
        ' sign, so 10 − 80×0.25 gives −10. Pitch is clamped to ±89.
        _previewMap.Camera.Yaw = (_previewMap.Camera.Yaw - horizontal * 0.25F) Mod 360.0F
        _previewMap.Camera.Pitch = Math.Clamp(_previewMap.Camera.Pitch + vertical * 0.25F, -89.0F, 89.0F)
        PublishPreviewCamera()
    End Sub

    ''' <summary>
    ''' Assumes _previewMap and its camera are non-null, which both callers check first. A fresh
    ''' GridCamera, including field of view, is queued so the device does not share the map's
    ''' object.
    ''' </summary>
    Private Sub PublishPreviewCamera()
        Dim c = _previewMap.Camera
        _device?.QueueGridCamera(New GridCamera(c.X, c.Y, c.Z, c.Yaw, c.Pitch) With {.FieldOfView = c.FieldOfView})
        Dim window = TryCast(Application.Current.MainWindow, MainWindow)
        If Not _standalone AndAlso window IsNot Nothing Then window.ProjectMapEditor.RefreshPreviewCameraFields()
        _bg?.SignalActivity()
    End Sub

    ''' <summary>
    ''' Keeps the low 16 bits and sign-extends them: &amp;HFFFF gives −1, &amp;H7FFF gives 32767,
    ''' and &amp;H8000 gives −32768.
    ''' </summary>
    Private Shared Function SignedCoordinate(value As Long) As Integer
        Dim bits = CInt(value And &HFFFFL)
        Return If(bits < 32768, bits, bits - 65536)
    End Function

    Protected Overrides Function TabIntoCore(request As System.Windows.Input.TraversalRequest) As Boolean
        ' Returning False before the window exists lets WPF move focus on to the next element.
        If _hwnd = IntPtr.Zero Then Return False
        SetFocus(_hwnd)
        Return True
    End Function

    Protected Overrides Function TranslateAcceleratorCore(ByRef msg As System.Windows.Interop.MSG, modifiers As ModifierKeys) As Boolean
        ' Only messages addressed to this window are checked; unhandled ones go to the base
        ' handler.
        If msg.hwnd = _hwnd AndAlso HandleCameraKey(msg.message, msg.wParam) Then Return True
        Return MyBase.TranslateAcceleratorCore(msg, modifiers)
    End Function

    Private Function HandleCameraKey(message As Integer, key As IntPtr) As Boolean
        ' Only two message codes are handled; every other message returns False and passes on.
        If message <> 256 AndAlso message <> 260 Then Return False
        ' This key is consumed even without a device. In standalone mode it is swallowed without
        ' toggling anything.
        If key.ToInt32() = 120 Then
            If Not _standalone Then EditorEvents.RaiseOverlayToggle()
            Return True
        End If
        If _device Is Nothing Then Return False

        Select Case key.ToInt32()
            ' Asc gives the uppercase letter code, which is the key code for letter keys. W/S move
            ' forward and back, A/D strafe, and Q/E move down and up.
            Case Asc("W") : MovePreviewCamera(1.0F, 0, 0)
            Case Asc("S") : MovePreviewCamera(-1.0F, 0, 0)
            Case Asc("A") : MovePreviewCamera(0, -1.0F, 0)
            Case Asc("D") : MovePreviewCamera(0, 1.0F, 0)
            Case Asc("Q") : MovePreviewCamera(0, 0, -1.0F)
            Case Asc("E") : MovePreviewCamera(0, 0, 1.0F)
            Case Else : Return False
        End Select
        Return True
    End Function

    Private Sub ShowContextMenu()
        ' Items use ids 1 and 2. TrackPopupMenu's result is compared with those ids, so any other
        ' value, such as a dismissed menu, does nothing.
        Dim menu = CreatePopupMenu()
        AppendMenu(menu, 0UI, New IntPtr(1), "Import image into Assets...")
        AppendMenu(menu, 0UI, New IntPtr(2), "Preview model (.gltf/.glb)...")

        Dim cursor As New POINT
        GetCursorPos(cursor)
        ' Brings the top-level window forward before the menu is shown.
        SetForegroundWindow(GetTopLevel(_hwnd))
        Dim result = TrackPopupMenu(menu, &H102UI, cursor.X, cursor.Y, 0, _hwnd, IntPtr.Zero)

        If result = 1 Then
            Dim dialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Image",
                .Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.tga;*.gif",
                .CheckFileExists = True
            }
            If dialog.ShowDialog() = True Then
                LoadTexture(dialog.FileName)
            End If
        ElseIf result = 2 Then
            Dim dialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Model",
                .Filter = "glTF/GLB|*.gltf;*.glb",
                .CheckFileExists = True
            }
            If dialog.ShowDialog() = True Then
                LoadModel(dialog.FileName)
            End If
        End If

        ' The menu is destroyed after either choice or a dismissal.
        DestroyMenu(menu)
    End Sub

    ''' <summary>
    ''' Only the first dropped file is used. Its extension, compared case-insensitively, sends .gltf
    ''' and .glb to LoadModel and everything else to LoadTexture.
    ''' </summary>
    Private Sub HandleDrop(hDrop As IntPtr)
        Try
            Dim count = DragQueryFile(hDrop, UInteger.MaxValue, Nothing, 0)
            If count > 0 Then
                ' The buffer's capacity is passed as the character limit, so the copied path is at
                ' most 1024 characters.
                Dim sb = New StringBuilder(1024)
                DragQueryFile(hDrop, 0, sb, CUInt(sb.Capacity))
                Dim path = sb.ToString()
                Dim extension = System.IO.Path.GetExtension(path).ToLowerInvariant()
                If extension = ".gltf" OrElse extension = ".glb" Then
                    LoadModel(path)
                Else
                    LoadTexture(path)
                End If
            End If
        Finally
            ' Releases the drop handle even if loading throws.
            DragFinish(hDrop)
        End Try
    End Sub

    ' Expose device status for UI diagnostics
    Public ReadOnly Property LastFrameDrawCalls As Integer
        Get
            Return If(_device?.LastFrameDrawCalls, 0)
        End Get
    End Property

    Public ReadOnly Property LastFrameTimeMs As Double
        Get
            Return If(_device?.LastFrameTimeMs, 0.0)
        End Get
    End Property

    Public ReadOnly Property LastFramePassCount As Integer
        Get
            Return If(_device?.LastFramePassCount, 0)
        End Get
    End Property

    ''' <summary>
    ''' Reads 0 until the device exists; the real size follows the clamped swapchain size set in
    ''' BuildWindowCore.
    ''' </summary>
    Public ReadOnly Property BackbufferWidth As Integer
        Get
            Return If(_device?.BackbufferWidth, 0)
        End Get
    End Property

    Public ReadOnly Property ActorTextureFailures As Integer
        Get
            Return If(_device?.ActorTextureFailures, 0)
        End Get
    End Property

    Public ReadOnly Property BackbufferHeight As Integer
        Get
            Return If(_device?.BackbufferHeight, 0)
        End Get
    End Property

    Public ReadOnly Property AdapterName As String
        Get
            Return If(_device?.AdapterName, String.Empty)
        End Get
    End Property
End Class
End Namespace
