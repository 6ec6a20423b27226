' Assigns scene lights each frame to a 16×9×16 grid of view-space clusters: screen tiles crossed
' with logarithmic depth slices. Lights of Kind 0 cover every cluster. Other lights are culled by
' depth, and their bounding box is projected to find the tiles they touch. Indices gives each
' cluster a fixed block of Capacity slots. Headers stores each cluster's block offset and light
' count, or -1 when the count overflows. Build also records overflow, average-load and timing
' statistics.
Imports System.Numerics

Namespace Rendering.Lighting

    ''' <summary>View-space froxel lists mirrored into the CPU forward shader.</summary>
    Public NotInheritable Class ClusteredLights

        Public Const Columns As Integer = 16
        Public Const Rows As Integer = 9
        Public Const Slices As Integer = 16
        Public Const Capacity As Integer = 32
        ''' <summary>
        ''' 16 × 9 × 16 = 2304 clusters.
        ''' </summary>
        Public Const ClusterCount As Integer = Columns * Rows * Slices
        Public Const NearPlane As Single = 0.1F
        Public Const FarPlane As Single = 1000F

        ''' <summary>
        ''' Two integers per cluster: the start offset into Indices, then the count.
        ''' </summary>
        Public ReadOnly Headers(ClusterCount * 2 - 1) As Integer
        Public ReadOnly Indices(ClusterCount * Capacity - 1) As Integer
        Private ReadOnly _counts(ClusterCount - 1) As Integer
        Public Property OverflowClusters As Integer
        Public Property AverageLights As Single
        Public Property BuildMilliseconds As Double

        Public Sub Build(lights() As SceneLight, view As Matrix4x4, projection As Matrix4x4)
            Dim stopwatch = Diagnostics.Stopwatch.StartNew()
            ' Only the counts are reset. Stale entries in Indices past a cluster's count are
            ' ignored because the header carries the count.
            Array.Clear(_counts)

            Dim assignments = 0
            For lightIndex = 0 To lights.Length - 1
                Dim light = lights(lightIndex)
                Dim minColumn = 0, maxColumn = Columns - 1, minRow = 0, maxRow = Rows - 1
                Dim minSlice = 0, maxSlice = Slices - 1
                If light.Kind <> 0 Then
                    Dim viewPosition = Vector3.Transform(light.Position, view)
                    ' The view looks down negative Z, so the depth in front of the camera is -Z.
                    Dim depth = -viewPosition.Z, range = light.Range
                    If depth + range < NearPlane OrElse depth - range > FarPlane Then Continue For
                    minSlice = Slice(Math.Max(NearPlane, depth - range))
                    maxSlice = Slice(depth + range)
                    ' Screen bounds are computed only when the whole sphere lies beyond the near
                    ' plane. Otherwise the light keeps the full tile range, which avoids dividing
                    ' by depths near or below zero.
                    If depth - range > NearPlane Then
                        Dim minX = Single.PositiveInfinity, maxX = Single.NegativeInfinity
                        Dim minY = minX, maxY = maxX
                        For corner = 0 To 7
                            ' The eight corners of the sphere's bounding box are projected with
                            ' the near and far depths. Their minimum and maximum give a
                            ' conservative NDC rectangle.
                            Dim viewDepth = depth + (If((corner And 4) = 0, -range, range))
                            Dim sphereX = (viewPosition.X + If((corner And 1) = 0, -range, range)) * projection.M11 / viewDepth
                            Dim sphereY = (viewPosition.Y + If((corner And 2) = 0, -range, range)) * projection.M22 / viewDepth
                            minX = Math.Min(minX, sphereX) : maxX = Math.Max(maxX, sphereX)
                            minY = Math.Min(minY, sphereY) : maxY = Math.Max(maxY, sphereY)
                        Next
                        ' A yawed camera can place a visible front sphere entirely outside the current view.
                        If maxX < -1F OrElse minX > 1F OrElse maxY < -1F OrElse minY > 1F Then Continue For
                        ' This maps NDC -1..1 to tiles. For example, minX -0.2 gives 0.4 × 16 =
                        ' 6.4, which is column 6. Rows are flipped, so maxY sets minRow and row 0
                        ' is the top.
                        minColumn = Math.Clamp(CInt(Math.Floor((minX * 0.5F + 0.5F) * Columns)), 0, Columns - 1)
                        maxColumn = Math.Clamp(CInt(Math.Floor((maxX * 0.5F + 0.5F) * Columns)), 0, Columns - 1)
                        minRow = Math.Clamp(CInt(Math.Floor((0.5F - maxY * 0.5F) * Rows)), 0, Rows - 1)
                        maxRow = Math.Clamp(CInt(Math.Floor((0.5F - minY * 0.5F) * Rows)), 0, Rows - 1)
                    End If
                End If
                For sliceIndex = minSlice To maxSlice
                    For row = minRow To maxRow
                        For column = minColumn To maxColumn
                            Dim clusterIndex = (sliceIndex * Rows + row) * Columns + column
                            Dim count = _counts(clusterIndex)
                            ' Counting goes on past Capacity so that overflow can be detected,
                            ' while writes stop at the block's end.
                            If count < Capacity Then Indices(clusterIndex * Capacity + count) = lightIndex
                            _counts(clusterIndex) = count + 1
                            assignments += 1
                        Next
                    Next
                Next
            Next

            OverflowClusters = 0
            For clusterIndex = 0 To ClusterCount - 1
                Headers(clusterIndex * 2) = clusterIndex * Capacity
                ' An overflowing cluster reports -1 instead of a truncated count.
                Headers(clusterIndex * 2 + 1) = If(_counts(clusterIndex) > Capacity, -1, _counts(clusterIndex))
                If _counts(clusterIndex) > Capacity Then OverflowClusters += 1
            Next
            ' The average counts every assignment, including those dropped by overflow.
            AverageLights = CSng(assignments / ClusterCount)
            BuildMilliseconds = stopwatch.Elapsed.TotalMilliseconds
        End Sub

        ''' <summary>
        ''' Slices are spaced evenly in log(depth / NearPlane). Depth 1 gives log 10 / log 10000 ×
        ''' 16 = 4. Depth 0.1 gives 0. Depth 1000 gives 16, which is clamped to 15.
        ''' </summary>
        Public Shared Function Slice(depth As Single) As Integer
            Return Math.Clamp(CInt(Math.Floor(Math.Log(Math.Max(depth, NearPlane) / NearPlane) /
                                              Math.Log(FarPlane / NearPlane) * Slices)), 0, Slices - 1)
        End Function

    End Class

End Namespace
