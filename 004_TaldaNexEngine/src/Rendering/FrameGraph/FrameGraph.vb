' Holds an ordered list of render passes and records them into one command list in insertion
' order, skipping disabled passes and any GridPass without valid data. Each recorded pass is
' wrapped in a GPU marker named after its type, numbered from the second instance onward. An
' exception from a pass is logged so the later passes still record. Disabling is tracked apart
' from membership, so a pass keeps its place while turned off.
Imports Vortice.Direct3D12

Namespace Rendering.FrameGraph

    Public Class FrameGraph

        Private ReadOnly _passes As New List(Of IRenderPass)
        ''' <summary>
        ''' May hold passes not in _passes, since SetEnabled does not check membership; Remove
        ''' clears both sets.
        ''' </summary>
        Private ReadOnly _disabled As New HashSet(Of IRenderPass)

        Public Sub Add(pass As IRenderPass)
            _passes.Add(pass)
        End Sub

        Public Sub Remove(pass As IRenderPass)
            If pass Is Nothing Then Return
            _passes.Remove(pass)
            _disabled.Remove(pass)
        End Sub

        Public Sub SetEnabled(pass As IRenderPass, enabled As Boolean)
            If pass Is Nothing Then Return
            If enabled Then _disabled.Remove(pass) Else _disabled.Add(pass)
        End Sub

        Public Function IsEnabled(pass As IRenderPass) As Boolean
            Return pass IsNot Nothing AndAlso Not _disabled.Contains(pass)
        End Function

        Public Sub Execute(ctx As RenderContext)
            Dim cmd = ctx.CommandList
            Dim counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For Each pass In _passes
                If _disabled.Contains(pass) Then Continue For
                Dim gp = TryCast(pass, Rendering.DX12.GridPass)
                If gp IsNot Nothing AndAlso Not gp.HasValidData Then Continue For
                Dim baseName = pass.GetType().Name
                Dim instanceIndex As Integer = 0
                counts.TryGetValue(baseName, instanceIndex)
                counts(baseName) = instanceIndex + 1
                ' "GridPass" for the first instance; "OverlayPass #2" etc for
                ' subsequent ones. Keeps the PIX/RenderDoc timeline legible
                ' while avoiding claims of uniqueness we can't enforce.
                Dim label = If(instanceIndex = 0, baseName, $"{baseName} #{instanceIndex + 1}")
                DX12.GpuMarkers.Begin(cmd, label)
                Try
                    pass.Record(ctx)
                Catch ex As Exception
                    ' Log per-pass recorder exceptions and continue so one misbehaving
                    ' pass can't fail the whole frame.
                    Core.Logging.Log.Logger.[Error]($"FrameGraph pass '{label}' failed while recording.", ex)
                End Try
                ' Runs even after a caught exception, so Begin and End markers stay paired.
                DX12.GpuMarkers.End(cmd)
            Next
        End Sub

        Public ReadOnly Property PassCount As Integer
            Get
                ' Counts enabled passes, including GridPasses that Execute would skip for lacking
                ' valid data.
                Return _passes.Where(Function(p) Not _disabled.Contains(p)).Count()
            End Get
        End Property

        Public Sub Clear()
            _passes.Clear()
            _disabled.Clear()
        End Sub

    End Class

End Namespace
