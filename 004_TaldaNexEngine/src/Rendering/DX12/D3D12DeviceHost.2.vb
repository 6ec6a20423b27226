Imports System.IO
Imports StbImageSharp
Imports TaldaNex.RayTracing
Imports Vortice.Direct3D12
Imports Vortice.DXGI

Namespace Rendering.DX12

    Partial Public Class D3D12DeviceHost

        ''' <summary>
        ''' Puts a world, actor or weapon texture into the next free slot of the shared SRV heap and
        ''' returns the slot. Given bytes are the encoded image itself (a model's embedded texture);
        ''' otherwise the path is opened from disk or the VFS. A path is uploaded once and keeps its
        ''' slot until ResetProjectContent. An empty path, a failed load or a full range returns 0,
        ''' the fallback white texture. The upload records on the frame's command list and waits for
        ''' the GPU, so it must run before the frame is recorded.
        ''' </summary>
        Private Function LoadGridTexture(path As String, bytes As Byte()) As Integer
            If String.IsNullOrEmpty(path) OrElse _srvHeap Is Nothing Then Return 0
            Dim slot As Integer
            If _gridTextures.TryGetValue(path, slot) Then Return slot
            ' Grid textures end where the ray tracing descriptors begin.
            If _nextGridSrvIndex >= RayEffectsRenderer.FirstDescriptor Then Return 0
            Try
                Dim image As ImageResult
                Using stream = If(bytes Is Nothing, OpenGridTextureStream(path), New MemoryStream(bytes, False))
                    image = ImageResult.FromStream(stream, ColorComponents.RedGreenBlueAlpha)
                End Using
                Dim description = ResourceDescription.Texture2D(Format.R8G8B8A8_UNorm, CUInt(image.Width), CUInt(image.Height), 1, 1)
                Dim texture = Device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, description, ResourceStates.CopyDest)
                _gridTextureResources.Add(texture)
                Dim footprints(0) As PlacedSubresourceFootPrint
                Dim rowCounts(0) As UInteger
                Dim rowSizes(0) As ULong
                Dim totalBytes As ULong
                Device.GetCopyableFootprints(description, 0, 1, 0, footprints, rowCounts, rowSizes, totalBytes)
                Using upload = Device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(totalBytes), ResourceStates.GenericRead)
                    Dim mapped = upload.Map(Of Byte)(0, CInt(totalBytes))
                    ' Source rows are width × 4 bytes; the copy rows lie RowPitch apart.
                    For row As Integer = 0 To image.Height - 1
                        image.Data.AsSpan(row * image.Width * 4, image.Width * 4).CopyTo(mapped.Slice(row * CInt(footprints(0).Footprint.RowPitch)))
                    Next
                    upload.Unmap(0)
                    _commandAllocators(_frameIndex).Reset()
                    _commandList.Reset(_commandAllocators(_frameIndex), Nothing)
                    _commandList.CopyTextureRegion(New TextureCopyLocation(texture, 0), 0, 0, 0, New TextureCopyLocation(upload, footprints(0)), Nothing)
                    _commandList.ResourceBarrierTransition(texture, ResourceStates.CopyDest, ResourceStates.NonPixelShaderResource Or ResourceStates.PixelShaderResource)
                    _commandList.Close()
                    CmdQueue.ExecuteCommandList(_commandList)
                    WaitForGpu()
                End Using
                slot = _nextGridSrvIndex
                Dim view = New ShaderResourceViewDescription With {
                    .Format = Format.R8G8B8A8_UNorm,
                    .ViewDimension = ShaderResourceViewDimension.Texture2D,
                    .Shader4ComponentMapping = ShaderComponentMapping.Default,
                    .Texture2D = New Texture2DShaderResourceView With {.MipLevels = 1}
                }
                Device.CreateShaderResourceView(texture, view, _srvHeap.GetCPUDescriptorHandleForHeapStart() + slot * CInt(Device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView)))
                _nextGridSrvIndex += 1
                _gridTextures(path) = slot
                Return slot
            Catch ex As Exception
                DiagLog($"LoadGridTexture failed for '{path}': {ex.Message}")
                Return 0
            End Try
        End Function

    End Class

End Namespace
