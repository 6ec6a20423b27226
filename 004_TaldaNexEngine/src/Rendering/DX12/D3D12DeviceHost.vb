' Hosts one Direct3D 12 device and its swap chain, and turns queued scene state into presented
' frames. Callers on other threads hand over resizes, cameras, actor batches, combat frames,
' lighting and capture requests by swapping them into single "pending" slots with Interlocked.
' RenderTriangle, under _renderLock, takes each slot, uploads what changed, prepares the lighting,
' ray-tracing and environment data, and runs the frame graph into the current back buffer. It then
' presents the frame and paces the CPU with fence values kept per back buffer. Setup has to run in
' order: Initialize, then CreateSwapchain, then CreateBasicPipeline. The first two create the
' device, queue, allocators and command list that every upload helper here reuses.
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Threading
Imports BepuUtilities
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Rendering.FrameGraph
Imports TaldaNex.Engine.Rendering.Grid
Imports TaldaNex.Engine.Rendering.Lighting
Imports TaldaNex.RayTracing
Imports StbImageSharp
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Direct3D12.Debug
Imports Vortice.DXGI
Imports Vortice.Mathematics

Namespace Rendering.DX12

    ''' <summary>
    ''' Manages D3D12 rendering infrastructure including swap chain, command lists, and frame buffering.
    ''' </summary>
    Partial Public Class D3D12DeviceHost
        Implements IDisposable

        ''' <summary>
        ''' Immutable pair, so one Interlocked.Exchange publishes width and height together and the
        ''' render thread never reads the width of one request with the height of another.
        ''' </summary>
        Private Class ResizeRequest
            Public ReadOnly Width As Integer
            Public ReadOnly Height As Integer

            Public Sub New(width As Integer, height As Integer)
                Me.Width = width
                Me.Height = height
            End Sub
        End Class

        ''' <summary>
        ''' Alertable wait, used only by WaitForFrameSlot on the swap chain's frame-latency handle.
        ''' </summary>
        <DllImport("kernel32.dll", SetLastError:=True)>
        Private Shared Function WaitForSingleObjectEx(handle As IntPtr, milliseconds As UInteger, alertable As Boolean) As UInteger
        End Function

        ''' <summary>
        ''' Creates the Win32 event that fence completion signals. CreateSwapchain passes False for
        ''' manual reset, so each successful wait resets it automatically.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function CreateEventW(lpEventAttributes As IntPtr, bManualReset As Boolean, bInitialState As Boolean, lpName As String) As IntPtr
        End Function

        ''' <summary>
        ''' Non-alertable wait on the fence event. A return of 0 (WAIT_OBJECT_0) means the event
        ''' fired, and any other value is treated as a timeout.
        ''' </summary>
        <DllImport("kernel32.dll", SetLastError:=True)>
        Private Shared Function WaitForSingleObject(hHandle As IntPtr, dwMilliseconds As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' Closes the fence event and the frame-latency waitable handle in Dispose.
        ''' </summary>
        <DllImport("kernel32.dll", SetLastError:=True)>
        Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Virtual file system used by OpenGridTextureStream for paths such as "pack:/x.png". It is
        ''' also passed to WorldMaterialAssets.LoadMap when SetGridPreview gets no material
        ''' overrides.
        ''' </summary>
        Public Property AssetVfs As Engine.Core.VFS.IVirtualFileSystem
        ''' <summary>
        ''' VSync is shared by every host and is on unless TALDANEX_VSYNC is exactly "0".
        ''' </summary>
        Private Shared _VSync As Boolean = Environment.GetEnvironmentVariable("TALDANEX_VSYNC") <> "0"

        ''' <summary>
        ''' Root signature built in CreateBasicPipeline and shared by every pipeline here: sprite,
        ''' mesh, world, actor and sky. Its parameter indices, such as 13 to 17 in BindEnvironment,
        ''' therefore have to match every shader that uses them.
        ''' </summary>
        Private _spriteRootSignature As ID3D12RootSignature

        ''' <summary>
        ''' DXGI factory from Initialize. CreateSwapchain uses it to query IDXGIFactory5 for tearing
        ''' support and to create the swap chain.
        ''' </summary>
        Public Property Factory As IDXGIFactory4
        ''' <summary>
        ''' First hardware adapter found by Initialize. Software adapters are skipped.
        ''' </summary>
        Public Property Adapter As IDXGIAdapter1
        ''' <summary>
        ''' Device created at feature level 12_0. Every resource, heap and pipeline in the class
        ''' comes from it.
        ''' </summary>
        Public Property Device As ID3D12Device
        ''' <summary>
        ''' Single direct command queue. All uploads, captures and frames go through it, and it is
        ''' the one queue the fence is signalled on.
        ''' </summary>
        Public Property CmdQueue As ID3D12CommandQueue
        ''' <summary>
        ''' Version-3 swap chain interface, needed for CurrentBackBufferIndex and for the
        ''' frame-latency waitable.
        ''' </summary>
        Public Property SwapChain As IDXGISwapChain3
        Private _tearingSupported As Boolean ' //IDXGIFactory5.PresentAllowTearing — flip-model swap chains requires [Present] flag 512 when uncapped
        ''' <summary>
        ''' Set once in CreateSwapchain. RenderTriangle adds PresentFlags.AllowTearing only when
        ''' this is True and VSync is off.
        ''' </summary>
        Public ReadOnly Property TearingSupported As Boolean
            Get
                Return Me._tearingSupported
            End Get
        End Property
        ''' <summary>
        ''' Static, so toggling it changes the present interval of every host from the next
        ''' RenderTriangle call onward.
        ''' </summary>
        Public Shared Property VSync As Boolean
            Get
                Return _VSync
            End Get
            Set(value As Boolean)
                _VSync = value
            End Set
        End Property

        ''' <summary>
        ''' Blocks for at most timeoutMilliseconds, with a minimum of 1 (0 or a negative value
        ''' becomes 1). It returns False only when no swap chain waitable exists yet. Once the
        ''' handle exists it returns True, whether or not the wait timed out.
        ''' </summary>
        Public Function WaitForFrameSlot(Optional timeoutMilliseconds As Integer = 100) As Boolean
            Dim handle = _scWaitable
            If handle = IntPtr.Zero Then Return False
            WaitForSingleObjectEx(handle, CUInt(Math.Max(1, timeoutMilliseconds)), True)
            Return True
        End Function


        ''' <summary>
        ''' Render-target-view heap with FrameCount descriptors, one per back buffer, spaced
        ''' _rtvDescriptorSize apart.
        ''' </summary>
        Private _rtvHeap As ID3D12DescriptorHeap
        Private _rtvDescriptorSize As Integer
        ''' <summary>
        ''' Heap holding the single depth-stencil view. CreateOrResizeDepthBuffer rewrites it
        ''' whenever _depth is replaced.
        ''' </summary>
        Private _dsvHeap As ID3D12DescriptorHeap
        ''' <summary>
        ''' D32 depth buffer that matches the back-buffer size. PrepareSceneLighting compares
        ''' references to notice when it has been replaced and rebuilds the depth SRV.
        ''' </summary>
        Private _depth As ID3D12Resource
        ''' <summary>
        ''' Back buffers indexed by swap chain buffer number. ApplyPendingResize must release all of
        ''' them before ResizeBuffers and fetch them again afterwards.
        ''' </summary>
        Private ReadOnly _renderTargets(0 To FrameCount - 1) As ID3D12Resource
        ''' <summary>
        ''' One allocator per back buffer. An allocator is reset only after MoveToNextFrame has
        ''' waited for the fence value recorded for that slot, or after a full WaitForGpu.
        ''' </summary>
        Private ReadOnly _commandAllocators(0 To FrameCount - 1) As ID3D12CommandAllocator
        ''' <summary>
        ''' The one graphics command list, reused for frames, uploads, texture copies and captures.
        ''' Any code that records into it must hold _renderLock or otherwise be sure no frame is
        ''' being recorded.
        ''' </summary>
        Private _commandList As ID3D12GraphicsCommandList
        Private _fence As ID3D12Fence
        ''' <summary>
        ''' Last fence value signalled after each back buffer's work. MoveToNextFrame waits on the
        ''' entry of the buffer it is about to reuse.
        ''' </summary>
        Private _fenceValues() As ULong = New ULong(FrameCount - 1) {}
        ''' <summary>
        ''' Monotonic counter shared by WaitForGpu and MoveToNextFrame. Every signal takes a fresh
        ''' value, so a completed value of N means all work submitted up to that signal has
        ''' finished.
        ''' </summary>
        Private _nextFenceValue As ULong
        ''' <summary>
        ''' Auto-reset event handed to SetEventOnCompletion. It is closed in Dispose.
        ''' </summary>
        Private _fenceEvent As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' Index of the back buffer currently being recorded. It picks the allocator, the RTV slot,
        ''' the camera constant-buffer slot and the per-frame environment buffer.
        ''' </summary>
        Private _frameIndex As Integer = 0
        ''' <summary>
        ''' Created in Initialize and released in Dispose.
        ''' </summary>
        Private _upload As UploadRingBuffer
        Private _width, _height As Integer
        Private _rootSignature As ID3D12RootSignature
        Private _pso As ID3D12PipelineState
        Private _vb As ID3D12Resource
        Private _vbView As VertexBufferView
        ''' <summary>
        ''' Upper bound for every fence wait. When it runs out, WaitForGpu and MoveToNextFrame throw
        ''' TimeoutException instead of hanging the render thread.
        ''' </summary>
        Private Const FenceWaitTimeoutMs As UInteger = 2000UI
        ''' <summary>
        ''' Double buffering. It sizes the per-frame arrays, the swap chain, the RTV heap and the
        ''' two 256-byte camera slots in _gridCameraCB.
        ''' </summary>
        Private Const FrameCount As Integer = 2
        ''' <summary>
        ''' Latest requested size. Later requests overwrite earlier ones, so only the newest size is
        ''' applied.
        ''' </summary>
        Private _pendingResize As ResizeRequest

        ''' <summary>
        ''' Ordered list of passes that RenderTriangle executes. Passes are enabled or disabled here
        ''' to switch between grid view and model view.
        ''' </summary>
        Private ReadOnly _frameGraph As New FrameGraph.FrameGraph()
        Private _spritePso As ID3D12PipelineState
        Private _srvHeap As ID3D12DescriptorHeap
        Private _samplerHeap As ID3D12DescriptorHeap
        Private _spriteTexture As ID3D12Resource
        Private _spriteVB As ID3D12Resource
        Private _spriteIB As ID3D12Resource
        Private _spriteVBView As VertexBufferView
        Private _spriteIBView As IndexBufferView
        Private _scWaitable As IntPtr = IntPtr.Zero ' //Frame latency waitable — throttles CPU/GPU to vblank frame slots
        Private _meshPso As ID3D12PipelineState
        Private _modelVB As ID3D12Resource
        Private _modelIB As ID3D12Resource
        Private _modelVBView As VertexBufferView
        Private _modelIBView As IndexBufferView
        Private _modelIndexCount As Integer
        Private _modelPass As MeshPass
        Private _gizmoPass As GizmoPass
        Private _gizmoCB As ID3D12Resource
        Private _gridPass As GridPass
        Private _gridCameraCB As ID3D12Resource
        ''' <summary>
        ''' Cell size used to turn grid coordinates into world units in UpdateGridCamera.
        ''' SetGridPreview always sets it to 1.
        ''' </summary>
        Private _gridCellSize As Single = 1
        Private _gridLayerHeight As Single = 1
        ''' <summary>
        ''' Map dimensions in cells. UpdateGridCamera subtracts half of each so the map's centre
        ''' becomes the world origin.
        ''' </summary>
        Private _gridMapWidth As Integer = 0
        Private _gridMapHeight As Integer = 0
        ''' <summary>
        ''' Camera queued by QueueGridCamera. RenderTriangle takes and applies it once per frame.
        ''' </summary>
        Private _pendingGridCamera As GridCamera
        ''' <summary>
        ''' Grid-space camera last applied. ApplyPendingResize replays it so the projection picks up
        ''' the new aspect ratio.
        ''' </summary>
        Private _lastGridCamera As GridCamera
        Private _actorPass As GridPass
        Private _actorPso As ID3D12PipelineState
        Private _worldPso As ID3D12PipelineState
        ''' <summary>
        ''' Message of the last failed world build in SetGridPreview. It is cleared on the next
        ''' successful upload and left alone when the failing build had been cancelled.
        ''' </summary>
        Private _worldMaterialError As String = ""
        Private _worldGeometryRevision As Integer ' Counts each successful world-geometry upload
        ''' <summary>
        ''' Read with Volatile so callers on other threads can poll for a finished SetGridPreview
        ''' build.
        ''' </summary>
        Public ReadOnly Property WorldGeometryRevision As Integer
            Get
                Return Volatile.Read(_worldGeometryRevision)
            End Get
        End Property
        Public ReadOnly Property WorldMaterialError As String
            Get
                Return _worldMaterialError
            End Get
        End Property
        ''' <summary>
        ''' Actor batches built by QueueActors on the caller's thread. RenderTriangle takes them,
        ''' loads their textures and uploads them to _actorPass.
        ''' </summary>
        Private _pendingActorBatches As List(Of TexturedGridBatch)
        Private _reticleCB As ID3D12Resource
        Private _combatEffectsPass As CombatEffectsPass
        Private _weaponViewPass As WeaponViewPass
        Private _weaponTexturePath As String
        ''' <summary>
        ''' SRV index of the weapon texture, or 0 when there is none. It is reloaded only when the
        ''' weapon's texture path changes.
        ''' </summary>
        Private _weaponSrvIndex As Integer
        ''' <summary>
        ''' Latest frame from QueueCombatPresentation. _combatFrame keeps the last one taken, so
        ''' frames without a new submission redraw the previous state.
        ''' </summary>
        Private _pendingCombatFrame As CombatPresentationFrame
        Private _combatFrame As CombatPresentationFrame = CombatPresentationFrame.Empty
        ''' <summary>
        ''' Count of texture loads that returned index 0 in the latest actor upload. It is reset at
        ''' the start of each upload.
        ''' </summary>
        Private _actorTextureFailures As Integer
        Public ReadOnly Property ActorTextureFailures As Integer
            Get
                Return _actorTextureFailures
            End Get
        End Property

        ''' <summary>
        ''' At most one pending capture at a time. RenderTriangle removes it before doing any work,
        ''' so a failure anywhere in the frame can still complete it.
        ''' </summary>
        Private _pendingFrameCapture As TaskCompletionSource(Of CapturedFrame)

        ''' <summary>Schedules the next rendered frame for GPU readback.</summary>
        Public Function CaptureFrameAsync() As Task(Of CapturedFrame)
            ' RunContinuationsAsynchronously keeps awaiting code from running inline on the render
            ' thread while CaptureRenderedFrame still holds _renderLock.
            Dim capture = New TaskCompletionSource(Of CapturedFrame)(TaskCreationOptions.RunContinuationsAsynchronously)
            If _disposed Then Throw New ObjectDisposedException(NameOf(D3D12DeviceHost))
            If Not IsPipelineReady Then Throw New InvalidOperationException("The viewport pipeline is not ready for capture.")
            If Interlocked.CompareExchange(_pendingFrameCapture, capture, Nothing) IsNot Nothing Then
                Throw New InvalidOperationException("A frame capture is already pending.")
            End If
            ' Covers a Dispose that completes after the first disposed check but before this
            ' capture was published. In that case Dispose found the slot empty, so the capture is
            ' withdrawn here and faulted, and the task does not wait forever.
            If _disposed AndAlso ReferenceEquals(Interlocked.CompareExchange(_pendingFrameCapture, Nothing, capture), capture) Then
                capture.TrySetException(New ObjectDisposedException(NameOf(D3D12DeviceHost)))
            End If

            Return capture.Task
        End Function
        ''' <summary>
        ''' Maps texture keys to SRV indices. It is emptied together with _gridTextureResources when
        ''' ResetProjectContent resets _nextGridSrvIndex to 1.
        ''' </summary>
        Private ReadOnly _gridTextures As New Dictionary(Of String, Integer)
        Private ReadOnly _gridTextureResources As New List(Of ID3D12Resource)
        ''' <summary>
        ''' Starts at 1 because slot 0 of the SRV heap holds the sprite or fallback white texture,
        ''' and an index of 0 is read elsewhere as "no texture loaded".
        ''' </summary>
        Private _nextGridSrvIndex As Integer = 1
        ''' <summary>
        ''' Serialises frame recording, uploads, resizes and disposal around the shared command
        ''' list. Monitor locks are re-entrant, so nested calls such as UpdateGridCamera from
        ''' ApplyPendingResize do not deadlock.
        ''' </summary>
        Private ReadOnly _renderLock As New Object()
        Private _disposed As Boolean
        ''' <summary>
        ''' Token of the newest SetGridPreview build. Older builds compare their own token against
        ''' it and drop their results.
        ''' </summary>
        Private _gridBuildCts As CancellationTokenSource
        ''' <summary>
        ''' Nothing when the device does not expose ID3D12InfoQueue, in which case DebugMessages
        ''' returns an empty array.
        ''' </summary>
        Private _infoQueue As ID3D12InfoQueue

        ''' <summary>
        ''' Sends render diagnostics to RenderDiagnostics without a source.
        ''' </summary>
        Private Shared Sub DiagLog(msg As String)
            RenderDiagnostics.Write(Nothing, msg)
        End Sub

        ''' <summary>
        ''' Formats each stored debug-layer message as "severity id: description".
        ''' </summary>
        Public Function DebugMessages() As String()
            If _infoQueue Is Nothing Then Return Array.Empty(Of String)()
            Dim messages As New List(Of String)
            If _infoQueue.NumStoredMessages > 0UL Then
                For index As ULong = 0UL To _infoQueue.NumStoredMessages - 1UL
                    ' The stored count is checked again on every pass, so the loop stops early if
                    ' the queue empties while it is being read.
                    If _infoQueue.NumStoredMessages = 0UL Then Exit For
                    Dim entry = _infoQueue.GetMessage(index)
                    messages.Add($"{entry.Severity} {entry.Id}: {entry.Description}")
                Next
            End If
            Return messages.ToArray()
        End Function

        ''' <summary>
        ''' Must run before CreateSwapchain. It creates the factory, the adapter, the device, the
        ''' direct queue and the upload ring buffer.
        ''' </summary>
        Public Sub Initialize()
            Factory = Vortice.DXGI.DXGI.CreateDXGIFactory2(Of IDXGIFactory4)(False)
            Dim adapterIndex As UInteger = 0
            Dim queueDesc As CommandQueueDescription
            ' Walks adapters from index 0 and keeps the first one without the Software flag. Each
            ' rejected candidate is disposed before the next index is tried.
            Do
                Dim candidate As IDXGIAdapter1 = Nothing
                Dim result = Factory.EnumAdapters1(adapterIndex, candidate)
                If result.Failure OrElse candidate Is Nothing Then Exit Do
                If (candidate.Description1.Flags And AdapterFlags.Software) = AdapterFlags.None Then
                    Adapter = candidate
                    Exit Do
                End If
                candidate.Dispose()
                adapterIndex += 1UI
            Loop
            If Adapter Is Nothing Then
                Throw New Exception("No suitable hardware adapter found")
            End If
            PixCapture.EnsureLoaded(False)
            ' The D3D12 debug layer must be enabled before the device is created to have any
            ' effect, so the TALDANEX_D3D12_DEBUG=1 check comes here.
            If Environment.GetEnvironmentVariable("TALDANEX_D3D12_DEBUG") = "1" Then
                Dim debugInterface As ID3D12Debug = Nothing
                If Vortice.Direct3D12.D3D12.D3D12GetDebugInterface(Of ID3D12Debug)(debugInterface).Success AndAlso debugInterface IsNot Nothing Then
                    debugInterface.EnableDebugLayer()
                    debugInterface.Dispose()
                End If
            End If
            ' Throws if the adapter cannot create a feature level 12_0 device. Initialize then
            ' fails with no device set.
            Device = Vortice.Direct3D12.D3D12.D3D12CreateDevice(Of ID3D12Device)(Adapter, FeatureLevel.Level_12_0)
            _infoQueue = Device.QueryInterfaceOrNull(Of ID3D12InfoQueue)()
            queueDesc = New CommandQueueDescription(CommandListType.Direct, 0, CommandQueueFlags.None, 0UI)
            CmdQueue = Device.CreateCommandQueue(queueDesc)
            ' Created once per device and released in Dispose.
            _upload = New UploadRingBuffer(Device, 4194304)
        End Sub

        ''' <summary>
        ''' Needs Initialize to have run. It builds the swap chain, back-buffer RTVs, depth buffer,
        ''' per-frame allocators, command list, fence and fence event. Sizes below 1 are raised to
        ''' 1.
        ''' </summary>
        Public Sub CreateSwapchain(hwnd As IntPtr, width As Integer, height As Integer)
            Dim scDesc As New SwapChainDescription1()
            scDesc.BufferCount = FrameCount
            scDesc.Width = CUInt(Math.Max(1, width))
            scDesc.Height = CUInt(Math.Max(1, height))
            scDesc.Format = Format.R8G8B8A8_UNorm
            scDesc.BufferUsage = Usage.RenderTargetOutput
            scDesc.SwapEffect = SwapEffect.FlipDiscard
            scDesc.SampleDescription = New SampleDescription(1, 0)
            scDesc.Scaling = Scaling.Stretch
            scDesc.AlphaMode = AlphaMode.Ignore
            ' A frame-latency waitable swap chain lets WaitForFrameSlot block until the compositor
            ' can take another frame.
            scDesc.Flags = SwapChainFlags.FrameLatencyWaitableObject
            Using factory5 = Factory.QueryInterfaceOrNull(Of IDXGIFactory5)()
                ' Tearing needs IDXGIFactory5. A factory that lacks the interface leaves the flag
                ' False.
                _tearingSupported = factory5 IsNot Nothing AndAlso CBool(factory5.PresentAllowTearing)
            End Using
            If _tearingSupported Then
                scDesc.Flags = scDesc.Flags Or SwapChainFlags.AllowTearing
            End If
            ' The swap chain is created on CmdQueue, so presents follow the frame work submitted
            ' to that queue.
            Using swapChain1 = Factory.CreateSwapChainForHwnd(CmdQueue, hwnd, scDesc, Nothing, Nothing)
                SwapChain = swapChain1.QueryInterface(Of IDXGISwapChain3)()
            End Using
            ' Latency 1 means at most one frame is queued, so the waitable is signalled once per
            ' present.
            SwapChain.MaximumFrameLatency = 1
            _scWaitable = SwapChain.FrameLatencyWaitableObject
            ' A flip-model swap chain may not start at buffer 0, so the first frame begins at the
            ' index DXGI reports.
            _frameIndex = CInt(SwapChain.CurrentBackBufferIndex)
            _width = CInt(scDesc.Width)
            _height = CInt(scDesc.Height)
            Dim rtvHeapDesc = New DescriptorHeapDescription(DescriptorHeapType.RenderTargetView, FrameCount, DescriptorHeapFlags.None, 0UI)
            _rtvHeap = Device.CreateDescriptorHeap(rtvHeapDesc)
            _rtvDescriptorSize = CInt(Device.GetDescriptorHandleIncrementSize(DescriptorHeapType.RenderTargetView))
            Dim dsvHeapDesc = New DescriptorHeapDescription(DescriptorHeapType.DepthStencilView, 1, DescriptorHeapFlags.None, 0UI)
            _dsvHeap = Device.CreateDescriptorHeap(dsvHeapDesc)
            Dim rtvHandle = _rtvHeap.GetCPUDescriptorHandleForHeapStart()
            ' Each back buffer gets an RTV at heap start + i × _rtvDescriptorSize, which is the
            ' same offset RenderTriangle computes. For example, i = 1 with a 32-byte increment
            ' writes at offset 32.
            For i As Integer = 0 To FrameCount - 1
                _renderTargets(i) = SwapChain.GetBuffer(Of ID3D12Resource)(CUInt(i))
                Device.CreateRenderTargetView(_renderTargets(i), Nothing, rtvHandle)
                rtvHandle += _rtvDescriptorSize
                _commandAllocators(i) = Device.CreateCommandAllocator(CommandListType.Direct)
            Next
            CreateOrResizeDepthBuffer(_width, _height)
            ' The list is created open and closed straight away, because every user starts by
            ' calling Reset, and Reset requires a closed list.
            _commandList = Device.CreateCommandList(Of ID3D12GraphicsCommandList)(0UI, CommandListType.Direct, _commandAllocators(_frameIndex), Nothing)
            _commandList.Close()
            _fence = Device.CreateFence(0UL, FenceFlags.None)
            For i As Integer = 0 To FrameCount - 1
                _fenceValues(i) = 0UL
            Next
            ' Created last, after the fence, because WaitForGpu and MoveToNextFrame pass it to
            ' SetEventOnCompletion.
            _fenceEvent = CreateEventW(IntPtr.Zero, False, False, Nothing)
        End Sub

        ''' <summary>
        ''' Releases any existing depth buffer, then creates a new one with a typeless R32 format so
        ''' the same resource can be viewed as D32 depth here and as R32_Float SRV in
        ''' PrepareSceneLighting.
        ''' </summary>
        Private Sub CreateOrResizeDepthBuffer(width As Integer, height As Integer, Optional forceRelease As Boolean = False)
            If forceRelease AndAlso _depth IsNot Nothing Then
                _depth.Dispose()
                _depth = Nothing
            End If
            If _depth IsNot Nothing Then
                _depth.Dispose()
                _depth = Nothing
            End If
            ' If creation fails, _depth stays Nothing, no new depth view is written and the error
            ' reaches the caller.
            Dim depthDesc = ResourceDescription.Texture2D(Format.R32_Typeless, CUInt(Math.Max(1, width)), CUInt(Math.Max(1, height)), 1, 0)
            ' AllowDepthStencil is required for a resource that receives a DSV.
            depthDesc.Flags = ResourceFlags.AllowDepthStencil
            ' The optimised clear value matches the 1.0 depth clear in RenderClear and in the
            ' frame passes.
            Dim depthClear = New ClearValue(Format.D32_Float, 1.0F, 0)
            Dim heapProps = New HeapProperties(HeapType.Default)
            _depth = Device.CreateCommittedResource(heapProps, HeapFlags.None, depthDesc, ResourceStates.DepthWrite, depthClear)
            Dim dsvHandle = _dsvHeap.GetCPUDescriptorHandleForHeapStart()
            Dim dsvDesc As New DepthStencilViewDescription()
            dsvDesc.Format = Format.D32_Float
            dsvDesc.ViewDimension = DepthStencilViewDimension.Texture2D
            dsvDesc.Flags = DepthStencilViewFlags.None
            ' The DSV always goes in the single slot of _dsvHeap, so every holder of the heap's
            ' start handle sees the new buffer without any change.
            Device.CreateDepthStencilView(_depth, dsvDesc, dsvHandle)
        End Sub

        ''' <summary>
        ''' Same as RequestResize. It never touches the swap chain directly.
        ''' </summary>
        Public Sub Resize(width As Integer, height As Integer)
            RequestResize(width, height)
        End Sub

        ''' <summary>
        ''' Only stores the request, clamped to at least 1×1. The swap chain is resized on the
        ''' render thread at the start of the next RenderClear or RenderTriangle.
        ''' </summary>
        Public Sub RequestResize(width As Integer, height As Integer)
            Interlocked.Exchange(_pendingResize, New ResizeRequest(Math.Max(1, width), Math.Max(1, height)))
        End Sub

        ''' <summary>
        ''' Runs inside _renderLock before recording starts. If nothing is pending, or the size has
        ''' not changed, it returns without waiting on the GPU.
        ''' </summary>
        Private Sub ApplyPendingResize()
            If SwapChain Is Nothing Then Return
            ' Taking the request clears the slot, so each request is applied at most once. A newer
            ' RequestResize arriving meanwhile waits for the next frame.
            Dim request = Interlocked.Exchange(_pendingResize, Nothing)
            If request Is Nothing Then Return
            Dim newWidth = request.Width
            Dim newHeight = request.Height
            If newWidth = _width AndAlso newHeight = _height Then Return

            ' The GPU must be idle before the back buffers are released, because ResizeBuffers
            ' fails while any reference to them is still alive.
            WaitForGpu()
            ' Resetting the allocator and list drops the recorded commands that still point at the
            ' old back buffers.
            _commandAllocators(_frameIndex).Reset()
            _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
            _commandList.Close()
            For i As Integer = 0 To FrameCount - 1
                If _renderTargets(i) IsNot Nothing Then
                    _renderTargets(i).Dispose()
                    _renderTargets(i) = Nothing
                End If
            Next
            ' The existing flags are passed back in, which keeps the frame-latency waitable and
            ' tearing behaviour the swap chain was created with.
            Dim flags = SwapChain.Description1.Flags
            Dim result = SwapChain.ResizeBuffers(FrameCount, CUInt(newWidth), CUInt(newHeight), Format.R8G8B8A8_UNorm, flags)
            result.CheckError()
            ' The current buffer index can change after ResizeBuffers, so it is read again before
            ' any RTV handle is computed.
            _frameIndex = CInt(SwapChain.CurrentBackBufferIndex)
            _width = newWidth
            _height = newHeight
            Dim rtvHandle = _rtvHeap.GetCPUDescriptorHandleForHeapStart()
            For i As Integer = 0 To FrameCount - 1
                _renderTargets(i) = SwapChain.GetBuffer(Of ID3D12Resource)(CUInt(i))
                Device.CreateRenderTargetView(_renderTargets(i), Nothing, rtvHandle)
                rtvHandle += _rtvDescriptorSize
            Next
            CreateOrResizeDepthBuffer(_width, _height)
            ' The projection depends on _width and _height. Replaying the last grid camera
            ' rebuilds the constant buffer for the new aspect ratio, for example 1920/1080 ≈ 1.78.
            If _lastGridCamera IsNot Nothing Then
                UpdateGridCamera(_lastGridCamera)
            End If
        End Sub

        ''' <summary>
        ''' Minimal frame: it clears colour and depth, then presents with sync interval 0. It uses
        ''' the same allocator, fence and frame rotation as RenderTriangle, so the two can be mixed.
        ''' </summary>
        Public Sub RenderClear(Optional color As Color4 = Nothing)
            SyncLock _renderLock
                If _disposed Then Return
                If SwapChain Is Nothing Then Return
                ' A pending resize is applied before the allocator reset, so the RTV for
                ' _frameIndex refers to a back buffer that still exists.
                ApplyPendingResize()
                _commandAllocators(_frameIndex).Reset()
                _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                _commandList.ResourceBarrierTransition(_renderTargets(_frameIndex), ResourceStates.Present, ResourceStates.RenderTarget)
                Dim rtvHandle = _rtvHeap.GetCPUDescriptorHandleForHeapStart()
                rtvHandle += _frameIndex * _rtvDescriptorSize
                Dim dsvHandle = _dsvHeap.GetCPUDescriptorHandleForHeapStart()
                Dim clearColor = New Color4(0F, 0F, 0.3F, 1.0F)
                ' An all-zero colour, including the default Nothing, selects the built-in dark
                ' blue. As a result, transparent black (0,0,0,0) cannot be requested and becomes
                ' (0,0,0.3,1).
                If color.A <> 0F OrElse color.R <> 0F OrElse color.G <> 0F OrElse color.B <> 0F Then
                    clearColor = color
                End If
                Dim vp = New Viewport(0F, 0F, CSng(Math.Max(1, _width)), CSng(Math.Max(1, _height)))
                _commandList.RSSetViewport(vp)
                Dim scissorRect = New RectI(0, 0, Math.Max(1, _width), Math.Max(1, _height))
                _commandList.RSSetScissorRect(scissorRect)
                _commandList.OMSetRenderTargets(1, rtvHandle, dsvHandle)
                _commandList.ClearRenderTargetView(rtvHandle, clearColor)
                _commandList.ClearDepthStencilView(dsvHandle, ClearFlags.Depth, 1.0F, 0)
                _commandList.ResourceBarrierTransition(_renderTargets(_frameIndex), ResourceStates.RenderTarget, ResourceStates.Present)
                _commandList.Close()
                CmdQueue.ExecuteCommandList(_commandList)
                ' Present is followed by MoveToNextFrame, which signals the fence for this buffer
                ' and waits until the next buffer is free.
                SwapChain.Present(0, PresentFlags.None)
                MoveToNextFrame()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Copies bytes into a new default-heap buffer through a temporary upload buffer and waits
        ''' for the copy to finish. It returns Nothing for empty input or on any failure. It reuses
        ''' the current frame's allocator and the shared command list, so it must not run while a
        ''' frame is being recorded.
        ''' </summary>
        Private Function CreateDefaultBufferWithUpload(data As Byte()) As ID3D12Resource
            If data Is Nothing OrElse data.Length = 0 Then Return Nothing
            Try
                Dim defaultBuffer = Device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, ResourceDescription.Buffer(CULng(data.Length)), ResourceStates.CopyDest)
                Dim uploadBuffer As ID3D12Resource = Nothing
                Try
                    uploadBuffer = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(CULng(data.Length)), ResourceStates.GenericRead)
                    Dim mapped = uploadBuffer.Map(Of Byte)(0, data.Length)
                    data.AsSpan().CopyTo(mapped)
                    uploadBuffer.Unmap(0)
                    ' After this synchronous copy the GPU is idle, which lets the next frame reset
                    ' the same allocator without a further wait.
                    _commandAllocators(_frameIndex).Reset()
                    _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                    _commandList.CopyBufferRegion(defaultBuffer, 0UL, uploadBuffer, 0UL, CULng(data.Length))
                    _commandList.ResourceBarrierTransition(defaultBuffer, ResourceStates.CopyDest, ResourceStates.GenericRead)
                    _commandList.Close()
                    CmdQueue.ExecuteCommandList(_commandList)
                    ' The upload buffer cannot be released until the copy has run, so this wait
                    ' comes before the Finally block disposes it.
                    WaitForGpu()
                    Return defaultBuffer
                Catch
                    defaultBuffer.Dispose()
                    Throw
                Finally
                    uploadBuffer?.Dispose()
                End Try
            Catch
                ' Any failure, including an exception from WaitForGpu, ends up here and becomes a
                ' Nothing result that callers must check.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns an upload-heap buffer that the GPU reads directly. No copy is queued and no GPU
        ''' wait happens. Empty input or any failure gives Nothing. Grid and actor passes receive it
        ''' as their vertex and index buffer factory.
        ''' </summary>
        Private Function CreateUploadBuffer(data As Byte()) As ID3D12Resource
            If data Is Nothing OrElse data.Length = 0 Then Return Nothing
            Try
                Dim uploadBuffer = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(CULng(data.Length)), ResourceStates.GenericRead)
                Dim mapped = uploadBuffer.Map(Of Byte)(0, data.Length)
                data.AsSpan().CopyTo(mapped)
                uploadBuffer.Unmap(0)
                Return uploadBuffer
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds the unit quad shared by the sprite, gizmo and reticle passes. If an upload fails,
        ''' reading GPUVirtualAddress throws, and CreateBasicPipeline catches that and sets
        ''' _pipelineReady to False.
        ''' </summary>
        Private Sub CreateSpriteGeometry()

            ' Four vertices of (x, y, u, v), with x and y running from −0.5 to 0.5. The sprite
            ' vertex shader scales them by size and adds offset.
            Dim verts As Single() = {
        -0.5F, 0.5F, 0F, 0F,
        0.5F, 0.5F, 1F, 0F,
        0.5F, -0.5F, 1F, 1F,
        -0.5F, -0.5F, 0F, 1F
    }
            ' 16 floats × 4 bytes = 64 bytes. The view below uses a 16-byte stride, which gives 4
            ' vertices.
            Dim vb(verts.Length * 4 - 1) As Byte
            Buffer.BlockCopy(verts, 0, vb, 0, vb.Length)
            _spriteVB = CreateDefaultBufferWithUpload(vb)
            _spriteVBView = New VertexBufferView(_spriteVB.GPUVirtualAddress, CUInt(vb.Length), CUInt(16)) ' //4 floats × 4 bytes

            ' Two triangles, (0,1,2) and (0,2,3), make up the quad. Six 16-bit indices take 12
            ' bytes, matching R16_UInt.
            Dim idx As UShort() = {0US, 1US, 2US, 0US, 2US, 3US}
            Dim ib(idx.Length * 2 - 1) As Byte
            Buffer.BlockCopy(idx, 0, ib, 0, ib.Length)
            _spriteIB = CreateDefaultBufferWithUpload(ib)
            _spriteIBView = New IndexBufferView(_spriteIB.GPUVirtualAddress, CUInt(ib.Length), Format.R16_UInt)

        End Sub
        ''' <summary>
        ''' Decodes an image to RGBA8 off the lock, copies it into a new default-heap texture, and
        ''' replaces _spriteTexture. It then writes the texture's SRV to slot 0 of the SRV heap. It
        ''' returns False for a blank or missing path or on any failure.
        ''' </summary>
        Public Function LoadSpriteTextureFromFile(filePath As String) As Boolean
            Try
                If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                    Return False
                End If

                Using fs = File.OpenRead(filePath)
                    ' The image is forced to four components, so each source row is exactly width
                    ' × 4 bytes.
                    Dim img = ImageResult.FromStream(fs, ColorComponents.RedGreenBlueAlpha)
                    Dim w = img.Width
                    Dim h = img.Height
                    Dim rgba = img.Data

                    ' One mip level, so a single subresource footprint describes the whole copy.
                    Dim td = ResourceDescription.Texture2D(Format.R8G8B8A8_UNorm, CUInt(w), CUInt(h), 1, 1)
                    Dim beforeState = ResourceStates.CopyDest
                    Dim afterState = ResourceStates.NonPixelShaderResource Or ResourceStates.PixelShaderResource
                    Dim texture = Device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, td, beforeState)

                    Dim fp(0) As PlacedSubresourceFootPrint
                    Dim rows(0) As UInt32
                    Dim bytes(0) As UInt64
                    Dim totalBytes As UInt64 = 0
                    ' GetCopyableFootprints supplies the row pitch, which D3D12 aligns to 256
                    ' bytes. For a 100-pixel-wide image, each 400-byte source row lands in a
                    ' 512-byte slot.
                    Device.GetCopyableFootprints(td, 0, 1, 0, fp, rows, bytes, totalBytes)

                    Dim upload = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(totalBytes), ResourceStates.GenericRead)
                    Dim rowPitch As Integer = CInt(fp(0).Footprint.RowPitch)
                    ' The mapped span covers totalBytes, which includes the pitch padding, so
                    ' every destination offset r × rowPitch lies inside it.
                    Dim upSpan = upload.Map(Of Byte)(0, CInt(totalBytes))
                    Dim srcRow = w * 4
                    For r As Integer = 0 To CInt(rows(0)) - 1
                        Dim srcOff = r * srcRow
                        Dim dstOff = r * rowPitch
                        ' Copies row by row because the tightly packed source stride (srcRow)
                        ' differs from the padded upload stride (rowPitch).
                        rgba.AsSpan(srcOff, Math.Min(srcRow, rowPitch)).CopyTo(upSpan.Slice(dstOff, srcRow))
                    Next
                    upload.Unmap(0)

                    ' Only the GPU copy and the texture swap need the lock. Decoding and filling
                    ' the upload buffer happen before it, so a large image does not stall
                    ' rendering for the whole load.
                    SyncLock _renderLock
                        _commandAllocators(_frameIndex).Reset()
                        _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                        Dim src = New TextureCopyLocation(upload, fp(0))
                        Dim dst = New TextureCopyLocation(texture, 0)
                        _commandList.CopyTextureRegion(dst, 0, 0, 0, src, Nothing)
                        _commandList.ResourceBarrierTransition(texture, beforeState, afterState)
                        _commandList.Close()
                        CmdQueue.ExecuteCommandList(_commandList)
                        ' The copy must finish before the upload buffer is released and before the
                        ' old texture is disposed, because the GPU may still be reading the old
                        ' one.
                        WaitForGpu()
                        upload.Dispose()

                        ' The new texture replaces the previous sprite or fallback texture. Slot
                        ' 0's SRV is rewritten below so descriptor tables see the new resource.
                        If _spriteTexture IsNot Nothing Then _spriteTexture.Dispose()
                        _spriteTexture = texture
                        If _srvHeap IsNot Nothing Then
                            Dim srv = New ShaderResourceViewDescription With {
                    .Format = Format.R8G8B8A8_UNorm,
                    .ViewDimension = ShaderResourceViewDimension.Texture2D,
                    .Shader4ComponentMapping = ShaderComponentMapping.Default,
                    .Texture2D = New Texture2DShaderResourceView With {.MipLevels = 1}
                }
                            Device.CreateShaderResourceView(_spriteTexture, srv, _srvHeap.GetCPUDescriptorHandleForHeapStart())
                        End If
                    End SyncLock
                End Using

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A path containing ":/" that is not fully qualified is opened through AssetVfs. So
        ''' "pack:/wall.png" uses the VFS, while "C:/wall.png" is fully qualified and is read from
        ''' disk.
        ''' </summary>
        Private Function OpenGridTextureStream(path As String) As Stream

            ' Ordinal comparison keeps the ":/" test independent of the current culture.
            If path.Contains(":/", StringComparison.Ordinal) AndAlso Not IO.Path.IsPathFullyQualified(path) Then
                If AssetVfs Is Nothing Then Throw New FileNotFoundException($"No VFS is mounted for texture '{path}'.")
                Return AssetVfs.OpenRead(path)
            End If
            Return File.OpenRead(path)

        End Function

        ''' <summary>
        ''' Builds the lit mesh pipeline used by MeshPass. It does nothing if the pipeline already
        ''' exists. On failure it logs and leaves _meshPso as Nothing, and callers check for that
        ''' before creating a MeshPass.
        ''' </summary>
        Private Sub CreateMeshPipelineState()
            If _meshPso IsNot Nothing Then Return
            ' Both shaders read camera data from b0, which is root parameter 2 of
            ' _spriteRootSignature, and sample t0 and s0 through parameters 0 and 1.
            Try
                DiagLog("CreateMeshPipelineState: Starting mesh PSO creation")
                ' Minimal HLSL with lighting for 3D meshes
                Dim hlslVS = "cbuffer CameraData : register(b0) { float4x4 viewProj; float3 camPos; float pad; }; struct VSIn{ float3 pos:POSITION; float3 n:NORMAL; float2 uv:TEXCOORD; }; struct VSOut{ float4 pos:SV_Position; float3 normal:NORMAL; float2 uv:TEXCOORD; float3 worldPos:TEXCOORD1; }; VSOut main(VSIn i){ VSOut o; o.pos = mul(float4(i.pos, 1.0), viewProj); o.normal = i.n; o.uv = i.uv; o.worldPos=i.pos; return o; }"
                Dim hlslPS = "cbuffer CameraData:register(b0){float4x4 viewProj;float3 camPos;float pad;};Texture2D tex : register(t0); SamplerState smp : register(s0); struct PSIn{ float4 pos:SV_Position; float3 normal:NORMAL; float2 uv:TEXCOORD; float3 worldPos:TEXCOORD1; }; float4 main(PSIn i):SV_Target{ float4 texColor = tex.Sample(smp, i.uv); float3 n=normalize(i.normal);float3 ambient=lerp(float3(0.16,0.18,0.23),float3(0.32,0.37,0.43),saturate(n.y*0.5+0.5));float key=saturate(dot(n,normalize(float3(-0.45,0.85,-0.3))));float fill=saturate(dot(n,normalize(float3(0.6,0.3,0.7))));float3 toLamp=camPos+float3(0,0.2,0)-i.worldPos;float d2=max(dot(toLamp,toLamp),0.001);float lamp=saturate(dot(n,toLamp*rsqrt(d2)))/(1+0.18*d2);float3 light=ambient+key*float3(0.65,0.58,0.47)+fill*float3(0.12,0.18,0.25)+lamp*float3(0.75,0.65,0.5);float3 lit=texColor.rgb*light;lit=lit/(1+lit)*1.4;return float4(lit, texColor.a); }"

                DiagLog("CreateMeshPipelineState: Compiling shaders")
                ' Shaders are compiled at runtime from the inline HLSL. A compile error throws
                ' into the Catch below.
                Dim vsBytes = DxcShaderCompiler.Compile(hlslVS, "main", "vs_5_0")
                Dim psBytes = DxcShaderCompiler.Compile(hlslPS, "main", "ps_5_0")

                ' Full vertex stream: POSITION, NORMAL, TEXCOORD
                Dim inputElems = {
            New InputElementDescription("POSITION", 0, Format.R32G32B32_Float, 0, 0),
            New InputElementDescription("NORMAL", 0, Format.R32G32B32_Float, 12, 0),
            New InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 24, 0)
        }

                ' The POSITION, NORMAL and TEXCOORD offsets (0, 12 and 24) give a 32-byte vertex,
                ' which must match the stride ModelImporter reports in LoadModelFromFile.
                DiagLog("CreateMeshPipelineState: Creating PSO")
                Dim meshPsoDesc = New GraphicsPipelineStateDescription()
                meshPsoDesc.InputLayout = New InputLayoutDescription(inputElems)
                ' Uses the shared root signature so MeshPass can bind the gizmo constant buffer as
                ' the camera at b0.
                meshPsoDesc.RootSignature = _spriteRootSignature
                meshPsoDesc.VertexShader = vsBytes
                meshPsoDesc.PixelShader = psBytes
                meshPsoDesc.BlendState = BlendDescription.Opaque
                Dim rs = RasterizerDescription.CullNone  '' Disable culling for debugging visibility
                rs.CullMode = CullMode.None
                meshPsoDesc.RasterizerState = rs
                meshPsoDesc.DepthStencilState = DepthStencilDescription.Default
                ' All-ones sample mask. Together with a sample count of 1 it matches the
                ' single-sampled swap chain.
                meshPsoDesc.SampleMask = UInt32.MaxValue
                meshPsoDesc.PrimitiveTopologyType = PrimitiveTopologyType.Triangle
                ' Targets the R8G8B8A8 back buffer directly. There is no HDR variant, so model
                ' view always renders without the HDR path.
                meshPsoDesc.RenderTargetFormats = New Format() {Format.R8G8B8A8_UNorm}
                meshPsoDesc.DepthStencilFormat = Format.D32_Float
                meshPsoDesc.SampleDescription = New SampleDescription(1, 0)

                _meshPso = Device.CreateGraphicsPipelineState(meshPsoDesc)
                DiagLog("CreateMeshPipelineState: Successfully created mesh PSO")
            Catch ex As Exception
                DiagLog($"CreateMeshPipelineState error: {ex.Message}")
                DiagLog($"CreateMeshPipelineState stack trace: {ex.StackTrace}")
                _meshPso = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Builds two pipelines from one combined shader source: one for the back-buffer format and
        ''' one for the R16G16B16A16 HDR target. worldGeometry chooses the world entry points and a
        ''' shorter vertex layout. Errors propagate to CreateBasicPipeline.
        ''' </summary>
        Private Sub CreateActorPipelineState(Optional worldGeometry As Boolean = False)
            Dim source As String
            Dim inputElems As InputElementDescription()
            Dim psoDesc As GraphicsPipelineStateDescription
            ' The shader source is read from embedded resources. If a resource name is missing,
            ' GetManifestResourceStream returns Nothing and the StreamReader constructor throws.
            Using materialStream = GetType(D3D12DeviceHost).Assembly.GetManifestResourceStream("TaldaNex.ActorMaterials.hlsl")
                Using reader = New StreamReader(materialStream)
                    source = reader.ReadToEnd()
                End Using
            End Using
            Using lightingStream = GetType(D3D12DeviceHost).Assembly.GetManifestResourceStream("TaldaNex.SceneLighting.hlsl")
                Using reader = New StreamReader(lightingStream)
                    ' The order is environment code, then lighting code, then materials, so later
                    ' sections can call functions declared in earlier ones.
                    source = EnvironmentShader.Source() & Environment.NewLine & reader.ReadToEnd() & Environment.NewLine & source
                End Using
            End Using
            ' The full actor vertex is 60 bytes: position 0–11, normal 12–23, texcoord 24–31, RGBA
            ' colour 32–47 and a second normal 48–59.
            inputElems = {
                New InputElementDescription("POSITION", 0, Format.R32G32B32_Float, 0, 0),
                New InputElementDescription("NORMAL", 0, Format.R32G32B32_Float, 12, 0),
                New InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 24, 0),
                New InputElementDescription("COLOR", 0, Format.R32G32B32A32_Float, 32, 0),
                New InputElementDescription("NORMAL", 1, Format.R32G32B32_Float, 48, 0)
            }
            ' World geometry keeps only the first three elements, a 32-byte vertex, to match what
            ' GridMeshGenerator uploads through _gridPass.
            If worldGeometry Then
                inputElems = inputElems.Take(3).ToArray()
            End If
            ' The world and actor shaders are compiled from the same source, with VSWorld/PSWorld
            ' or VSMain/PSMain as entry points.
            psoDesc = New GraphicsPipelineStateDescription With {
                .InputLayout = New InputLayoutDescription(inputElems),
                .RootSignature = _spriteRootSignature,
                .VertexShader = DxcShaderCompiler.Compile(source, If(worldGeometry, "VSWorld", "VSMain"), "vs_5_0"),
                .PixelShader = DxcShaderCompiler.Compile(source, If(worldGeometry, "PSWorld", "PSMain"), "ps_5_0"),
                .BlendState = BlendDescription.Opaque,
                .RasterizerState = RasterizerDescription.CullNone,
                .DepthStencilState = DepthStencilDescription.Default,
                .SampleMask = UInteger.MaxValue,
                .PrimitiveTopologyType = PrimitiveTopologyType.Triangle,
                .RenderTargetFormats = New Format() {Format.R8G8B8A8_UNorm},
                .DepthStencilFormat = Format.D32_Float,
                .SampleDescription = New SampleDescription(1, 0)
            }
            ' World mode fills _worldPso and _worldHdrPso and returns, so a single call never
            ' touches the actor pipelines.
            If worldGeometry Then
                _worldPso = Device.CreateGraphicsPipelineState(psoDesc)
                ' The same description with the HDR target format gives the pipeline that
                ' PrepareSceneLighting installs as PipelineOverride on HDR frames.
                psoDesc.RenderTargetFormats = New Format() {Format.R16G16B16A16_Float}
                _worldHdrPso = Device.CreateGraphicsPipelineState(psoDesc)
                Return
            End If
            ' Actor mode creates the LDR and HDR pair for _actorPass.
            _actorPso = Device.CreateGraphicsPipelineState(psoDesc)
            psoDesc.RenderTargetFormats = New Format() {Format.R16G16B16A16_Float}
            _actorHdrPso = Device.CreateGraphicsPipelineState(psoDesc)
        End Sub

        ''' <summary>
        ''' Builds actor meshes on the caller's thread and leaves only the newest list for
        ''' RenderTriangle. Lists that were never taken are dropped when replaced.
        ''' </summary>
        Public Sub QueueActors(actors() As ActorVisual, mapWidth As Integer, mapHeight As Integer)
            Dim batches = ActorMeshBuilder.Build(actors, mapWidth, mapHeight)
            Interlocked.Exchange(_pendingActorBatches, batches)
        End Sub
        ''' <summary>
        ''' Returns the renderer to an empty project. It stops any world build, drops the model,
        ''' queued actors and combat frame, and clears the uploaded world and actor geometry and all
        ''' grid textures.
        ''' </summary>
        Public Sub ResetProjectContent()
            Dim uploadedBatches As List(Of TexturedGridBatch)

            SyncLock _renderLock
                If _disposed Then Return

                ' Cancelling the build and clearing the token means a build still running fails
                ' its ReferenceEquals check and will not upload old geometry.
                _gridBuildCts?.Cancel()
                _gridBuildCts = Nothing
                ' The model pass leaves the frame graph before its buffers are freed below.
                _frameGraph.Remove(_modelPass)
                _modelPass = Nothing
                Interlocked.Exchange(_pendingActorBatches, Nothing)
                Interlocked.Exchange(_pendingCombatFrame, Nothing)
                _combatFrame = CombatPresentationFrame.Empty
                _weaponTexturePath = Nothing
                _weaponSrvIndex = 0
                ' The GPU must finish any frame that still reads the model buffers or grid
                ' textures before they are disposed.
                WaitForGpu()
                _modelVB?.Dispose()
                _modelVB = Nothing
                _modelIB?.Dispose()
                _modelIB = Nothing
                ' Turns grid view back on in case a loaded model had switched it off.
                _frameGraph.SetEnabled(_gridPass, True)
                _frameGraph.SetEnabled(_actorPass, True)
                _frameGraph.SetEnabled(_gizmoPass, True)

                ' One empty list is uploaded to both passes, which replaces their geometry with
                ' nothing.
                uploadedBatches = New List(Of TexturedGridBatch)
                _gridPass?.UploadBatches(Device, AddressOf CreateUploadBuffer, AddressOf CreateUploadBuffer, uploadedBatches)
                _actorPass?.UploadBatches(Device, AddressOf CreateUploadBuffer, AddressOf CreateUploadBuffer, uploadedBatches)

                ' Texture SRV slots from 1 upward are reused after this. Slot 0, the sprite or
                ' fallback texture, stays.
                For Each resource In _gridTextureResources
                    resource.Dispose()
                Next
                _gridTextureResources.Clear()
                _gridTextures.Clear()
                _nextGridSrvIndex = 1
            End SyncLock

        End Sub

        ''' <summary>
        ''' Adds the combat effects pass once. The weapon view pass is created first, so it enters
        ''' the frame graph before the combat pass.
        ''' </summary>
        Public Sub EnableCombatEffects()
            If _combatEffectsPass IsNot Nothing Then Return
            EnsureWeaponViewPass()
            _combatEffectsPass = New CombatEffectsPass(Device, FrameCount)
            _frameGraph.Add(_combatEffectsPass)
        End Sub

        ''' <summary>
        ''' Nothing becomes CombatPresentationFrame.Empty, so a cleared presentation still reaches
        ''' the render thread as a change.
        ''' </summary>
        Public Sub QueueCombatPresentation(frame As CombatPresentationFrame)
            Interlocked.Exchange(_pendingCombatFrame, If(frame, CombatPresentationFrame.Empty))
        End Sub

        ''' <summary>
        ''' Shared by EnableCombatEffects and EnableAimReticle, so the weapon view pass is created
        ''' and added only once, whichever is called first.
        ''' </summary>
        Private Sub EnsureWeaponViewPass()
            If _weaponViewPass IsNot Nothing Then Return
            _weaponViewPass = New WeaponViewPass(Device, FrameCount, _srvHeap, _samplerHeap)
            _frameGraph.Add(_weaponViewPass)
        End Sub

        ''' <summary>
        ''' Adds the reticle sprite pass once, after making sure the weapon view pass exists. A
        ''' second call does nothing because _reticleCB is already set.
        ''' </summary>
        Public Sub EnableAimReticle()
            If _reticleCB IsNot Nothing Then Return
            EnsureWeaponViewPass()
            ' Constant buffers in D3D12 are sized in 256-byte units, so one 256-byte upload buffer
            ' holds the reticle's constants.
            _reticleCB = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(256UL), ResourceStates.GenericRead)
            ' Reuses the sprite quad, root signature and pipeline. The pass receives its own
            ' constant buffer and a size argument.
            _frameGraph.Add(New SpritePass(_spriteRootSignature, _spritePso, _srvHeap, _samplerHeap, _spriteVBView, _spriteIBView, _reticleCB, 0.006F))
        End Sub
        ''' <summary>
        ''' Copies the staged camera bytes into this frame's 256-byte slot of _gridCameraCB and
        ''' points both passes at that slot. Writing per frame keeps the CPU from overwriting
        ''' constants the GPU may still be reading for the other frame in flight.
        ''' </summary>
        Private Sub UploadGridCamera()
            If _gridCameraCB Is Nothing OrElse _gridCameraBytes Is Nothing Then Return

            ' With FrameCount 2, frame 0 writes at offset 0 and frame 1 at offset 256. Mapping up
            ' to 256 + 256 = 512 bytes exactly covers the buffer.
            Dim offset = CUInt(_frameIndex * 256)
            Dim mapped = _gridCameraCB.Map(Of Byte)(0, CInt(offset) + _gridCameraBytes.Length)
            _gridCameraBytes.AsSpan().CopyTo(mapped.Slice(CInt(offset)))
            _gridCameraCB.Unmap(0)

            ' The passes bind b0 at this offset, so the grid and actors share one camera per
            ' frame.
            _gridPass.CameraOffset = offset
            _actorPass.CameraOffset = offset
        End Sub

        ''' <summary>
        ''' Last 256-byte camera block built by UpdateCameraMatrix for the grid. It stays Nothing
        ''' until a grid camera arrives, and UploadGridCamera skips it until then.
        ''' </summary>
        Private _gridCameraBytes() As Byte
        ''' <summary>
        ''' View, projection and eye position from the most recent UpdateCameraMatrix call, whether
        ''' it came from the grid or the gizmo. Lighting, the environment, shadows and ray tracing
        ''' all read them.
        ''' </summary>
        Private _sceneView As Matrix4x4 = Matrix4x4.Identity
        Private _sceneProjection As Matrix4x4 = Matrix4x4.Identity
        Private _sceneCameraPosition As Numerics.Vector3
        ''' <summary>
        ''' Builds a row-major view × projection from a camera given in degrees. Grid Y becomes
        ''' world Z, and the camera's Z becomes world Y, which is the up axis. The grid buffer only
        ''' receives staged bytes; any other buffer is written at once. Errors are swallowed.
        ''' </summary>
        Private Sub UpdateCameraMatrix(camera As GridCamera, targetCB As ID3D12Resource)
            If targetCB Is Nothing OrElse camera Is Nothing Then Return

            Try
                Dim camX = camera.X
                Dim camY = camera.Y
                Dim camZ = camera.Z
                ' Converts degrees to radians. Yaw turns around the up axis and pitch tilts the
                ' view up or down.
                Dim yaw = camera.Yaw * Math.PI / 180.0
                Dim pitch = camera.Pitch * Math.PI / 180.0
                ' Spherical direction: yaw 0, pitch 0 gives (0,0,1); yaw 90 gives (1,0,0); pitch
                ' 45 gives (0, 0.71, 0.71) for yaw 0.
                Dim dirX = CSng(Math.Sin(yaw) * Math.Cos(pitch))
                Dim dirY = CSng(Math.Sin(pitch))
                Dim dirZ = CSng(Math.Cos(yaw) * Math.Cos(pitch))
                Dim lookX = camX + dirX
                ' The look target is the swizzled eye (X, Z, Y) plus the direction, so both points
                ' are in the same Y-up space.
                Dim lookY = camZ + dirY
                Dim lookZ = camY + dirZ

                ' With UnitY as up, a pitch of exactly ±90° would make the direction parallel to
                ' up, which is why RotateCamera clamps pitch to ±89.
                Dim viewMatrix = Matrix4x4.CreateLookAt(New Numerics.Vector3(camX, camZ, camY), New Numerics.Vector3(lookX, lookY, lookZ), Numerics.Vector3.UnitY)
                Dim aspect = CSng(_width) / CSng(Math.Max(1, _height))
                ' Vertical field of view in degrees with near and far planes at 0.1 and 1000. A
                ' zero height is raised to 1 so the aspect ratio cannot divide by zero.
                Dim projMatrix = Matrix4x4.CreatePerspectiveFieldOfView(CSng(camera.FieldOfView * Math.PI / 180.0), aspect, 0.1F, 1000.0F)
                ' With System.Numerics row vectors, view × projection matches the shaders'
                ' mul(float4(pos,1), viewProj).
                Dim viewProj = viewMatrix * projMatrix
                ' Saved for PrepareSceneLighting, PrepareEnvironment and PrepareRayTracing, which
                ' need the separate matrices and the eye.
                _sceneView = viewMatrix
                _sceneProjection = projMatrix
                _sceneCameraPosition = New Numerics.Vector3(camX, camZ, camY)
                DiagLog($"UpdateCameraMatrix: eye=({camX:F2},{camZ:F2},{camY:F2}) look=({lookX:F2},{lookY:F2},{lookZ:F2}) aspect={aspect:F2} fov={camera.FieldOfView:F0} size={_width}x{_height}")
                DiagLog($"  viewProj diag: M11={viewProj.M11:F4} M22={viewProj.M22:F4} M33={viewProj.M33:F4} M44={viewProj.M44:F4}")
                ' Only logs a warning. The matrix is still uploaded so the next good camera can
                ' replace it.
                If Single.IsNaN(viewProj.M11) OrElse Single.IsNaN(viewProj.M22) OrElse Single.IsInfinity(viewProj.M11) OrElse (viewProj.M11 = 0 AndAlso viewProj.M22 = 0) Then
                    DiagLog("  WARNING: viewProj matrix appears degenerate!")
                End If
                Dim camData(255) As Byte ' //pad to 256; viewProj + camera world position for lamp lighting

                Dim off = 0
                ' Writes the 16 matrix floats in row order to bytes 0–63, matching the viewProj
                ' layout in the shaders' cbuffer.
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M11), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M12), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M13), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M14), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M21), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M22), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M23), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M24), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M31), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M32), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M33), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M34), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M41), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M42), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M43), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(viewProj.M44), 0, camData, off, 4) : off += 4
                ' The world-space eye goes to bytes 64–75 as (X, Z, Y), which is the order the
                ' mesh shader's camPos lamp term reads.
                Buffer.BlockCopy(BitConverter.GetBytes(camX), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(camZ), 0, camData, off, 4) : off += 4
                Buffer.BlockCopy(BitConverter.GetBytes(camY), 0, camData, off, 4) : off += 4
                ' Byte 76 is the cbuffer's pad float. The rest of the 256 bytes stay zero.
                Buffer.BlockCopy(BitConverter.GetBytes(0.0F), 0, camData, off, 4)

                ' The grid buffer has two frame slots, so its bytes are only staged here and
                ' copied by UploadGridCamera during the frame. Writing now could change constants
                ' a frame in flight is still using.
                If Object.ReferenceEquals(targetCB, _gridCameraCB) Then
                    _gridCameraBytes = camData
                Else
                    ' Other targets, such as the gizmo constant buffer, have a single block and
                    ' are overwritten in place immediately.
                    Dim mapped = targetCB.Map(Of Byte)(0, camData.Length)
                    camData.AsSpan().CopyTo(mapped)
                    targetCB.Unmap(0)
                End If
            Catch ex As Exception
                ' //Ignore upload errors during resize
            End Try
        End Sub

        ''' <summary>
        ''' Full flush. It signals a fresh fence value and blocks until the GPU reaches it, throwing
        ''' TimeoutException after FenceWaitTimeoutMs. It returns at once before the fence or queue
        ''' exist.
        ''' </summary>
        Private Sub WaitForGpu()
            If _fence Is Nothing OrElse CmdQueue Is Nothing Then Return
            ' A new value for each call keeps the fence monotonic across WaitForGpu and
            ' MoveToNextFrame.
            _nextFenceValue += 1UL
            Dim fv = _nextFenceValue
            CmdQueue.Signal(_fence, fv).CheckError()
            ' When the GPU has already passed the value, no event is armed and nothing waits.
            If _fence.CompletedValue < fv Then
                _fence.SetEventOnCompletion(fv, _fenceEvent).CheckError()
                ' Any result other than 0 (WAIT_OBJECT_0), including a timeout, becomes an
                ' exception.
                If WaitForSingleObject(_fenceEvent, FenceWaitTimeoutMs) <> 0UI Then
                    Throw New TimeoutException("GPU fence wait did not complete.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Marks the work just submitted for this back buffer, then moves to the buffer DXGI will
        ''' hand out next. It waits only until that buffer's previous work is finished, so CPU and
        ''' GPU can overlap by up to one frame.
        ''' </summary>
        Private Sub MoveToNextFrame()
            _nextFenceValue += 1UL
            Dim fv = _nextFenceValue
            CmdQueue.Signal(_fence, fv).CheckError()
            ' Example: frame 0 submits with fence 7 and _fenceValues(0) = 7. Buffer 1's stored
            ' value is 6, so there is no wait once the GPU has completed 6.
            _fenceValues(_frameIndex) = fv
            ' After Present the swap chain reports the next back buffer. Its slot chooses the
            ' allocator and the constant-buffer slots reset next frame.
            _frameIndex = SwapChain.CurrentBackBufferIndex
            ' The allocator for that slot is reset right after this, so its last commands must
            ' have finished. This wait is what makes the reset legal.
            If _fence.CompletedValue < _fenceValues(_frameIndex) Then
                _fence.SetEventOnCompletion(_fenceValues(_frameIndex), _fenceEvent).CheckError()
                If WaitForSingleObject(_fenceEvent, FenceWaitTimeoutMs) <> 0UI Then
                    Throw New TimeoutException("Frame fence wait did not complete.")
                End If
            End If
        End Sub
        ''' <summary>
        ''' True only after CreateBasicPipeline ran to the end. CaptureFrameAsync refuses captures
        ''' while it is False.
        ''' </summary>
        Private _pipelineReady As Boolean = False
        ''' <summary>
        ''' Time spent recording the frame graph on the CPU, not time spent on the GPU.
        ''' </summary>
        Private _lastFrameTimeMs As Double
        Private _lastDrawCalls As Integer
        Private _lastPassCount As Integer
        Private _renderDiagTimer As DateTime = DateTime.MinValue ' //Heartbeat for diagnosing stale frames
        Private _pendingGridPasses As Integer ' //Set when user adds a map; cleared in RenderTriangle
        ''' <summary>
        ''' True once CreateSwapchain has set SwapChain on an initialised device.
        ''' </summary>
        Public ReadOnly Property IsSwapchainReady As Boolean
            Get
                Return SwapChain IsNot Nothing AndAlso Device IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Requires both a finished CreateBasicPipeline and a swap chain.
        ''' </summary>
        Public ReadOnly Property IsPipelineReady As Boolean
            Get
                Return _pipelineReady AndAlso IsSwapchainReady
            End Get
        End Property

        ''' <summary>
        ''' Needs CreateSwapchain, because the uploads it runs use the allocators and command list.
        ''' It builds the shared root signature, sprite pipeline and geometry, descriptor heaps,
        ''' camera buffers, world and actor pipelines and lighting. It also rebuilds the frame
        ''' graph. Any exception leaves _pipelineReady False.
        ''' </summary>
        Public Sub CreateBasicPipeline()
            If Device Is Nothing Then Return
            Try
                ' The range UInteger.MaxValue is the "append" offset, so each table starts at the
                ' descriptor handle passed when it is bound.
                Dim srvRange = New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 0, 0, UInteger.MaxValue, DescriptorRangeFlags.None)
                Dim samplerRange = New DescriptorRange1(DescriptorRangeType.Sampler, 1, 0, 0, UInteger.MaxValue, DescriptorRangeFlags.None)
                ' Root parameters by index: 0 t0 table, 1 s0 sampler table, 2 b0 (all stages), 3
                ' b1, 4–6 tables for t1–t3, 7 b2, 8–10 root SRVs t4–t6, 11 t7 table, 12 t8, 13 b3,
                ' 14–16 t9–t11 and 17 a two-SRV table for t12–t13. BindEnvironment depends on
                ' indices 13 to 17.
                Dim rootParams = New RootParameter1() {
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {srvRange}), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {samplerRange}), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ConstantBufferView, New RootDescriptor1(0, 0, RootDescriptorFlags.None), ShaderVisibility.All),
                    New RootParameter1(RootParameterType.ConstantBufferView, New RootDescriptor1(1, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 1, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 2, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 3, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ConstantBufferView, New RootDescriptor1(2, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(4, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(5, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(6, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 7, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(8, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ConstantBufferView, New RootDescriptor1(3, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(9, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(10, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(RootParameterType.ShaderResourceView, New RootDescriptor1(11, 0, RootDescriptorFlags.None), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 2, 12, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel)
                }
                ' A clamped linear sampler at s1 sits in the signature itself. The wrap sampler at
                ' s0 comes from _samplerHeap instead.
                Dim staticSampler = New StaticSamplerDescription(1, Filter.MinMagMipLinear, TextureAddressMode.Clamp, TextureAddressMode.Clamp, TextureAddressMode.Clamp, 0F, 1, ComparisonFunction.Never, StaticBorderColor.OpaqueBlack, 0F, Single.MaxValue, ShaderVisibility.Pixel, 0)
                ' AllowInputAssemblerInputLayout is required because the sprite, mesh, world and
                ' actor pipelines all read vertex buffers.
                Dim rootSigDesc = New RootSignatureDescription1(RootSignatureFlags.AllowInputAssemblerInputLayout, rootParams, New StaticSamplerDescription() {staticSampler})
                _spriteRootSignature = Device.CreateRootSignature(rootSigDesc)

                ' The sprite vertex shader places the quad in clip space as pos × size + offset
                ' from b0. For example, size 0.5 and offset (0,0) gives a quad reaching ±0.25.
                Dim spriteVS = "cbuffer CB:register(b0){float2 offset;float size;float pad;};struct V{float2 pos:POSITION;float2 uv:TEXCOORD;};struct O{float4 pos:SV_Position;float2 uv:TEXCOORD;};O main(V i){O o;o.pos=float4(i.pos*size+offset,0,1);o.uv=i.uv;return o;}"
                Dim spritePS = "Texture2D tex:register(t0);SamplerState smp:register(s0);struct I{float4 pos:SV_Position;float2 uv:TEXCOORD;};float4 main(I i):SV_Target{return tex.Sample(smp,i.uv);}"
                Dim vsBytes = DxcShaderCompiler.Compile(spriteVS, "main", "vs_5_0")
                Dim psBytes = DxcShaderCompiler.Compile(spritePS, "main", "ps_5_0")
                ' POSITION at offset 0 and TEXCOORD at offset 8 make the 16-byte stride used by
                ' _spriteVBView.
                Dim inputElems = {
                    New InputElementDescription("POSITION", 0, Format.R32G32_Float, 0, 0),
                    New InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 8, 0)
                }
                Dim spritePsoDesc = New GraphicsPipelineStateDescription()
                spritePsoDesc.InputLayout = New InputLayoutDescription(inputElems)
                spritePsoDesc.RootSignature = _spriteRootSignature
                spritePsoDesc.VertexShader = vsBytes
                spritePsoDesc.PixelShader = psBytes
                ' Alpha blending lets sprites and gizmos keep transparent texels over the scene.
                spritePsoDesc.BlendState = BlendDescription.AlphaBlend
                spritePsoDesc.RasterizerState = RasterizerDescription.CullNone
                ' No depth test, so sprites always draw over the geometry, but the DSV format is
                ' still declared to match the render pass.
                spritePsoDesc.DepthStencilState = DepthStencilDescription.None
                spritePsoDesc.SampleMask = UInteger.MaxValue
                spritePsoDesc.PrimitiveTopologyType = PrimitiveTopologyType.Triangle
                spritePsoDesc.RenderTargetFormats = New Format() {Format.R8G8B8A8_UNorm}
                spritePsoDesc.DepthStencilFormat = Format.D32_Float
                spritePsoDesc.SampleDescription = New SampleDescription(1, 0)
                _spritePso = Device.CreateGraphicsPipelineState(spritePsoDesc)

                ' The geometry is created before CreateFallbackTexture, but both use the command
                ' list synchronously, and neither needs the other's output.
                CreateSpriteGeometry()
                CreateFallbackTexture()

                ' The gizmo camera buffer is 256 bytes, one constant block. RotateCamera,
                ' MoveCamera and LoadModelFromFile overwrite it in place.
                Dim cbDesc = ResourceDescription.Buffer(256UL)
                _gizmoCB = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, cbDesc, ResourceStates.GenericRead)
                ' 512 bytes give the two 256-byte frame slots that UploadGridCamera writes into.
                _gridCameraCB = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(512UL), ResourceStates.GenericRead)
                ' Runs after the root signature exists. A mesh pipeline failure only disables
                ' model loading.
                CreateMeshPipelineState()

                ' The frame graph is rebuilt from scratch, so calling this again does not
                ' duplicate passes.
                _frameGraph.Clear()
                ' Passes are added in this order: clear, sky, world grid, actors, lighting
                ' resolve, then gizmos.
                _frameGraph.Add(New ClearPass(New Color4(0.035F, 0.055F, 0.085F, 1.0F)))
                DiagLog($"CreateBasicPipeline: _meshPso={_meshPso IsNot Nothing}, _srvHeap={_srvHeap IsNot Nothing}, _samplerHeap={_samplerHeap IsNot Nothing}, _gizmoCB={_gizmoCB IsNot Nothing}")
                If _meshPso Is Nothing Then
                    DiagLog("CreateBasicPipeline: WARNING — _meshPso is Nothing, grid rendering will be disabled")
                End If

                ' The descriptor increment is passed to both grid passes so they can turn an SRV
                ' index into a heap offset.
                Dim srvIncrement = Device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView)
                ' The world pipeline must exist before the GridPass that takes it is constructed.
                CreateActorPipelineState(True)
                ' The sky is drawn through a delegate pass before world geometry. DrawEnvironment
                ' itself only draws on HDR frames.
                _frameGraph.Add(New SceneResolvePass(AddressOf DrawEnvironment))
                _gridPass = New GridPass(_spriteRootSignature, _worldPso, _gridCameraCB, _srvHeap, _samplerHeap, CInt(srvIncrement), True)
                _frameGraph.Add(_gridPass)
                ' Actor pipelines are built just before the actor pass that needs them.
                CreateActorPipelineState(False)
                _actorPass = New GridPass(_spriteRootSignature, _actorPso, _gridCameraCB, _srvHeap, _samplerHeap, CInt(srvIncrement), True)
                _frameGraph.Add(_actorPass)
                ' Must follow creation of both grid passes, because it installs BindSceneLighting
                ' as their lighting binder.
                InitializeSceneLighting()
                _frameGraph.Add(New SceneResolvePass(AddressOf ResolveSceneLighting))

                ' Gizmos need the heaps and sprite quad. Without them the pipeline is still marked
                ' ready but has no gizmo pass, and the gizmo setters do nothing.
                If _srvHeap IsNot Nothing AndAlso _samplerHeap IsNot Nothing AndAlso _spriteVB IsNot Nothing Then
                    _gizmoPass = New GizmoPass(_spriteRootSignature, _spritePso, _srvHeap, _samplerHeap, _spriteVBView, _spriteIBView, _gizmoCB, Device)
                    _frameGraph.Add(_gizmoPass)
                End If

                ' Set only after every step above succeeded.
                _pipelineReady = True
                DiagLog("CreateBasicPipeline: success")
            Catch ex As Exception
                DiagLog($"CreateBasicPipeline error: {ex.Message}")
                _pipelineReady = False
            End Try
        End Sub

        ''' <summary>
        ''' Creates the shader-visible SRV and sampler heaps, then puts a 1×1 white texture at SRV
        ''' slot 0 so passes sampling an unset texture read white. A heap failure is logged and
        ''' leaves the heaps Nothing. A texture failure still keeps the heaps.
        ''' </summary>
        Private Sub CreateFallbackTexture()
            Try
                DiagLog("CreateFallbackTexture: creating SRV heap (1024 slots)")
                ' Math.Max(1040, 1048) evaluates to 1048 descriptors. BindEnvironment uses slot
                ' 1040 and PrepareSceneLighting uses slot 1019, so the heap must reach past both.
                Dim srvHeapDesc = New DescriptorHeapDescription(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView, CUInt(Math.Max(1040, 1048)), DescriptorHeapFlags.ShaderVisible, 0UI)
                _srvHeap = Device.CreateDescriptorHeap(srvHeapDesc)
                ' Writes the post processor's null history views into the new heap before any pass
                ' binds it.
                HdrPostProcessor.WriteNullHistoryViews(Device, _srvHeap)

                DiagLog("CreateFallbackTexture: creating sampler heap")
                ' One wrap-mode linear sampler at slot 0 of the sampler heap, bound through root
                ' parameter 1.
                Dim samplerHeapDesc = New DescriptorHeapDescription(DescriptorHeapType.Sampler, 1, DescriptorHeapFlags.ShaderVisible, 0UI)
                _samplerHeap = Device.CreateDescriptorHeap(samplerHeapDesc)
                Dim samplerDesc As New SamplerDescription()
                samplerDesc.Filter = Filter.MinMagMipLinear
                samplerDesc.AddressU = TextureAddressMode.Wrap
                samplerDesc.AddressV = TextureAddressMode.Wrap
                samplerDesc.AddressW = TextureAddressMode.Wrap
                samplerDesc.MaxAnisotropy = 1
                samplerDesc.ComparisonFunction = ComparisonFunction.Never
                samplerDesc.MinLOD = 0F
                samplerDesc.MaxLOD = Single.MaxValue
                Device.CreateSampler(samplerDesc, _samplerHeap.GetCPUDescriptorHandleForHeapStart())
                DiagLog($"CreateFallbackTexture: heaps created — srvHeap={_srvHeap IsNot Nothing}, samplerHeap={_samplerHeap IsNot Nothing}")

                Try
                    ' One white RGBA8 pixel in default memory, copied from an upload buffer.
                    Dim texDesc = ResourceDescription.Texture2D(Format.R8G8B8A8_UNorm, 1, 1, 1, 1)
                    _spriteTexture = Device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, texDesc, ResourceStates.CopyDest)
                    ' 256 bytes is enough for one footprint row, whose pitch D3D12 aligns to 256.
                    ' Only the first 4 bytes are written.
                    Dim uploadBuffer = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(256UL), ResourceStates.GenericRead)
                    Dim pixels = uploadBuffer.Map(Of Byte)(0, 4)
                    pixels(0) = 255
                    pixels(1) = 255
                    pixels(2) = 255
                    pixels(3) = 255
                    uploadBuffer.Unmap(0)

                    ' Same synchronous pattern as the other uploads: record, execute, WaitForGpu,
                    ' then release the upload buffer.
                    _commandAllocators(_frameIndex).Reset()
                    _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                    Dim footprints(0) As PlacedSubresourceFootPrint
                    Dim rowCounts(0) As UInteger
                    Dim rowSizes(0) As ULong
                    Dim totalBytes As ULong = 0
                    ' The footprint describes the upload buffer as a pitched 1×1 texture for
                    ' CopyTextureRegion.
                    Device.GetCopyableFootprints(texDesc, 0, 1, 0, footprints, rowCounts, rowSizes, totalBytes)
                    Dim src = New TextureCopyLocation(uploadBuffer, footprints(0))
                    Dim dst = New TextureCopyLocation(_spriteTexture, 0)
                    _commandList.CopyTextureRegion(dst, 0, 0, 0, src, Nothing)
                    _commandList.ResourceBarrierTransition(_spriteTexture, ResourceStates.CopyDest, ResourceStates.NonPixelShaderResource Or ResourceStates.PixelShaderResource)
                    _commandList.Close()
                    CmdQueue.ExecuteCommandList(_commandList)
                    WaitForGpu()
                    uploadBuffer.Dispose()

                    Dim srv = New ShaderResourceViewDescription With {
                        .Format = Format.R8G8B8A8_UNorm,
                        .ViewDimension = ShaderResourceViewDimension.Texture2D,
                        .Shader4ComponentMapping = ShaderComponentMapping.Default,
                        .Texture2D = New Texture2DShaderResourceView With {.MipLevels = 1}
                    }
                    ' The SRV goes to heap slot 0. LoadSpriteTextureFromFile overwrites the same
                    ' slot later.
                    Device.CreateShaderResourceView(_spriteTexture, srv, _srvHeap.GetCPUDescriptorHandleForHeapStart())
                    DiagLog("CreateFallbackTexture: fallback white texture created and SRV assigned to slot 0")
                Catch uploadError As Exception
                    DiagLog($"CreateFallbackTexture: texture upload failed (heaps are still valid): {uploadError.Message}")
                    DiagLog($"  StackTrace: {uploadError.StackTrace}")
                End Try
            Catch heapError As Exception
                DiagLog($"CreateFallbackTexture CRITICAL error (heaps not created): {heapError.Message}")
                DiagLog($"  StackTrace: {heapError.StackTrace}")
            End Try
        End Sub

        ''' <summary>
        ''' Records and presents one full frame. It first applies queued state (resize, grid-pass
        ''' switch, camera, actor batches, combat frame), then prepares lighting. It then runs the
        ''' frame graph, presents, advances the fence, releases retired buffers and serves any
        ''' pending capture.
        ''' </summary>
        Public Sub RenderTriangle()
            ' Timestamp taken before waiting for the lock, so FrameCallMilliseconds also counts
            ' time blocked behind uploads.
            _frameCallStart = Stopwatch.GetTimestamp()
            SyncLock _renderLock
                If _disposed Then Return
                If SwapChain Is Nothing OrElse _commandList Is Nothing Then Return

                ' The capture is removed before the Try, so any failure in this frame faults it
                ' instead of leaving it pending.
                Dim capture = Interlocked.Exchange(_pendingFrameCapture, Nothing)
                Try
                    ' Resize first, so every later step sees the final _width, _height and back
                    ' buffers.
                    ApplyPendingResize()
                    ApplyPendingGridPasses()

                    ' Only the newest queued camera is applied. UpdateGridCamera stages it into
                    ' _gridCameraBytes for UploadGridCamera below.
                    Dim camera = Interlocked.Exchange(_pendingGridCamera, Nothing)
                    If camera IsNot Nothing Then
                        UpdateGridCamera(camera)
                    End If

                    ' Textures are loaded before the upload so each batch carries valid SRV
                    ' indices.
                    Dim actorBatches = Interlocked.Exchange(_pendingActorBatches, Nothing)
                    If actorBatches IsNot Nothing Then
                        ' The failure count covers only this upload. For example, a PBR batch
                        ' whose base texture and normal map both return 0 adds 2.
                        _actorTextureFailures = 0
                        For Each batch In actorBatches
                            ' An index of 0 from LoadGridTexture counts as a failure and leaves
                            ' the batch using slot 0.
                            batch.SrvIndex = LoadGridTexture(batch.TexturePath, batch.TextureBytes)
                            If batch.Material IsNot Nothing AndAlso batch.Material.Shading = MaterialShading.Pbr Then
                                If batch.Material.NormalPath <> "" Then
                                    batch.NormalSrv = LoadGridTexture(batch.Material.NormalPath, Nothing)
                                End If
                                If batch.Material.MetallicRoughnessPath <> "" Then
                                    batch.MetallicRoughnessSrv = LoadGridTexture(batch.Material.MetallicRoughnessPath, Nothing)
                                End If
                                If batch.Material.OcclusionPath <> "" Then
                                    batch.OcclusionSrv = LoadGridTexture(batch.Material.OcclusionPath, Nothing)
                                End If
                                If batch.Material.NormalPath <> "" AndAlso batch.NormalSrv = 0 Then
                                    _actorTextureFailures += 1
                                End If
                                If batch.Material.MetallicRoughnessPath <> "" AndAlso batch.MetallicRoughnessSrv = 0 Then
                                    _actorTextureFailures += 1
                                End If
                                If batch.Material.OcclusionPath <> "" AndAlso batch.OcclusionSrv = 0 Then
                                    _actorTextureFailures += 1
                                End If
                            End If
                            ' The base texture is checked for every batch, PBR or not.
                            If batch.SrvIndex = 0 Then
                                _actorTextureFailures += 1
                            End If
                        Next
                        ' Uploads the new actor geometry. Buffers it replaces are released later
                        ' by FlushRetired.
                        _actorPass.UploadBatches(Device, AddressOf CreateUploadBuffer, AddressOf CreateUploadBuffer, actorBatches)
                    End If

                    ' A new combat frame replaces the kept one. If none arrived, the previous
                    ' frame is drawn again.
                    Dim combat = Interlocked.Exchange(_pendingCombatFrame, Nothing)
                    If combat IsNot Nothing Then
                        _combatFrame = combat
                    End If
                    ' The texture is reloaded only when the path changes. Changing to Nothing or
                    ' "" sets index 0 without loading anything.
                    Dim weaponPath = _combatFrame.Weapon?.TexturePath
                    If weaponPath <> _weaponTexturePath Then
                        _weaponTexturePath = weaponPath
                        _weaponSrvIndex = If(String.IsNullOrEmpty(weaponPath), 0, LoadGridTexture(weaponPath, Nothing))
                    End If

                    Dim utcNow = DateTime.UtcNow
                    ' Logs a heartbeat at most once every 3 seconds, using the previous frame's
                    ' draw and pass counts.
                    If (utcNow - _renderDiagTimer).TotalSeconds > 3.0 Then
                        _renderDiagTimer = utcNow
                        Dim hasData = If(_gridPass IsNot Nothing, _gridPass.HasValidData, False)
                        DiagLog($"RenderTriangle heartbeat: pipeline={_pipelineReady}, meshPso={_meshPso IsNot Nothing}, gridPass={_gridPass IsNot Nothing}, hasData={hasData}, drawCalls={_lastDrawCalls}, passes={_lastPassCount}, size={_width}x{_height}")
                    End If

                    ' Runs before the allocator reset because it may call WaitForGpu and rebuild
                    ' resources (post processor, shadows, environment), and those uploads record
                    ' on the same command list.
                    PrepareSceneLighting()

                    ' Safe only because MoveToNextFrame, at the end of the previous frame, waited
                    ' for this slot's fence.
                    _commandAllocators(_frameIndex).Reset()
                    _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                    _commandList.ResourceBarrierTransition(_renderTargets(_frameIndex), ResourceStates.Present, ResourceStates.RenderTarget)
                    Dim rtvHandle = _rtvHeap.GetCPUDescriptorHandleForHeapStart()
                    rtvHandle += _frameIndex * _rtvDescriptorSize
                    Dim dsvHandle = _dsvHeap.GetCPUDescriptorHandleForHeapStart()
                    ' Width and height are at least 1. Passes add to DrawCalls, which is saved
                    ' after execution.
                    Dim context = New RenderContext With {
                        .CommandList = _commandList,
                        .Rtv = rtvHandle,
                        .Dsv = dsvHandle,
                        .Width = Math.Max(1, _width),
                        .Height = Math.Max(1, _height),
                        .DrawCalls = 0
                    }
                    GpuMarkers.Begin(_commandList, "Frame")
                    ' Must run before any pass binds the camera, because it sets CameraOffset on
                    ' both grid passes.
                    UploadGridCamera()
                    ' Ray tracing, shadows and HDR setup are recorded here, ahead of the frame
                    ' graph, so the passes can consume their results.
                    BeginSceneLighting(context)
                    ' The weapon and combat passes receive per-frame data in their own frame slot
                    ' before Execute records them.
                    _weaponViewPass?.Prepare(_frameIndex, _combatFrame.Weapon, context.Width, context.Height, _weaponSrvIndex)
                    _combatEffectsPass?.Prepare(_frameIndex, _combatFrame, _lastGridCamera, context.Width, context.Height)

                    Dim recordTimer = Stopwatch.StartNew()
                    _frameGraph.Execute(context)
                    ' The GPU timer is started only on HDR frames in BeginSceneLighting, so it is
                    ' finished under the same condition.
                    If _hdrFrame Then
                        _gpuFrameTimer.Finish(_commandList, _frameIndex)
                    End If
                    recordTimer.Stop()
                    _lastFrameTimeMs = recordTimer.Elapsed.TotalMilliseconds
                    _lastDrawCalls = context.DrawCalls
                    _lastPassCount = _frameGraph.PassCount

                    ' Saved before MoveToNextFrame changes _frameIndex, so the capture reads the
                    ' buffer that was just presented.
                    Dim capturedIndex = _frameIndex
                    _commandList.ResourceBarrierTransition(_renderTargets(_frameIndex), ResourceStates.RenderTarget, ResourceStates.Present)
                    GpuMarkers.[End](_commandList)
                    GpuMarkers.FinishFrame(_commandList)
                    _commandList.Close()
                    CmdQueue.ExecuteCommandList(_commandList)

                    Dim presentStart = Stopwatch.GetTimestamp()
                    ' With VSync, sync interval 1 and no flags. Without it, interval 0, plus
                    ' AllowTearing when the swap chain supports it, because flip-model presents
                    ' need that flag to run uncapped.
                    SwapChain.Present(If(VSync, 1UI, 0UI), If(Not VSync AndAlso _tearingSupported, PresentFlags.AllowTearing, PresentFlags.None))
                    Dim presentEnd = Stopwatch.GetTimestamp()
                    ' Present time and fence-wait time are measured separately so a frame sample
                    ' shows whether the CPU waited on the compositor or on the GPU.
                    _presentMs = (presentEnd - presentStart) * 1000.0 / Stopwatch.Frequency
                    ' Signals this frame's fence and moves to the next back buffer, waiting if its
                    ' previous work is not done yet.
                    MoveToNextFrame()
                    _fenceMs = (Stopwatch.GetTimestamp() - presentEnd) * 1000.0 / Stopwatch.Frequency
                    RecordFrameSample()

                    ' Retired buffers may still be in use by the frame just submitted, so the GPU
                    ' must be idle before FlushRetired releases them.
                    If (_gridPass IsNot Nothing AndAlso _gridPass.HasRetiredBuffers) OrElse (_actorPass IsNot Nothing AndAlso _actorPass.HasRetiredBuffers) Then
                        WaitForGpu()
                    End If
                    _gridPass?.FlushRetired()
                    _actorPass?.FlushRetired()

                    ' The capture runs after Present on the buffer just shown.
                    ' CaptureRenderedFrame itself waits for the GPU first.
                    If capture IsNot Nothing Then
                        CaptureRenderedFrame(capturedIndex, capture)
                    End If
                Catch ex As Exception
                    ' The frame's error is reported to the capture task and then re-thrown to the
                    ' caller of RenderTriangle.
                    capture?.TrySetException(ex)
                    Throw
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Copies one back buffer into a readback buffer and completes the task with tightly packed
        ''' RGBA8 pixels. Any failure, including a size mismatch, faults the task instead of
        ''' throwing.
        ''' </summary>
        Private Sub CaptureRenderedFrame(index As Integer, completion As TaskCompletionSource(Of CapturedFrame))
            Try
                ' The frame must be finished, and the back buffer back in Present state, before it
                ' is copied.
                WaitForGpu()
                Dim footprints(0) As PlacedSubresourceFootPrint
                Dim rowCounts(0) As UInteger
                Dim rowSizes(0) As ULong
                Dim totalBytes As ULong
                ' Gives the readback layout. Rows are padded to a 256-byte pitch, so a 1000-pixel
                ' row of 4000 bytes occupies 4096.
                Device.GetCopyableFootprints(_renderTargets(index).Description, 0, 1, 0, footprints, rowCounts, rowSizes, totalBytes)
                ' Readback memory is CPU-readable, and the buffer is released when the Using block
                ' ends, after the copy has been waited on.
                Using readback = Device.CreateCommittedResource(New HeapProperties(HeapType.Readback), HeapFlags.None, ResourceDescription.Buffer(totalBytes), ResourceStates.CopyDest)
                    _commandAllocators(_frameIndex).Reset()
                    _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                    ' A back buffer outside rendering is in Present state. It is moved to
                    ' CopySource for the copy and returned to Present so the next frame's barrier
                    ' still holds.
                    _commandList.ResourceBarrierTransition(_renderTargets(index), ResourceStates.Present, ResourceStates.CopySource)
                    _commandList.CopyTextureRegion(New TextureCopyLocation(readback, footprints(0)), 0, 0, 0, New TextureCopyLocation(_renderTargets(index), 0), Nothing)
                    _commandList.ResourceBarrierTransition(_renderTargets(index), ResourceStates.CopySource, ResourceStates.Present)
                    _commandList.Close()
                    CmdQueue.ExecuteCommandList(_commandList)
                    WaitForGpu()

                    Dim frameWidth = CInt(footprints(0).Footprint.Width)
                    Dim frameHeight = CInt(footprints(0).Footprint.Height)
                    ' Stops a capture taken across a resize from being reported with dimensions
                    ' that do not match the renderer's size.
                    If frameWidth <> _width OrElse frameHeight <> _height Then
                        Throw New InvalidOperationException("Render size does not match the back buffer.")
                    End If
                    ' The output holds exactly width × height × 4 bytes with no row padding.
                    Dim pixels(frameWidth * frameHeight * 4 - 1) As Byte
                    Dim mapped = readback.Map(Of Byte)(0, CInt(totalBytes))
                    For row As Integer = 0 To frameHeight - 1
                        ' Each row starts at row × RowPitch in the readback buffer and at row ×
                        ' width × 4 in the output, which removes the padding.
                        mapped.Slice(row * CInt(footprints(0).Footprint.RowPitch), frameWidth * 4).CopyTo(pixels.AsSpan(row * frameWidth * 4, frameWidth * 4))
                    Next
                    readback.Unmap(0)
                    completion.TrySetResult(New CapturedFrame(frameWidth, frameHeight, pixels))
                End Using
            Catch ex As Exception
                completion.TrySetException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing until CreateBasicPipeline has created the gizmo pass.
        ''' </summary>
        Public Sub SetGizmoInstances(instances As List(Of GizmoPass.GizmoInstance))
            If _gizmoPass IsNot Nothing Then
                _gizmoPass.SetInstances(instances)
            End If
        End Sub

        ''' <summary>
        ''' Same as SetGizmoInstances, but passes plain 2D points. Ignored when there is no gizmo
        ''' pass.
        ''' </summary>
        Public Sub SetGizmoPoints(points As List(Of Drawing.PointF))
            If _gizmoPass IsNot Nothing Then
                _gizmoPass.SetInstances(points)
            End If
        End Sub

        ''' <summary>
        ''' Starts a background build of world meshes from a snapshot of the map, then uploads them
        ''' under _renderLock. A newer call cancels an older one, and only the newest build may
        ''' upload. On success it clears WorldMaterialError, bumps WorldGeometryRevision and applies
        ''' the map's camera or the override.
        ''' </summary>
        Public Sub SetGridPreview(map As GridMap, Optional cameraOverride As GridCamera = Nothing, Optional materialOverrides As IReadOnlyDictionary(Of String, MaterialComponent) = Nothing)
            If _disposed OrElse Device Is Nothing OrElse map Is Nothing Then
                DiagLog($"SetGridPreview: early exit — Device={Device IsNot Nothing}, map={map IsNot Nothing}")
                Return
            End If
            If _gridPass Is Nothing Then
                DiagLog("SetGridPreview: _gridPass is Nothing, cannot proceed")
                Return
            End If

            ' The grid passes are re-enabled from the next frame, before the build finishes, which
            ' moves the view away from a loaded model immediately.
            Interlocked.Exchange(_pendingGridPasses, 1)
            ' The previous build is cancelled and replaced. Its later ReferenceEquals check fails,
            ' so its results are thrown away.
            _gridBuildCts?.Cancel()
            Dim cts = New CancellationTokenSource()
            _gridBuildCts = cts
            Dim cellSize = 1.0F
            Dim layerHeight = 1.0F
            Dim mapWidth = map.Width
            Dim mapHeight = map.Height
            Dim camera = If(cameraOverride, map.Camera)
            ' Each layer's cell array is cloned, so edits the caller makes to the map during the
            ' build do not reach the background task.
            Dim previewMap = New GridMap(mapWidth, mapHeight)
            previewMap.Layers = map.Layers.Select(Function(layer) New GridLayer(layer.Name, layer.Width, layer.Height, layer.Z) With {.Cells = CType(layer.Cells.Clone(), Cell())}).ToList()
            DiagLog($"SetGridPreview: map={mapWidth}x{mapHeight}, layers={map.Layers.Count}, camera={camera IsNot Nothing}")

            ' Meshes and materials are built off the render thread. Only texture loading and the
            ' GPU upload take the lock.
            Task.Run(
                Sub()
                    Try
                        If cts.Token.IsCancellationRequested Then Return
                        ' Material overrides, when given, replace loading materials from AssetVfs.
                        Dim materials = If(materialOverrides, WorldMaterialAssets.LoadMap(AssetVfs, previewMap))
                        ' Always uses a cell size and layer height of 1, the same values committed
                        ' to _gridCellSize and _gridLayerHeight below.
                        Dim batches = GridMeshGenerator.BuildGroupedByTexture(previewMap, cellSize, layerHeight, materials, True)
                        If batches Is Nothing Then
                            batches = New List(Of TexturedGridBatch)
                        End If
                        DiagLog($"SetGridPreview: BuildGroupedByTexture returned {batches.Count} batch(es)")

                        ' Checks again under the lock: disposal, cancellation, or a newer build
                        ' replacing _gridBuildCts all drop this result.
                        SyncLock _renderLock
                            If _disposed Then Return
                            ' The identity check guards against a build that was replaced but not
                            ' yet cancelled when it reached the lock.
                            If cts.IsCancellationRequested OrElse Not ReferenceEquals(cts, _gridBuildCts) Then Return

                            ' Applies the pass switch again in case a model was loaded after this
                            ' build started.
                            ApplyPendingGridPasses()
                            _gridCellSize = cellSize
                            _gridLayerHeight = layerHeight
                            _gridMapWidth = mapWidth
                            _gridMapHeight = mapHeight

                            For Each batch In batches
                                If Not String.IsNullOrEmpty(batch.TexturePath) Then
                                    batch.SrvIndex = LoadGridTexture(batch.TexturePath, Nothing)
                                Else
                                    batch.SrvIndex = 0
                                End If
                                ' A missing world texture aborts the whole upload. The previous
                                ' geometry stays, and the message goes to WorldMaterialError.
                                If batch.TexturePath <> "" AndAlso batch.SrvIndex = 0 Then
                                    Throw New InvalidDataException("Unable to load world texture: " & batch.TexturePath)
                                End If
                                ' PBR batches always try all three maps. An empty path may return
                                ' 0, and only a non-empty path that returns 0 counts as an error.
                                If batch.Material IsNot Nothing AndAlso batch.Material.Shading = MaterialShading.Pbr Then
                                    batch.NormalSrv = LoadGridTexture(batch.Material.NormalPath, Nothing)
                                    batch.MetallicRoughnessSrv = LoadGridTexture(batch.Material.MetallicRoughnessPath, Nothing)
                                    batch.OcclusionSrv = LoadGridTexture(batch.Material.OcclusionPath, Nothing)
                                    If (batch.Material.NormalPath <> "" AndAlso batch.NormalSrv = 0) OrElse
                                       (batch.Material.MetallicRoughnessPath <> "" AndAlso batch.MetallicRoughnessSrv = 0) OrElse
                                       (batch.Material.OcclusionPath <> "" AndAlso batch.OcclusionSrv = 0) Then
                                        Throw New InvalidDataException("Unable to load world material maps.")
                                    End If
                                End If
                            Next

                            ' The new batches replace the world geometry. Replaced buffers are
                            ' released later by FlushRetired in RenderTriangle.
                            _gridPass.UploadBatches(Device, AddressOf CreateUploadBuffer, AddressOf CreateUploadBuffer, batches)
                            _worldMaterialError = ""
                            ' Incremented only after a successful upload, so pollers can tell that
                            ' a new world is on the GPU.
                            Interlocked.Increment(_worldGeometryRevision)
                            DiagLog($"SetGridPreview: UploadBatches complete, HasValidData={_gridPass.HasValidData}")
                            ' Applied under the lock after the map size has been committed, so the
                            ' camera is centred on the new map.
                            If camera IsNot Nothing Then
                                UpdateGridCamera(camera)
                            End If
                        End SyncLock
                        DiagLog("SetGridPreview: background task completed successfully")
                    Catch ex As OperationCanceledException
                    Catch ex As Exception
                        ' A cancelled build records no error, so an older build's failure cannot
                        ' overwrite the state of a newer one.
                        If Not cts.IsCancellationRequested Then
                            _worldMaterialError = ex.Message
                        End If
                        DiagLog($"SetGridPreview EXCEPTION: {ex.Message}")
                        DiagLog($"  StackTrace: {ex.StackTrace}")
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Converts a grid-space camera into world units centred on the map and stages its matrices
        ''' for the next frame. Calls made before the camera buffer exists, or after disposal, are
        ''' ignored.
        ''' </summary>
        Public Sub UpdateGridCamera(camera As GridCamera)
            If camera Is Nothing Then Return
            SyncLock _renderLock
                If _disposed Then Return
                If _gridCameraCB Is Nothing Then Return
                ' Kept in grid space so ApplyPendingResize can convert it again with the new
                ' aspect ratio.
                _lastGridCamera = camera
                Dim worldCamera As New GridCamera()
                ' Example: a 64×32 map with cell size 1 and camera at (32,16,2) gives world
                ' (0,0,2), the centre of the map at height 2.
                worldCamera.X = (camera.X - _gridMapWidth * 0.5F) * _gridCellSize
                worldCamera.Y = (camera.Y - _gridMapHeight * 0.5F) * _gridCellSize
                worldCamera.Z = camera.Z * _gridLayerHeight
                worldCamera.Yaw = camera.Yaw
                worldCamera.Pitch = camera.Pitch
                worldCamera.FieldOfView = camera.FieldOfView
                UpdateCameraMatrix(worldCamera, _gridCameraCB)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Applies a grid-view switch requested by SetGridPreview at most once: the model pass goes
        ''' off and the grid, actor and gizmo passes go on.
        ''' </summary>
        Private Sub ApplyPendingGridPasses()
            If Interlocked.Exchange(_pendingGridPasses, 0) <> 0 Then
                _frameGraph.SetEnabled(_modelPass, False)
                _frameGraph.SetEnabled(_gridPass, True)
                _frameGraph.SetEnabled(_actorPass, True)
                _frameGraph.SetEnabled(_gizmoPass, True)
            End If
        End Sub

        ''' <summary>
        ''' Free-look camera state for model view, changed by RotateCamera and MoveCamera and reset
        ''' by LoadModelFromFile. Angles are in degrees.
        ''' </summary>
        Private _cameraYaw As Single = 0
        Private _cameraPitch As Single = 0
        Private _cameraX As Single = 0
        Private _cameraY As Single = 0
        Private _cameraZ As Single = 0
        ''' <summary>
        ''' Stopwatch ticks at the start of RenderTriangle, before the lock.
        ''' </summary>
        Private _frameCallStart As Long
        Private _presentMs As Double
        Private _fenceMs As Double
        ''' <summary>
        ''' Bounded history of per-frame timings, guarded by its own lock so TakeFrameSamples does
        ''' not wait on rendering.
        ''' </summary>
        Private ReadOnly _frameSamples As New Queue(Of FrameSample)
        Private _framesPresented As Long

        ''' <summary>
        ''' Environment map last uploaded. PrepareEnvironment compares references to decide whether
        ''' to upload again.
        ''' </summary>
        Private _environmentSource As EnvironmentMap
        Private _environmentPixels As ID3D12Resource
        Private _environmentConstants As ID3D12Resource()
        Private _skyPipeline As ID3D12PipelineState
        ''' <summary>
        ''' 128 floats (512 bytes) of environment constants, matching each buffer in
        ''' _environmentConstants.
        ''' </summary>
        Private ReadOnly _environmentValues As Single() = New Single(127) {}
        Private _reflectionSource As ReflectionProbeSet
        Private _reflectionHeaders As ID3D12Resource
        Private _reflectionPixels As ID3D12Resource
        ''' <summary>
        ''' False until the first reflection upload, so the first PrepareEnvironment uploads even
        ''' when Reflections is Nothing.
        ''' </summary>
        Private _reflectionUploaded As Boolean
        Private _rayCapabilities As RayTracingCapabilities
        Private _rayEffects As RayEffectsRenderer
        Private _raySettings As RayEffectsSettings
        Private _rayWorldSource As TexturedGridBatch()
        Private _rayActorSource As TexturedGridBatch()
        Private _rayWorldGeometry As RayGeometry
        Private _rayActorGeometry As RayGeometry
        ''' <summary>
        ''' Eye position used for the last actor ray geometry build. When the camera moves, the
        ''' actor geometry is rebuilt.
        ''' </summary>
        Private _rayActorCamera As Numerics.Vector3
        Private _rayFrame As Boolean
        Private _rayFailure As String = ""
        ''' <summary>
        ''' Lighting revision at which ray tracing last failed. −1 matches no revision and allows an
        ''' immediate retry.
        ''' </summary>
        Private _rayFailureRevision As Integer = -1
        ''' <summary>
        ''' 1 when ray tracing is allowed, 0 when not. Accessed with Volatile because
        ''' SetRayTracingAllowed may run on another thread.
        ''' </summary>
        Private _rayAllowed As Integer = 1
        ''' <summary>
        ''' Active lighting description. PrepareSceneLighting replaces it with the one queued by
        ''' QueueLighting.
        ''' </summary>
        Private _sceneLighting As New SceneLighting()
        Private _pendingSceneLighting As SceneLighting
        Private _lightingGpu As LightingGpuState
        Private _shadowRenderer As ShadowRenderer
        Private _postProcessor As HdrPostProcessor
        Private _sceneDepthSource As ID3D12Resource
        Private _worldHdrPso As ID3D12PipelineState
        Private _actorHdrPso As ID3D12PipelineState
        ''' <summary>
        ''' True when this frame renders through the HDR lighting path. It is decided in
        ''' PrepareSceneLighting and read by every lighting step of the same frame.
        ''' </summary>
        Private _hdrFrame As Boolean
        Private _gpuFrameTimer As GpuFrameTimer
        Private _lightingRevision As Integer
        ''' <summary>
        ''' RTV of the swap chain buffer, saved before HDR setup. The lighting resolve writes its
        ''' final output there.
        ''' </summary>
        Private _sceneBackBuffer As CpuDescriptorHandle

        ''' <summary>
        ''' One frame's timings. FrameCallMilliseconds spans the whole RenderTriangle call up to the
        ''' sample, and FenceWaitMilliseconds the wait inside MoveToNextFrame.
        ''' </summary>
        Public Structure FrameSample
            Public Timestamp As Long
            Public GpuMilliseconds As Double
            Public CpuRecordMilliseconds As Double
            Public FrameCallMilliseconds As Double
            Public PresentMilliseconds As Double
            Public FenceWaitMilliseconds As Double
        End Structure
        ''' <summary>
        ''' Queues a camera for the next frame. Only the newest one is used, and Nothing is ignored.
        ''' </summary>
        Public Sub QueueGridCamera(camera As GridCamera)
            If camera Is Nothing Then Return
            Interlocked.Exchange(_pendingGridCamera, camera)
        End Sub

        ''' <summary>
        ''' Mouse deltas turn the model-view camera by 0.25° per unit. Pitch is clamped to ±89° so
        ''' the view direction never lines up with the up vector.
        ''' </summary>
        Public Sub RotateCamera(dx As Integer, dy As Integer)
            _cameraYaw += dx * 0.25F
            ' Example: pitch 88 with dy = 8 gives 90, which is clamped to 89.
            _cameraPitch = Math.Clamp(_cameraPitch + dy * 0.25F, -89.0F, 89.0F)
            Dim camera = New GridCamera(_cameraX, _cameraZ, _cameraY, _cameraYaw, _cameraPitch)
            UpdateCameraMatrix(camera, _gizmoCB)
        End Sub

        ''' <summary>
        ''' Moves the model-view camera relative to its yaw at 0.5 units per input unit, then
        ''' rewrites the gizmo constant buffer.
        ''' </summary>
        Public Sub MoveCamera(forward As Single, right As Single, up As Single)
            Dim yawRad = CSng(_cameraYaw * Math.PI / 180.0)
            ' At yaw 0, forward moves along _cameraZ and right along _cameraX. At yaw 90, forward
            ' = 1 adds 0.5 to _cameraX instead.
            _cameraX += CSng(Math.Sin(yawRad) * forward + Math.Cos(yawRad) * right) * 0.5F
            _cameraZ += CSng(Math.Cos(yawRad) * forward - Math.Sin(yawRad) * right) * 0.5F
            _cameraY += up * 0.5F
            Dim camera = New GridCamera(_cameraX, _cameraZ, _cameraY, _cameraYaw, _cameraPitch)
            UpdateCameraMatrix(camera, _gizmoCB)
        End Sub

        ''' <summary>
        ''' Imports a mesh, uploads it, and switches the frame graph to model view with the camera
        ''' placed in front of the mesh. It returns False for a missing file, an empty mesh, a
        ''' failed upload or an exception.
        ''' </summary>
        Public Function LoadModelFromFile(path As String) As Boolean
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return False
            Try
                Dim mesh = Engine.Assets.ModelImporter.LoadMesh(path)
                ' Importing happens before the lock, so a slow parse does not block rendering.
                If mesh Is Nothing OrElse mesh.IndexCount = 0 Then Return False

                SyncLock _renderLock
                    If _disposed Then Return False
                    ' Earlier frames may still read the old model buffers, so the GPU must finish
                    ' before they are disposed.
                    WaitForGpu()
                    _frameGraph.Remove(_modelPass)
                    _modelPass = Nothing
                    _modelVB?.Dispose()
                    _modelIB?.Dispose()
                    _modelVB = CreateDefaultBufferWithUpload(mesh.VertexBytes)
                    _modelIB = CreateDefaultBufferWithUpload(mesh.IndexBytes)
                    ' When either upload fails, the method returns False with no model pass,
                    ' leaving the frame graph in its current view.
                    If _modelVB Is Nothing OrElse _modelIB Is Nothing Then Return False

                    _modelVBView = New VertexBufferView(_modelVB.GPUVirtualAddress, CUInt(mesh.VertexBytes.Length), CUInt(mesh.Stride))
                    ' Indices are read as 16-bit, so meshes are limited to the vertex range a
                    ' UShort can address.
                    _modelIBView = New IndexBufferView(_modelIB.GPUVirtualAddress, CUInt(mesh.IndexBytes.Length), Format.R16_UInt)
                    _modelIndexCount = mesh.IndexCount
                    ' The mesh pipeline is created on demand here. If that fails, the buffers stay
                    ' uploaded but no pass is added, and the method still returns True.
                    CreateMeshPipelineState()

                    ' Model view turns off the grid, actor and gizmo passes. SetGridPreview and
                    ' ResetProjectContent turn them back on.
                    If _meshPso IsNot Nothing AndAlso _spriteRootSignature IsNot Nothing Then
                        _modelPass = New MeshPass(_spriteRootSignature, _meshPso, _modelVBView, _modelIBView, _modelIndexCount, _gizmoCB, _srvHeap, _samplerHeap)
                        _frameGraph.Add(_modelPass)
                        _frameGraph.SetEnabled(_gridPass, False)
                        _frameGraph.SetEnabled(_actorPass, False)
                        _frameGraph.SetEnabled(_gizmoPass, False)
                        _cameraYaw = 0
                        _cameraPitch = 0
                        _cameraX = mesh.Center.X
                        _cameraY = mesh.Center.Y
                        ' The camera is placed 2.5 bounding radii in front of the mesh centre,
                        ' facing it with yaw 0. A radius of 2 puts it 5 units away.
                        _cameraZ = mesh.Center.Z - mesh.Radius * 2.5F
                        Dim camera = New GridCamera(_cameraX, _cameraZ, _cameraY, _cameraYaw, _cameraPitch)
                        UpdateCameraMatrix(camera, _gizmoCB)
                    End If
                End SyncLock
                ' True means the mesh reached the GPU, whether or not a pass could be built for
                ' it.
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Incremented once per presented RenderTriangle frame and read atomically from other
        ''' threads.
        ''' </summary>
        Public ReadOnly Property FramesPresented As Long
            Get
                Return Interlocked.Read(_framesPresented)
            End Get
        End Property

        Public ReadOnly Property RenderWidth As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property RenderHeight As Integer
            Get
                Return _height
            End Get
        End Property

        ''' <summary>
        ''' Records one sample per presented frame. When 4096 samples are held, the oldest is
        ''' dropped first, so the queue never grows past that.
        ''' </summary>
        Private Sub RecordFrameSample()
            Interlocked.Increment(_framesPresented)
            SyncLock _frameSamples
                ' Checked before enqueueing, so 4096 is the maximum held between calls to
                ' TakeFrameSamples.
                If _frameSamples.Count = 4096 Then
                    _frameSamples.Dequeue()
                End If
                Dim sampleTime = Stopwatch.GetTimestamp()
                _frameSamples.Enqueue(New FrameSample With {
                    .Timestamp = sampleTime,
                    .GpuMilliseconds = GpuFrameMilliseconds,
                    .CpuRecordMilliseconds = _lastFrameTimeMs,
                    .FrameCallMilliseconds = (sampleTime - _frameCallStart) * 1000.0 / Stopwatch.Frequency,
                    .PresentMilliseconds = _presentMs,
                    .FenceWaitMilliseconds = _fenceMs
                })
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the DXGI present count, sync refresh count and QPC time. It gives Nothing when
        ''' there is no swap chain or when GetFrameStatistics fails.
        ''' </summary>
        Public Function PresentStatistics() As (UInteger, UInteger, Long)?
            SyncLock _renderLock
                If SwapChain Is Nothing Then Return Nothing
                Dim stats As FrameStatistics
                If SwapChain.GetFrameStatistics(stats).Failure Then Return Nothing
                Return (stats.PresentCount, stats.SyncRefreshCount, stats.SyncQPCTime)
            End SyncLock
        End Function

        ''' <summary>
        ''' Drains the queue: each sample is returned once, and a following call returns only
        ''' samples recorded after this one.
        ''' </summary>
        Public Function TakeFrameSamples() As FrameSample()
            SyncLock _frameSamples
                Dim samples = _frameSamples.ToArray()
                _frameSamples.Clear()
                Return samples
            End SyncLock
        End Function

        Public ReadOnly Property LastFrameDrawCalls As Integer
            Get
                Return _lastDrawCalls
            End Get
        End Property

        Public ReadOnly Property LastFrameTimeMs As Double
            Get
                Return _lastFrameTimeMs
            End Get
        End Property

        Public ReadOnly Property LastFramePassCount As Integer
            Get
                Return _lastPassCount
            End Get
        End Property

        Public ReadOnly Property BackbufferWidth As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property BackbufferHeight As Integer
            Get
                Return _height
            End Get
        End Property

        ''' <summary>
        ''' Any exception while reading the adapter description is swallowed and reported as an
        ''' empty name.
        ''' </summary>
        Public ReadOnly Property AdapterName As String
            Get
                Try
                    If Adapter IsNot Nothing Then
                        Return Adapter.Description1.Description
                    End If
                Catch
                End Try
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Marks the host disposed under the lock, so render and upload calls that arrive later
        ''' return at once. It fails any pending capture, waits for the GPU while ignoring errors,
        ''' then releases resources with the device-level objects last.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _renderLock
                If _disposed Then Return
                ' Set inside the lock, so a frame already running finishes before this point and
                ' later frames see the flag.
                _disposed = True
                _gridBuildCts?.Cancel()
                ' The pending capture is faulted here because no later frame will ever serve it.
                Dim capture = Interlocked.Exchange(_pendingFrameCapture, Nothing)
                If capture IsNot Nothing Then
                    capture.TrySetException(New ObjectDisposedException(NameOf(D3D12DeviceHost)))
                End If
            End SyncLock

            ' A failed or timed-out wait must not stop the releases below, so its exception is
            ' ignored.
            Try
                WaitForGpu()
            Catch
            End Try

            ' Passes and pipelines go first, before the heaps and buffers they refer to, and the
            ' device, adapter and factory go last.
            _gridPass?.Dispose()
            _actorPass?.Dispose()
            _actorPso?.Dispose()
            DisposeSceneLighting()
            _worldPso?.Dispose()
            _reticleCB?.Dispose()
            _weaponViewPass?.Dispose()
            _combatEffectsPass?.Dispose()
            For Each resource In _gridTextureResources
                Try
                    resource?.Dispose()
                Catch
                End Try
            Next
            _gridTextureResources.Clear()
            _gridCameraCB?.Dispose()
            _gizmoCB?.Dispose()
            _modelVB?.Dispose()
            _modelIB?.Dispose()
            _spriteVB?.Dispose()
            _spriteIB?.Dispose()
            _spriteTexture?.Dispose()
            _meshPso?.Dispose()
            _spritePso?.Dispose()
            _pso?.Dispose()
            _rootSignature?.Dispose()
            _spriteRootSignature?.Dispose()
            _srvHeap?.Dispose()
            _samplerHeap?.Dispose()
            _vb?.Dispose()
            _depth?.Dispose()
            _dsvHeap?.Dispose()
            ' The fence is released before its event handle is closed, so no pending completion
            ' can target a closed handle.
            _fence?.Dispose()
            If _fenceEvent <> IntPtr.Zero Then
                CloseHandle(_fenceEvent)
                _fenceEvent = IntPtr.Zero
            End If
            _upload?.Dispose()
            For Each allocator In _commandAllocators
                allocator?.Dispose()
            Next
            _commandList?.Dispose()
            For Each target In _renderTargets
                target?.Dispose()
            Next
            _rtvHeap?.Dispose()
            ' Swapping in IntPtr.Zero stops WaitForFrameSlot from waiting on a handle that has
            ' been closed.
            Dim waitable = Interlocked.Exchange(_scWaitable, IntPtr.Zero)
            If waitable <> IntPtr.Zero Then CloseHandle(waitable)
            ' The swap chain is released before the queue it was created on, and the queue before
            ' the device.
            SwapChain?.Dispose()
            CmdQueue?.Dispose()
            Device?.Dispose()
            Adapter?.Dispose()
            Factory?.Dispose()
        End Sub

        ''' <summary>
        ''' Creates placeholder environment and reflection buffers and the per-frame constant
        ''' buffers, so root SRVs 14 to 16 and CBV 13 always point at real memory. It also creates
        ''' the sky pipeline, which renders to the HDR target.
        ''' </summary>
        Private Sub InitializeEnvironment()
            ' A 64-byte zeroed header buffer and 16-byte pixel buffers stand in until
            ' PrepareEnvironment uploads real data.
            _reflectionHeaders = CreateDefaultBufferWithUpload(New Byte(63) {})
            _reflectionPixels = CreateDefaultBufferWithUpload(New Byte(15) {})
            ' One 512-byte upload buffer per frame, so writing this frame's constants never
            ' changes the ones a frame in flight is reading.
            _environmentConstants = New ID3D12Resource(FrameCount - 1) {}
            For i As Integer = 0 To FrameCount - 1
                _environmentConstants(i) = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(512UL), ResourceStates.GenericRead)
            Next
            _environmentPixels = CreateDefaultBufferWithUpload(New Byte(15) {})
            Dim source = EnvironmentShader.Source()
            ' The sky pipeline has no input layout and no depth. DrawEnvironment draws it as three
            ' generated vertices.
            _skyPipeline = Device.CreateGraphicsPipelineState(New GraphicsPipelineStateDescription With {
                .RootSignature = _spriteRootSignature,
                .VertexShader = DxcShaderCompiler.Compile(source, "VSSky", "vs_5_0"),
                .PixelShader = DxcShaderCompiler.Compile(source, "PSSky", "ps_5_0"),
                .BlendState = BlendDescription.Opaque,
                .RasterizerState = RasterizerDescription.CullNone,
                .DepthStencilState = DepthStencilDescription.None,
                .SampleMask = UInteger.MaxValue,
                .PrimitiveTopologyType = PrimitiveTopologyType.Triangle,
                .RenderTargetFormats = New Format() {Format.R16G16B16A16_Float},
                .SampleDescription = New SampleDescription(1, 0)
            })
        End Sub

        ''' <summary>
        ''' Uploads the environment map and reflection probes when their objects change, then fills
        ''' and writes this frame's 128 environment constants. On non-HDR frames, or with no
        ''' environment map, the constants are all zero.
        ''' </summary>
        Private Sub PrepareEnvironment()
            Dim envMap = _sceneLighting.Environment
            Dim settings = _sceneLighting.Settings
            Dim reflections As ReflectionProbeSet

            ' The check is by reference, so changing the pixels inside the same EnvironmentMap
            ' object does not trigger a new upload.
            If Not ReferenceEquals(envMap, _environmentSource) Then
                ' The old buffer may still be bound by a frame in flight, so the GPU must finish
                ' before it is replaced and disposed.
                WaitForGpu()
                ' A missing map uploads a 16-byte zero buffer so root SRV 14 stays valid.
                Dim pixelBytes = If(envMap Is Nothing, New Byte(15) {}, MemoryMarshal.AsBytes(envMap.Pixels.AsSpan()).ToArray())
                Dim uploadedPixels = CreateDefaultBufferWithUpload(pixelBytes)
                If uploadedPixels Is Nothing Then
                    Throw New InvalidOperationException("Unable to upload HDR environment.")
                End If
                _environmentPixels?.Dispose()
                _environmentPixels = uploadedPixels
                _environmentSource = envMap
            End If

            reflections = _sceneLighting.Reflections
            ' Reflections upload on the first call even when Nothing, and again whenever the probe
            ' set object changes.
            If Not ReferenceEquals(reflections, _reflectionSource) OrElse Not _reflectionUploaded Then
                WaitForGpu()
                Dim headerBytes = If(reflections Is Nothing, New Byte(63) {}, MemoryMarshal.AsBytes(reflections.GpuHeaders().AsSpan()).ToArray())
                Dim probeBytes = If(reflections Is Nothing, New Byte(15) {}, MemoryMarshal.AsBytes(reflections.GpuPixels().AsSpan()).ToArray())
                Dim headers = CreateDefaultBufferWithUpload(headerBytes)
                Dim probePixels = CreateDefaultBufferWithUpload(probeBytes)
                If headers Is Nothing OrElse probePixels Is Nothing Then
                    Throw New InvalidOperationException("Unable to upload reflection probes.")
                End If
                _reflectionHeaders?.Dispose()
                _reflectionPixels?.Dispose()
                _reflectionHeaders = headers
                _reflectionPixels = probePixels
                _reflectionSource = reflections
                _reflectionUploaded = True
            End If

            ' Cleared every frame, so fields written in an earlier HDR frame do not leak into a
            ' frame that skips this block.
            Array.Clear(_environmentValues)
            ' Layout in floats: 0–15 inverse view-projection, 16–18 eye, 20 environment intensity,
            ' 21–22 cos and sin of environment yaw, 23 one, 24 sky intensity, 25 ray-reflection
            ' flag, 28–63 nine diffuse coefficients as float4, 64–87 six level vectors.
            If _hdrFrame AndAlso envMap IsNot Nothing Then
                Dim inverseViewProj As Matrix4x4
                Matrix4x4.Invert(_sceneView * _sceneProjection, inverseViewProj)
                Dim yaw As Single
                ' Copies the inverse matrix bit-for-bit into floats 0–15 by viewing those 16
                ' floats as one Matrix4x4.
                Dim matrixSpan = MemoryMarshal.CreateReadOnlySpan(inverseViewProj, 1)
                matrixSpan.CopyTo(MemoryMarshal.Cast(Of Single, Matrix4x4)(_environmentValues.AsSpan(0, 16)))
                _environmentValues(16) = _sceneCameraPosition.X
                _environmentValues(17) = _sceneCameraPosition.Y
                _environmentValues(18) = _sceneCameraPosition.Z
                ' Environment yaw is given in degrees. Only its cosine and sine go to the shader,
                ' so 90° gives (0, 1).
                yaw = settings.EnvironmentYaw * MathF.PI / 180.0F
                _environmentValues(20) = settings.EnvironmentIntensity
                _environmentValues(21) = MathF.Cos(yaw)
                _environmentValues(22) = MathF.Sin(yaw)
                _environmentValues(23) = 1.0F
                _environmentValues(24) = settings.SkyIntensity
                ' Depends on _rayFrame, which is why PrepareSceneLighting runs PrepareRayTracing
                ' before this method.
                _environmentValues(25) = If(_rayFrame AndAlso settings.RayReflections, 1, 0)
                ' Each coefficient fills x, y and z of its own float4. Coefficient 8 lands at
                ' floats 60 to 62.
                For i As Integer = 0 To 8
                    Dim coefficient = envMap.DiffuseCoefficients(i)
                    Dim offset = 28 + i * 4
                    _environmentValues(offset) = coefficient.X
                    _environmentValues(offset + 1) = coefficient.Y
                    _environmentValues(offset + 2) = coefficient.Z
                Next
                ' Each level fills a full float4. Level 5 occupies floats 84 to 87, the last ones
                ' used.
                For level As Integer = 0 To 5
                    Dim levelValue = envMap.Levels(level)
                    Dim offset = 64 + level * 4
                    _environmentValues(offset) = levelValue.X
                    _environmentValues(offset + 1) = levelValue.Y
                    _environmentValues(offset + 2) = levelValue.Z
                    _environmentValues(offset + 3) = levelValue.W
                Next
            End If
            ' Written to the buffer for _frameIndex, the slot BindEnvironment binds while this
            ' frame records.
            _environmentValues.AsSpan().CopyTo(_environmentConstants(_frameIndex).Map(Of Single)(0, _environmentValues.Length))
            _environmentConstants(_frameIndex).Unmap(0)
        End Sub

        ''' <summary>
        ''' Binds environment constants, pixels and reflection data to root parameters 13 to 16.
        ''' Parameter 17 gets the two-descriptor table that starts at SRV heap slot 1040.
        ''' </summary>
        Private Sub BindEnvironment(commandList As ID3D12GraphicsCommandList)
            commandList.SetGraphicsRootConstantBufferView(13, _environmentConstants(_frameIndex).GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(14, _environmentPixels.GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(15, _reflectionHeaders.GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(16, _reflectionPixels.GPUVirtualAddress)
            ' The table is an offset from the heap's GPU start: 1040 × the CBV/SRV/UAV increment.
            Dim table = _srvHeap.GetGPUDescriptorHandleForHeapStart()
            table.Ptr += CULng(1040L * Device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView))
            commandList.SetGraphicsRootDescriptorTable(17, table)
        End Sub

        ''' <summary>
        ''' Draws the sky as a full-screen triangle, but only on HDR frames that have an environment
        ''' map and visible sky. It binds no depth target, so it never writes depth.
        ''' </summary>
        Private Sub DrawEnvironment(context As RenderContext)
            If _hdrFrame AndAlso _environmentSource IsNot Nothing AndAlso _sceneLighting.Settings.SkyVisible Then
                Dim commandList = context.CommandList
                commandList.SetGraphicsRootSignature(_spriteRootSignature)
                commandList.SetPipelineState(_skyPipeline)
                BindEnvironment(commandList)
                commandList.OMSetRenderTargets(1, context.Rtv, Nothing)
                commandList.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
                ' Three vertices, one instance. The shader derives positions from the vertex
                ' index, since no vertex buffer is bound.
                commandList.DrawInstanced(3, 1, 0, 0)
                context.DrawCalls += 1
            End If
        End Sub

        ''' <summary>
        ''' Delegate installed on both grid passes: it binds the lighting buffers and the
        ''' environment before they draw.
        ''' </summary>
        Private Sub BindSceneLighting(commandList As ID3D12GraphicsCommandList)
            _lightingGpu.Bind(commandList)
            BindEnvironment(commandList)
        End Sub

        ''' <summary>
        ''' Releases everything InitializeEnvironment and PrepareEnvironment created. It is called
        ''' from DisposeSceneLighting.
        ''' </summary>
        Private Sub DisposeEnvironment()
            _environmentPixels?.Dispose()
            _skyPipeline?.Dispose()
            _reflectionHeaders?.Dispose()
            _reflectionPixels?.Dispose()
            If _environmentConstants IsNot Nothing Then
                For Each constants In _environmentConstants
                    constants?.Dispose()
                Next
            End If
        End Sub

        ''' <summary>
        ''' False until InitializeSceneLighting has detected capabilities.
        ''' </summary>
        Public ReadOnly Property RayTracingSupported As Boolean
            Get
                Return _rayCapabilities IsNot Nothing AndAlso _rayCapabilities.Supported
            End Get
        End Property

        Public ReadOnly Property RayTracingActive As Boolean
            Get
                Return _rayFrame
            End Get
        End Property

        ''' <summary>
        ''' Reports, in priority order: detection not yet done, hardware unsupported, last failure,
        ''' disabled for the session, then active or off for the level.
        ''' </summary>
        Public ReadOnly Property RayTracingStatus As String
            Get
                If _rayCapabilities Is Nothing Then
                    Return "Checking ray tracing support…"
                ElseIf Not _rayCapabilities.Supported Then
                    Return _rayCapabilities.Description
                ElseIf _rayFailure <> "" Then
                    Return "Ray tracing unavailable; using raster lighting and baked probes. " & _rayFailure
                ElseIf Volatile.Read(_rayAllowed) = 0 Then
                    Return "Ray tracing disabled for this session; using raster lighting and baked probes."
                Else
                    Return If(_rayFrame, "Ray tracing active: reflections, GI and AO follow the level settings.", _rayCapabilities.Description & "; ray tracing is off for this level.")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Turning ray tracing back on resets the failure revision to −1, so the next frame tries
        ''' again even if the lighting has not changed.
        ''' </summary>
        Public Sub SetRayTracingAllowed(allowed As Boolean)
            Volatile.Write(_rayAllowed, If(allowed, 1, 0))
            If allowed Then
                Volatile.Write(_rayFailureRevision, -1)
            End If
        End Sub

        Public ReadOnly Property RayAccelerationMilliseconds As Double
            Get
                If _rayEffects IsNot Nothing AndAlso _rayFrame Then Return _rayEffects.AccelerationMilliseconds
                Return 0
            End Get
        End Property

        Public ReadOnly Property RayTraceMilliseconds As Double
            Get
                If _rayEffects IsNot Nothing AndAlso _rayFrame Then Return _rayEffects.TraceMilliseconds
                Return 0
            End Get
        End Property

        Public ReadOnly Property RayBottomLevelUpdates As Integer
            Get
                If _rayEffects IsNot Nothing Then Return _rayEffects.BottomLevelUpdates
                Return 0
            End Get
        End Property

        Public ReadOnly Property RayTopLevelUpdates As Integer
            Get
                If _rayEffects IsNot Nothing Then Return _rayEffects.TopLevelUpdates
                Return 0
            End Get
        End Property

        Public ReadOnly Property RayTriangleCount As Integer
            Get
                If _rayEffects IsNot Nothing Then Return _rayEffects.TriangleCount
                Return 0
            End Get
        End Property

        Public ReadOnly Property RayHistoryFrames As Integer
            Get
                If _rayEffects IsNot Nothing Then Return _rayEffects.HistoryFrames
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Decides whether this frame uses ray effects and, if so, rebuilds any ray geometry that
        ''' is stale and prepares the renderer. _rayFrame ends True only after Prepare succeeds.
        ''' </summary>
        Private Sub PrepareRayTracing()
            _rayFrame = False
            Dim settings = _sceneLighting.Settings
            ' Any of these turns ray effects off for the frame and resets history, so a later
            ' resume does not blend with old results: non-HDR frame, disabled setting, no support,
            ' disallowed, or all three effects off.
            If Not _hdrFrame OrElse settings Is Nothing OrElse Not settings.RayTracingEnabled OrElse Not RayTracingSupported OrElse Volatile.Read(_rayAllowed) = 0 OrElse
               (Not settings.RayReflections AndAlso Not settings.RayGlobalIllumination AndAlso Not settings.RayAmbientOcclusion) Then
                _rayEffects?.ResetHistory()
                Return
            End If

            ' After a failure, a retry happens only once the lighting revision changes. For
            ' example, failure at revision 3 is skipped until QueueLighting raises the revision to
            ' 4.
            If _rayFailure = "" OrElse Volatile.Read(_rayFailureRevision) <> LightingRevision Then
                Try
                    If _rayEffects Is Nothing Then
                        _rayEffects = New RayEffectsRenderer(Device, CmdQueue, _srvHeap, _samplerHeap, FrameCount, AddressOf WaitForGpu)
                    End If
                    ' The world and actor batch arrays come from the grid passes and are compared
                    ' by reference to detect new uploads.
                    Dim worldBatches = _gridPass.RayBatches
                    Dim actorBatches = _actorPass.RayBatches
                    ' World geometry is rebuilt only when the world batches change.
                    If Not ReferenceEquals(_rayWorldSource, worldBatches) Then
                        _rayWorldGeometry = RayGeometryBuilder.Build(worldBatches, _sceneCameraPosition, True)
                        _rayWorldSource = worldBatches
                    End If
                    ' Actor geometry is also rebuilt whenever the eye moves, because the builder
                    ' takes the camera position.
                    If Not ReferenceEquals(_rayActorSource, actorBatches) OrElse _rayActorCamera <> _sceneCameraPosition Then
                        _rayActorGeometry = RayGeometryBuilder.Build(actorBatches, _sceneCameraPosition, False)
                        _rayActorSource = actorBatches
                        _rayActorCamera = _sceneCameraPosition
                    End If
                    ' Settings are captured per frame. BeginSceneLighting reads Denoise from this
                    ' copy.
                    _raySettings = New RayEffectsSettings(settings.RayReflections, settings.RayGlobalIllumination, settings.RayAmbientOcclusion, settings.RayDenoise, settings.RayResolutionDivisor, settings.RayDistance, settings.RayReflectionStrength, settings.RayGiStrength, settings.RayAoStrength, settings.RayAoRadius)
                    _rayEffects.Prepare(_frameIndex, _rayWorldGeometry, _rayActorGeometry, _width, _height, _raySettings, _sceneView, _sceneProjection, _sceneCameraPosition, New Numerics.Vector3(settings.AmbientRed, settings.AmbientGreen, settings.AmbientBlue), _sceneLighting.Lights.Length, LightingRevision)
                    _rayFrame = True
                    _rayFailure = ""
                Catch ex As Exception
                    ' The failure is tied to the current lighting revision. _rayFrame stays False,
                    ' so this frame falls back to raster lighting.
                    Volatile.Write(_rayFailureRevision, LightingRevision)
                    _rayFailure = ex.Message
                    DiagLog("Ray tracing fallback: " & ex.ToString())
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Raised each time PrepareSceneLighting takes a new lighting description.
        ''' </summary>
        Public ReadOnly Property LightingRevision As Integer
            Get
                Return Volatile.Read(_lightingRevision)
            End Get
        End Property

        Public ReadOnly Property GpuFrameMilliseconds As Double
            Get
                If _gpuFrameTimer IsNot Nothing Then Return _gpuFrameTimer.Milliseconds
                Return 0
            End Get
        End Property

        Public ReadOnly Property LightClusterAverage As Single
            Get
                If _lightingGpu IsNot Nothing Then Return _lightingGpu.Clusters.AverageLights
                Return 0
            End Get
        End Property

        Public ReadOnly Property LightClusterMilliseconds As Double
            Get
                If _lightingGpu IsNot Nothing Then Return _lightingGpu.Clusters.BuildMilliseconds
                Return 0
            End Get
        End Property

        Public ReadOnly Property ShadowViewCount As Integer
            Get
                If _lightingGpu IsNot Nothing Then Return _lightingGpu.ShadowViews.ViewCount
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing is replaced with a default SceneLighting, so the render thread always sees a
        ''' real change.
        ''' </summary>
        Public Sub QueueLighting(scene As SceneLighting)
            If scene Is Nothing Then
                scene = New SceneLighting()
            End If
            Interlocked.Exchange(_pendingSceneLighting, scene)
        End Sub

        ''' <summary>
        ''' Runs from CreateBasicPipeline after both grid passes exist. It detects ray support
        ''' (TALDANEX_DISABLE_DXR=1 forces it off), creates the lighting and timing helpers and the
        ''' environment resources, and installs the lighting binder on both passes.
        ''' </summary>
        Private Sub InitializeSceneLighting()
            _rayCapabilities = RayTracingCapabilities.Detect(Device, String.Equals(Environment.GetEnvironmentVariable("TALDANEX_DISABLE_DXR"), "1", StringComparison.Ordinal))
            _lightingGpu = New LightingGpuState(Device, FrameCount)
            _gpuFrameTimer = New GpuFrameTimer(Device, CmdQueue, FrameCount)
            InitializeEnvironment()
            _gridPass.BindLighting = AddressOf BindSceneLighting
            _actorPass.BindLighting = AddressOf BindSceneLighting
        End Sub

        ''' <summary>
        ''' Runs each frame before recording. It adopts queued lighting, decides whether the frame
        ''' is HDR, keeps the depth SRV, post processor and shadow atlas matched to the current size
        ''' and settings, then prepares ray tracing, the environment and the lighting buffers.
        ''' </summary>
        Private Sub PrepareSceneLighting()
            Dim pending = Interlocked.Exchange(_pendingSceneLighting, Nothing)
            If pending IsNot Nothing Then
                _sceneLighting = pending
                ' A new description bumps the revision, which also re-enables a ray-tracing retry
                ' after a failure.
                Interlocked.Increment(_lightingRevision)
            End If
            ' Reads the GPU timings of the work last submitted on this frame slot. MoveToNextFrame
            ' has already waited for it to finish.
            _gpuFrameTimer.ReadReady(_frameIndex)
            ' HDR needs lighting enabled and grid view active. Model view turns the grid pass off,
            ' so it always renders without HDR.
            _hdrFrame = _sceneLighting.Enabled AndAlso _frameGraph.IsEnabled(_gridPass)
            Dim shadowHandle = _srvHeap.GetGPUDescriptorHandleForHeapStart()

            If _hdrFrame Then
                ' The depth SRV at heap slot 1019 is rewritten only when _depth is a new resource,
                ' for example after a resize.
                If Not ReferenceEquals(_sceneDepthSource, _depth) Then
                    Dim depthSrv = New ShaderResourceViewDescription With {
                        .Format = Format.R32_Float,
                        .ViewDimension = ShaderResourceViewDimension.Texture2D,
                        .Shader4ComponentMapping = 5768UI,
                        .Texture2D = New Texture2DShaderResourceView With {.MipLevels = 1}
                    }
                    Device.CreateShaderResourceView(_depth, depthSrv, _srvHeap.GetCPUDescriptorHandleForHeapStart() + 1019 * CInt(Device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView)))
                    _sceneDepthSource = _depth
                End If
                ' The post processor is rebuilt when the size changes. The GPU must finish with
                ' its old targets before they are disposed.
                If _postProcessor Is Nothing OrElse _postProcessor.Width <> _width OrElse _postProcessor.Height <> _height Then
                    WaitForGpu()
                    _postProcessor?.Dispose()
                    _postProcessor = New HdrPostProcessor(Device, _srvHeap, FrameCount, Math.Max(1, _width), Math.Max(1, _height))
                End If
                ' The shadow atlas is used only when shadows are on and at least one light casts.
                ' Otherwise shadowHandle stays at the SRV heap start.
                If _sceneLighting.Settings.ShadowsEnabled Then
                    If _sceneLighting.Lights.Any(Function(light) light.CastShadows) Then
                        If _shadowRenderer Is Nothing OrElse _shadowRenderer.Resolution <> _sceneLighting.Settings.ShadowResolution Then
                            WaitForGpu()
                            _shadowRenderer?.Dispose()
                            _shadowRenderer = New ShadowRenderer(Device, _spriteRootSignature, _srvHeap, FrameCount, _sceneLighting.Settings.ShadowResolution)
                        End If
                        ' The handle is set even when the renderer was reused. A changed
                        ' resolution forced a rebuild, after a GPU wait, just above.
                        shadowHandle = _shadowRenderer.Handle
                    End If
                End If
            End If

            ' Ray tracing must be decided before PrepareEnvironment, because the environment
            ' constants include the _rayFrame reflection flag.
            PrepareRayTracing()
            PrepareEnvironment()
            ' History data from the post processor goes in only on HDR frames. Ray GI is requested
            ' only when ray effects are active this frame.
            _lightingGpu.Prepare(_frameIndex, _sceneLighting, _sceneView, _sceneProjection, _width, _height, shadowHandle, _hdrFrame,
                                 _rayFrame AndAlso _sceneLighting.Settings.RayGlobalIllumination,
                                 If(_hdrFrame, (_postProcessor.HistoryValid, _postProcessor.HistoryViewProjection, _postProcessor.Width, _postProcessor.Height), Nothing))
            ' HDR frames draw both passes with the R16G16B16A16 pipelines. Otherwise the override
            ' is cleared and the passes use their back-buffer pipelines.
            _gridPass.PipelineOverride = If(_hdrFrame, _worldHdrPso, Nothing)
            _actorPass.PipelineOverride = If(_hdrFrame, _actorHdrPso, Nothing)
        End Sub

        ''' <summary>
        ''' Called once per frame, after the camera upload and before the frame graph runs.
        ''' </summary>
        Private Sub BeginSceneLighting(context As RenderContext)
            ' Saved before HDR setup, so ResolveSceneLighting still has the swap chain target to
            ' write into.
            _sceneBackBuffer = context.Rtv
            If _hdrFrame Then
                ' Starts GPU timing only on HDR frames. RenderTriangle finishes it under the same
                ' condition.
                _gpuFrameTimer.Begin(context.CommandList, _frameIndex)
                If _rayFrame Then
                    ' Ray effects are recorded first, then the shadow atlas, then HDR setup, all
                    ' before any grid pass draws.
                    Using GpuMarkers.Scope(context.CommandList, "Ray tracing (reflections/GI/AO)")
                        _rayEffects.Record(context.CommandList, _frameIndex, _lightingGpu.LightAddress, _raySettings.Denoise, _environmentConstants(_frameIndex).GPUVirtualAddress, _environmentPixels.GPUVirtualAddress)
                    End Using
                End If
                If _shadowRenderer IsNot Nothing Then
                    Using GpuMarkers.Scope(context.CommandList, "Shadow atlas")
                        _shadowRenderer.Record(context.CommandList, _lightingGpu.ShadowViews, _frameIndex, _sceneCameraPosition, _gridPass, _actorPass)
                    End Using
                End If
                ' Starts the HDR scene before the frame graph's passes record into it.
                Using GpuMarkers.Scope(context.CommandList, "HDR scene setup")
                    _postProcessor.BeginScene(context)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Delegate pass that runs after the actor pass. On HDR frames it hands the ray output to
        ''' the post processor and resolves the scene into the saved back-buffer RTV.
        ''' </summary>
        Private Sub ResolveSceneLighting(context As RenderContext)
            If _hdrFrame Then
                _postProcessor.RayActive = _rayFrame
                If _rayFrame Then
                    _postProcessor.RayHandle = _rayEffects.OutputHandle
                    _postProcessor.RayWidth = _rayEffects.Width
                    _postProcessor.RayHeight = _rayEffects.Height
                End If
                ' Resolves into _sceneBackBuffer, the swap chain RTV saved in BeginSceneLighting,
                ' using this frame's depth and camera.
                _postProcessor.Resolve(context, _sceneBackBuffer, _frameIndex, _sceneLighting.Settings, _depth, _sceneView, _sceneProjection, _sceneCameraPosition)
            End If
        End Sub

        ''' <summary>
        ''' Releases every object created by InitializeSceneLighting, PrepareSceneLighting and
        ''' CreateActorPipelineState's HDR variants. Dispose calls it after its GPU wait.
        ''' </summary>
        Private Sub DisposeSceneLighting()
            _rayEffects?.Dispose()
            DisposeEnvironment()
            _lightingGpu?.Dispose()
            _shadowRenderer?.Dispose()
            _postProcessor?.Dispose()
            _gpuFrameTimer?.Dispose()
            _worldHdrPso?.Dispose()
            _actorHdrPso?.Dispose()
        End Sub

    End Class


End Namespace
