' Turns grid mesh batches into GPU vertex, index and, optionally, material constant buffers, then
' records indexed draws into a Direct3D 12 command list. UploadBatches builds a new batch list
' without holding the lock. It then swaps the list in under _bufferLock and moves the previous
' buffers to a retired list, where they stay until FlushRetired or Dispose runs. Record copies the
' batch list under the lock, binds the pipeline, root signature, heaps and camera, and draws each
' batch. RecordShadow draws the same batches with a caller-supplied pipeline and camera address.
' Both use the same root parameter layout: 0 is the SRV table, 1 the sampler table, 2 the camera
' CBV, 3 the material CBV, and 4 to 6 the map tables.
Imports TaldaNex.Engine.Rendering.FrameGraph
Imports TaldaNex.Engine.Rendering.Grid
Imports TaldaNex.Engine.Rendering.Geometry
Imports TaldaNex.Engine.Core.Components
Imports System.Runtime.InteropServices
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.DXGI
Imports Vortice.Mathematics

Namespace Rendering.DX12
	Public Class GridPass
		Implements IRenderPass

		''' <summary>
		''' When True, uploads build a per-batch material constant buffer, and Record binds
		''' lighting, the material CBV and three map descriptor tables.
		''' </summary>
		Private ReadOnly _materials As Boolean
		Public Property PipelineOverride As ID3D12PipelineState
		Public Property BindLighting As Action(Of ID3D12GraphicsCommandList)


		Private ReadOnly _rootSig As ID3D12RootSignature
		Private ReadOnly _pso As ID3D12PipelineState
		Private ReadOnly _cameraCB As ID3D12Resource
		''' <summary>
		''' Byte offset added to the camera buffer's GPU address when it is bound as root parameter
		''' 2 in Record.
		''' </summary>
		Public Property CameraOffset As ULong
		Private ReadOnly _srvHeap, _samplerHeap As ID3D12DescriptorHeap
		Private ReadOnly _srvIncrementSize As Integer
		Private ReadOnly _bufferLock As New Object
		Private _batches As New List(Of GridBatch)
		''' <summary>
		''' Source batches from the last upload, exposed through RayBatches. They are replaced
		''' together with _batches under the lock.
		''' </summary>
		Private _rayBatches As TexturedGridBatch() = Array.Empty(Of TexturedGridBatch)()
		Friend ReadOnly Property RayBatches As TexturedGridBatch()
			Get
				SyncLock _bufferLock
					Return _rayBatches
				End SyncLock
			End Get
		End Property
		''' <summary>
		''' Buffers replaced by a later upload. They are disposed only by FlushRetired or Dispose.
		''' </summary>
		Private ReadOnly _retired As New List(Of ID3D12Resource)
		Public ReadOnly Property HasRetiredBuffers As Boolean
			Get
				SyncLock _bufferLock
					Return _retired.Count > 0
				End SyncLock
			End Get
		End Property
		''' <summary>
		''' The omitted optionals become a zero descriptor increment and materials False.
		''' </summary>
		Public Sub New(ByVal rootSig As ID3D12RootSignature, ByVal pso As ID3D12PipelineState, ByVal cameraCb As ID3D12Resource, Optional ByVal srvHeap As ID3D12DescriptorHeap = Nothing _
, Optional ByVal samplerHeap As ID3D12DescriptorHeap = Nothing, Optional ByVal srvIncrementSize As Integer = Nothing, Optional ByVal materials As Boolean = Nothing)
			_materials = materials
			_rootSig = rootSig
			_pso = pso
			_cameraCB = cameraCb
			_srvHeap = srvHeap
			_samplerHeap = samplerHeap
			_srvIncrementSize = srvIncrementSize
		End Sub
		Public Sub Upload(ByVal device As ID3D12Device, ByVal vertexUploader As Func(Of Byte(), ID3D12Resource), ByVal indexUploader As Func(Of Byte(), ID3D12Resource), ByVal mesh As GridMesh)
			' Wraps one mesh as a single batch with an empty texture path and no material.
			UploadBatches(device, vertexUploader, indexUploader, {New TexturedGridBatch With {.TexturePath = "", .Mesh = mesh}})
		End Sub
		Public Sub UploadBatches(ByVal device As ID3D12Device, ByVal vertexUploader As Func(Of Byte(), ID3D12Resource), ByVal indexUploader As Func(Of Byte(), ID3D12Resource), ByVal batches As IEnumerable(Of TexturedGridBatch))
			' If any uploader or the device is missing, the current batches stay untouched.
			If device Is Nothing OrElse vertexUploader Is Nothing OrElse indexUploader Is Nothing Then
				Return
			End If
			' A null input becomes empty, so an empty or fully skipped input still swaps in an
			' empty list and retires every current buffer.
			Dim normalized = If(batches?.ToArray(), Array.Empty(Of TexturedGridBatch)())
			batches = normalized
			Dim newBatches As New List(Of GridBatch)
			For Each batch In batches
				If batch Is Nothing OrElse batch.Mesh Is Nothing OrElse batch.Mesh.IndexCount = 0 OrElse batch.Mesh.VertexBytes Is Nothing OrElse batch.Mesh.VertexBytes.Length = 0 OrElse batch.Mesh.IndexBytes Is Nothing OrElse batch.Mesh.IndexBytes.Length = 0 Then
					Continue For
				End If
				Try
					Dim vb = vertexUploader(batch.Mesh.VertexBytes)
					If vb Is Nothing Then Continue For
					Dim ib = indexUploader(batch.Mesh.IndexBytes)
					' If the index upload fails, the vertex buffer already created is disposed
					' before the batch is skipped.
					If ib Is Nothing Then vb.Dispose() : Continue For
					Dim matResource As ID3D12Resource = Nothing
					If _materials Then
						' Create a per-mesh material constant buffer (256 bytes)
						Dim mat = If(batch.Material, New TaldaNex.Engine.Core.Components.MaterialComponent())
						' Twenty floats fill the first 80 bytes of the 256-byte buffer. Slot 8 is
						' -1 when the batch had no material, otherwise the shading value cast to
						' Integer. Slots 14 to 16 are 1 when the normal, metallic-roughness or
						' occlusion path is non-empty. The last three are zero.
						Dim matFloats = New Single() {mat.Red, mat.Green, mat.Blue, mat.Alpha, mat.ScaleU, mat.ScaleV, mat.OffsetU, mat.OffsetV, If(batch.Material Is Nothing, -1.0F, CType(mat.Shading, Integer)), mat.Metallic, mat.Roughness, mat.OcclusionStrength, mat.NormalStrength, mat.AlphaCutoff, If(mat.NormalPath <> "", 1.0F, 0.0F), If(mat.MetallicRoughnessPath <> "", 1.0F, 0.0F), If(mat.OcclusionPath <> "", 1.0F, 0.0F), 0.0F, 0.0F, 0.0F}
						Dim matBytes(255) As Byte
						System.Buffer.BlockCopy(matFloats, 0, matBytes, 0, matFloats.Length * 4)
						' Uploaded with the vertex uploader. If this returns Nothing, Record skips
						' material and map binding for the batch.
						matResource = vertexUploader(matBytes)
					End If
					newBatches.Add(New GridBatch With {
						.MaterialBuffer = matResource,
						.MapSlots = {batch.NormalSrv, batch.MetallicRoughnessSrv, batch.OcclusionSrv},
						.Vb = vb, .Ib = ib,
						.VbView = New VertexBufferView(vb.GPUVirtualAddress, batch.Mesh.VertexBytes.Length, batch.Mesh.Stride),
						.IbView = New IndexBufferView(ib.GPUVirtualAddress, batch.Mesh.IndexBytes.Length, batch.Mesh.IndexFormat),
						.IndexCount = batch.Mesh.IndexCount,
						.SrvIndex = batch.SrvIndex
					})
				Catch ex As Exception
					' Buffer upload failed, skip this batch
				End Try
			Next
			' Swapping inside the lock keeps _batches and _rayBatches consistent for Record,
			' RayBatches and RecordShadow.
			SyncLock _bufferLock
				RetireCurrentBuffers()
				_batches = newBatches
				_rayBatches = normalized
			End SyncLock
		End Sub
		''' <summary>
		''' Buffers are moved to _retired rather than disposed, so command lists recorded earlier
		''' can still reference them until FlushRetired.
		''' </summary>
		Private Sub RetireCurrentBuffers()
			' Lock held by caller
			For Each batch In _batches
				If batch.MaterialBuffer IsNot Nothing Then _retired.Add(batch.MaterialBuffer)
				If batch.Vb IsNot Nothing Then _retired.Add(batch.Vb)
				If batch.Ib IsNot Nothing Then _retired.Add(batch.Ib)
			Next
			_batches.Clear()
		End Sub
		Public Sub FlushRetired()
			SyncLock _bufferLock
				' Exceptions are swallowed per resource, so one failing Dispose does not stop the
				' rest from being released.
				For Each res In _retired
					Try
						res?.Dispose()
					Catch
					End Try
				Next
				_retired.Clear()
			End SyncLock
		End Sub
		''' <summary>
		''' Counts logged Record calls, capping diagnostics at five across both the early-exit and
		''' normal paths.
		''' </summary>
		Private _recordLogCount As Integer = 0
		Public Sub Record(ByVal ctx As RenderContext) Implements IRenderPass.Record
			Dim batchesCopy As List(Of GridBatch)

			SyncLock _bufferLock
				' Copying lets the draw loop run without the lock. The buffers it references are
				' only retired, not disposed, by a concurrent upload.
				batchesCopy = New List(Of GridBatch)(_batches)
			End SyncLock

			If batchesCopy.Count = 0 Then Return
			If _rootSig Is Nothing OrElse _pso Is Nothing Then
				If _recordLogCount < 5 Then
					GPDiag.Log($"GridPass.Record: early exit — rootSig={_rootSig IsNot Nothing}, pso={_pso IsNot Nothing}, batches={batchesCopy.Count}")
					_recordLogCount += 1
				End If
				Return
			End If

			If _recordLogCount < 5 Then
				GPDiag.Log($"GridPass.Record: rendering {batchesCopy.Count} batch(es), srvHeap={_srvHeap IsNot Nothing}, samplerHeap={_samplerHeap IsNot Nothing}")
				For Each b In batchesCopy
					GPDiag.Log($"  batch: idxCount={b.IndexCount}, srvIdx={b.SrvIndex}, vbLoc={b.VbView.BufferLocation}, ibLoc={b.IbView.BufferLocation}")
				Next
				_recordLogCount += 1
			End If

			Try
				Dim cl = ctx.CommandList
				If cl Is Nothing Then Return
				' A non-null PipelineOverride replaces the pipeline given at construction.
				cl.SetPipelineState(If(PipelineOverride, _pso))
				cl.SetGraphicsRootSignature(_rootSig)

				If _srvHeap IsNot Nothing AndAlso _samplerHeap IsNot Nothing Then
					cl.SetDescriptorHeaps({_srvHeap, _samplerHeap})
					' The sampler table is bound once, at the start of the sampler heap, for all
					' batches.
					cl.SetGraphicsRootDescriptorTable(1, _samplerHeap.GetGPUDescriptorHandleForHeapStart())
				End If

				If _materials Then
					BindLighting?.Invoke(cl)
				End If
				If _cameraCB IsNot Nothing Then
					Dim cameraAddress = _cameraCB.GPUVirtualAddress
					' A zero GPU address leaves root parameter 2 unbound.
					If cameraAddress <> 0 Then
						cl.SetGraphicsRootConstantBufferView(2, cameraAddress + CameraOffset)
					End If
				End If
				cl.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)
				cl.RSSetViewport(New Viewport(0, 0, ctx.Width, ctx.Height))
				cl.RSSetScissorRect(New Vortice.Mathematics.RectI(0, 0, ctx.Width, ctx.Height))
				cl.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)

				Dim srvFirst = If(_srvHeap Is Nothing, Nothing, _srvHeap.GetGPUDescriptorHandleForHeapStart())
				For Each b In batchesCopy
					If b.IndexCount <= 0 OrElse b.Vb Is Nothing OrElse b.Ib Is Nothing OrElse b.VbView.BufferLocation = 0 OrElse b.IbView.BufferLocation = 0 Then
						Continue For
					End If
					If _srvHeap IsNot Nothing AndAlso _srvIncrementSize > 0 Then
						Dim gpu = srvFirst
						' Offsets from the heap start by index times increment; for example,
						' SrvIndex 3 with increment 32 gives Ptr plus 96.
						gpu.Ptr += CType(b.SrvIndex, UInt64) * CType(_srvIncrementSize, UInt64)
						cl.SetGraphicsRootDescriptorTable(0, gpu)
					ElseIf _srvHeap IsNot Nothing Then
						cl.SetGraphicsRootDescriptorTable(0, srvFirst)
					End If
					If _materials AndAlso b.MaterialBuffer IsNot Nothing Then
						cl.SetGraphicsRootConstantBufferView(3, b.MaterialBuffer.GPUVirtualAddress)
						' Map slots go to root parameters 4, 5 and 6. For example, MapSlots {5, 6,
						' 7} with increment 32 give offsets 160, 192 and 224.
						For i = 0 To 2
							Dim gpu = srvFirst
							gpu.Ptr += CType(b.MapSlots(i), UInt64) * CType(_srvIncrementSize, UInt64)
							cl.SetGraphicsRootDescriptorTable(CType(4 + i, UInt32), gpu)
						Next
					End If
					cl.IASetVertexBuffers(0, b.VbView)
					cl.IASetIndexBuffer(b.IbView)
					' Batches with more than 1,000,000 indices have their buffers bound but are
					' not drawn or counted.
					If b.IndexCount > 0 AndAlso b.IndexCount <= 1000000 Then
						cl.DrawIndexedInstanced(CType(b.IndexCount, UInt32), 1, 0, 0, 0)
						ctx.DrawCalls += 1
					End If
				Next
			Catch ex As Exception
				GPDiag.Log($"GridPass.Record error: {ex.Message}")
				GPDiag.Log($"  StackTrace: {ex.StackTrace}")
			End Try
		End Sub
		''' <summary>
		''' Holds the lock for the whole recording. It sets no render targets, viewport or scissor,
		''' so those come from the caller's command list state.
		''' </summary>
		Public Sub RecordShadow(ByVal commandList As ID3D12GraphicsCommandList, ByVal pipeline As ID3D12PipelineState, ByVal cameraAddress As ULong)
			SyncLock _bufferLock
				commandList.SetGraphicsRootSignature(_rootSig)
				commandList.SetPipelineState(pipeline)
				commandList.SetDescriptorHeaps({_srvHeap, _samplerHeap})
				commandList.SetGraphicsRootDescriptorTable(1, _samplerHeap.GetGPUDescriptorHandleForHeapStart())
				commandList.SetGraphicsRootConstantBufferView(2, cameraAddress)
				commandList.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
				For Each batch In _batches
					Dim gpu = _srvHeap.GetGPUDescriptorHandleForHeapStart()
					' The offset is computed as an Integer product and then widened.
					gpu.Ptr += CType(batch.SrvIndex * _srvIncrementSize, UInt64)
					commandList.SetGraphicsRootDescriptorTable(0, gpu)
					commandList.SetGraphicsRootConstantBufferView(3, batch.MaterialBuffer.GPUVirtualAddress)
					commandList.IASetVertexBuffers(0, batch.VbView)
					commandList.IASetIndexBuffer(batch.IbView)
					commandList.DrawIndexedInstanced(batch.IndexCount, 1, 0, 0, 0)
				Next
			End SyncLock
		End Sub
		''' <summary>
		''' True once an upload has produced at least one drawable batch.
		''' </summary>
		Public ReadOnly Property HasValidData As Boolean
			Get
				SyncLock _bufferLock
					Return _batches.Count > 0
				End SyncLock
			End Get
		End Property

		''' <summary>
		''' Retires the current batches and disposes every retired buffer at once, leaving no
		''' batches. The RayBatches array is left as it was.
		''' </summary>
		Public Sub Dispose()
			SyncLock _bufferLock
				RetireCurrentBuffers()
				For Each res In _retired
					Try
						res?.Dispose()
					Catch
					End Try
				Next
				_retired.Clear()
			End SyncLock
		End Sub

	End Class
End Namespace
