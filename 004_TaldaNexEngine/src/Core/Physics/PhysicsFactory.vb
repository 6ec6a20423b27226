Imports System.Numerics
Imports BepuPhysics
Imports BepuPhysics.Collidables
Imports BepuUtilities.Memory

Namespace Global.TaldaNex.Physics
  ''' <summary>Creates the engine's Bepu simulations, their sloped terrain shapes and the box sweeps
  ''' the physics session asks of them. Positions are in Bepu axes: grid X, height, grid Y.</summary>
  Public Module PhysicsFactory
    ''' <summary>Query boxes are shrunk by this much on every side, so surfaces that only touch them
    ''' are not hits.</summary>
    Private Const Skin As Single = 0.001F

    ''' <summary>A Y-up simulation with earth gravity and a friction of 0.5.</summary>
    Public Function Create(pool As BufferPool) As Simulation
      Return Simulation.Create(pool, New Vector3(0.0F, -9.81F, 0.0F), 0.5F)
    End Function

    ''' <summary>Unit ramp: full height along local -Z, falling to the floor at +Z. offset is the
    ''' hull centre within the cell.</summary>
    Public Function AddWedge(simulation As Simulation, pool As BufferPool, ByRef offset As Vector3) As TypedIndex
      Return simulation.Shapes.Add(New ConvexHull({
        New Vector3(-0.5F, -0.5F, -0.5F), New Vector3(0.5F, -0.5F, -0.5F),
        New Vector3(-0.5F, 0.5F, -0.5F), New Vector3(0.5F, 0.5F, -0.5F),
        New Vector3(-0.5F, -0.5F, 0.5F), New Vector3(0.5F, -0.5F, 0.5F)}, pool, offset))
    End Function

    ''' <summary>Full-height triangular prism with its right angle at local (-X, -Z), filling the
    ''' half of the cell behind the diagonal. offset is the hull centre within the cell.</summary>
    Public Function AddAngledWall(simulation As Simulation, pool As BufferPool, ByRef offset As Vector3) As TypedIndex
      Return simulation.Shapes.Add(New ConvexHull({
        New Vector3(-0.5F, -0.5F, -0.5F), New Vector3(-0.5F, 0.5F, -0.5F),
        New Vector3(0.5F, -0.5F, -0.5F), New Vector3(0.5F, 0.5F, -0.5F),
        New Vector3(-0.5F, -0.5F, 0.5F), New Vector3(-0.5F, 0.5F, 0.5F)}, pool, offset))
    End Function

    ''' <summary>True when a box of full size at center can move by move without meeting any
    ''' collidable but the excluded bodies. A zero move tests overlap.</summary>
    Public Function CanTranslate(simulation As Simulation, pool As BufferPool, center As Vector3, size As Vector3,
                                 move As Vector3, exclusions As HashSet(Of Integer)) As Boolean
      Dim hits As New SweepHits With {.Exclusions = exclusions, .Nearest = Single.MaxValue}
      simulation.Sweep(New Box(size.X - 2 * Skin, size.Y - 2 * Skin, size.Z - 2 * Skin), New RigidPose(center),
                       New BodyVelocity(move), 1.0F, pool, hits)
      Return Not hits.Overlapped AndAlso hits.Nearest = Single.MaxValue
    End Function

    ''' <summary>Finds the highest surface under a square footprint of half size half around (x, y)
    ''' from rise above feet down to drop below them. handle is the body hit, negative for a static.
    ''' A thin footprint box starts at feet plus rise and sweeps down; what it already overlaps
    ''' stands above that reach and is passed over.</summary>
    Public Function TryGround(simulation As Simulation, pool As BufferPool, x As Single, y As Single, feet As Single,
                              half As Single, rise As Single, drop As Single, exclusions As HashSet(Of Integer),
                              ByRef supportY As Single, ByRef handle As Integer) As Boolean
      Const Thickness As Single = 0.01F
      Dim hits As New SweepHits With {.Exclusions = exclusions, .Nearest = Single.MaxValue}
      simulation.Sweep(New Box(2 * (half - Skin), Thickness, 2 * (half - Skin)),
                       New RigidPose(New Vector3(x, feet + rise + Thickness * 0.5F, y)),
                       New BodyVelocity(-Vector3.UnitY), rise + drop, pool, hits)
      If hits.Nearest = Single.MaxValue Then Return False
      supportY = feet + rise - hits.Nearest
      handle = hits.Handle
      Return True
    End Function

    ''' <summary>Keeps the nearest hit of a sweep and whether it started inside anything.</summary>
    Private Structure SweepHits
      Implements ISweepHitHandler

      Public Exclusions As HashSet(Of Integer)
      Public Overlapped As Boolean
      Public Nearest As Single
      Public Handle As Integer

      Public Function AllowTest(collidable As CollidableReference) As Boolean Implements ISweepHitHandler.AllowTest
        Return collidable.Mobility = CollidableMobility.Static OrElse Not Exclusions.Contains(collidable.BodyHandle.Value)
      End Function

      Public Sub OnHit(ByRef maximumT As Single, t As Single, hitLocation As Vector3, hitNormal As Vector3,
                       collidable As CollidableReference) Implements ISweepHitHandler.OnHit
        Nearest = t
        maximumT = t
        Handle = If(collidable.Mobility = CollidableMobility.Static,
                    -1 - collidable.StaticHandle.Value, collidable.BodyHandle.Value)
      End Sub

      Public Sub OnHitAtZeroT(ByRef maximumT As Single, collidable As CollidableReference) Implements ISweepHitHandler.OnHitAtZeroT
        Overlapped = True
      End Sub
    End Structure
  End Module
End Namespace
