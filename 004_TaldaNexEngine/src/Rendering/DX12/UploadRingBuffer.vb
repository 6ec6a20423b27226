' Hands out aligned slices of one upload-heap buffer. Upload copies bytes at the current offset,
' returns the slice's GPU address, size and offset, and advances by the aligned size. When the
' remaining tail is too small, it starts again at zero and overwrites older slices. Reset rewinds
' explicitly.
Imports Vortice.Direct3D12

Namespace Rendering.DX12
    ''' <summary>Bounded upload heap for a per frame volume of transient data. Each frame
    ''' writes at a monotonic offset and wraps to zero when the tail runs out of room, so the
    ''' heap is allocated once and never reallocated; size it so a single frame's worst case
    ''' fits.</summary>
    Public Class UploadRingBuffer
        Implements IDisposable

        Private ReadOnly _device As ID3D12Device
        Private ReadOnly _resource As ID3D12Resource
        Private _offset As Integer

        Public Structure UploadSlice
            Public GpuAddress As ULong
            Public Size As Integer
            Public Offset As Integer
        End Structure

        Public Sub New(device As ID3D12Device, sizeInBytes As Integer)
            _device = device
            ' Requests below 4096 bytes are raised to 4096.
            sizeInBytes = Math.Max(4096, sizeInBytes)
            ' Sets the read-only auto-property through its backing field.
            _SizeInBytes = sizeInBytes
            Dim heapProps As New HeapProperties(HeapType.Upload, 1, 1)
            Dim description = ResourceDescription.Buffer(CULng(sizeInBytes))
            _resource = _device.CreateCommittedResource(heapProps, HeapFlags.None, description, ResourceStates.GenericRead)
        End Sub

        Public ReadOnly Property Resource As ID3D12Resource
            Get
                Return _resource
            End Get
        End Property

        Public Sub Reset()
            _offset = 0
        End Sub

        Public Function Upload(data As Byte(), Optional alignment As Integer = 256) As UploadSlice
            Dim size = data.Length
            ' The alignment must be a power of two for the mask to round correctly. For example,
            ' 300 bytes at 256 rounds to (300 + 255) And Not 255 = 512. Empty data gives size 0
            ' and leaves the offset unchanged.
            Dim allocationSize = AlignUp(size, alignment)
            If allocationSize > SizeInBytes Then Throw New ArgumentOutOfRangeException(NameOf(data), "Allocation larger than ring size")
            ' The wrap test uses the aligned size, so a slice always fits contiguously and is
            ' never split across the end.
            If _offset + allocationSize > SizeInBytes Then _offset = 0
            Dim destination = _resource.Map(Of Byte)(0, SizeInBytes)
            Try
                data.AsSpan().CopyTo(destination.Slice(_offset, size))
            Finally
                _resource.Unmap(0)
            End Try
            ' Size is the unaligned byte count. The padding is skipped only by advancing the
            ' offset by allocationSize.
            Dim Result As New UploadSlice With {
                .GpuAddress = _resource.GPUVirtualAddress + CULng(_offset),
                .Size = size,
                .Offset = _offset
            }
            _offset += allocationSize
            Return Result
        End Function

        Private Shared Function AlignUp(value As Integer, alignment As Integer) As Integer
            Dim mask = alignment - 1
            Return (value + mask) And (Not mask)
        End Function

        Public ReadOnly Property SizeInBytes As Integer

        Public Sub Dispose() Implements IDisposable.Dispose
            _resource?.Dispose()
        End Sub
    End Class
End Namespace
