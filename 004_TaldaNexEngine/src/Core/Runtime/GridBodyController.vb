' Keeps a body with a fixed radius and height standing on the walkable surfaces of a layered grid
' map, and moves it there. The constructor checks the starting spot. MoveBy splits motion into
' substeps that TryMove applies one axis at a time. TryMove asks the optional ground probe first
' and falls back to TryGetSupport and HasClearance across all layers. AdvanceGrounding uses the
' same probe to snap the body down or let it fall, and the portal methods move it between stacked
' endpoints in one cell. All of these read and write the shared position, feet height, layer,
' grounded flag and vertical velocity.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime
Public Class GridBodyController
	''' <summary>
	''' Raised from TryMove for each actor whose box overlaps the body where a layer offered support
	''' but the body had no headroom; dx and dy are the attempted offset from the current position.
	''' </summary>
	Public Event ActorBlocked(body As ActorBody, dx As Single, dy As Single)
	Protected ReadOnly BodyRadius As Single
	Protected ReadOnly BodyHeight As Single
	''' <summary>
	''' Largest rise from the current feet that TryGetSupport accepts from another layer; TryMove
	''' also passes it to the probe as both the up and down search range.
	''' </summary>
	Private Const MaximumStep As Single = 0.251F
	Private Const ContactEpsilon As Single = 0.0015F
	''' <summary>
	''' Optional; while it is unset, TryMove never lets the body leave supported ground and
	''' AdvanceGrounding does nothing.
	''' </summary>
	Private _groundProbe As GroundProbe
	''' <summary>
	''' Negative while falling; AdvanceGrounding clamps it at -20 and every landing or support
	''' change sets it back to zero.
	''' </summary>
	Private _verticalVelocity As Single
	Private _isGrounded As Boolean = True
	Private ReadOnly _mapWidth As Integer
	Private ReadOnly _mapHeight As Integer
	Protected ReadOnly _layersByZ As Dictionary(Of Integer, GridLayer)
	Protected _x As Single
	Protected _y As Single
	Protected _layerZ As Integer
	Protected _feetHeight As Single
	''' <summary>
	''' Actor boxes that block movement in HasClearance, and that the constructor can also accept as
	''' a surface to stand on.
	''' </summary>
	Protected _obstacles() As ActorBody = Array.Empty(Of ActorBody)()
	Public ReadOnly Property IsGrounded() As Boolean
		Get
			Return _isGrounded
		End Get
	End Property
	''' <summary>
	''' Clearing the velocity keeps a fall that was in progress from carrying over to the new probe.
	''' </summary>
	Public Sub SetGroundProbe(probe As GroundProbe)
		_groundProbe = probe
		_verticalVelocity = 0F
	End Sub
	Public Sub SetActorObstacles(obstacles As IEnumerable(Of ActorBody))
		' The array is a snapshot, so later changes to the source sequence are not seen until this
		' is called again.
		_obstacles = obstacles.ToArray
	End Sub
	Public ReadOnly Property FeetHeight() As Single
		Get
			Return _feetHeight
		End Get
	End Property
	Public ReadOnly Property X() As Single
		Get
			Return _x
		End Get
	End Property
	Public ReadOnly Property Y() As Single
		Get
			Return _y
		End Get
	End Property
	Public ReadOnly Property LayerZ() As Integer
		Get
			Return _layerZ
		End Get
	End Property
	''' <summary>
	''' Throws ArgumentException when the spot has neither a valid actor top nor grid support with
	''' headroom. Layers are keyed by Z, so ToDictionary throws if two layers share a Z.
	''' </summary>
	Public Sub New(map As GridMap, x As Single, y As Single, layerZ As Integer, radius As Single, height As Single,
				   Optional expectedFeet As Single? = Nothing, Optional supportBodies As IEnumerable(Of ActorBody) = Nothing)
		If map Is Nothing Then Throw New ArgumentNullException("map")
		If map.Layers Is Nothing Then Throw New ArgumentException("Map layers are missing.", "map")
		If expectedFeet.HasValue AndAlso Not Single.IsFinite(expectedFeet.Value) Then Throw New ArgumentException("Expected feet height must be finite.")
		If Not Single.IsFinite(radius) OrElse radius <= 0F OrElse Not Single.IsFinite(height) OrElse height <= 0F Then Throw New ArgumentException("Body dimensions must be positive and finite.")
		Me.BodyRadius = radius
		Me.BodyHeight = height
		Me._mapWidth = map.Width
		Me._mapHeight = map.Height
		_layersByZ = map.Layers.ToDictionary(Function(layer) layer.Z)
		_x = x
		_y = y
		_layerZ = layerZ

		If supportBodies IsNot Nothing Then _obstacles = supportBodies.ToArray()
		Dim actualLayer As Integer

		' An actor top counts as the surface when it lies within 0.002 of expectedFeet and the
		' footprints overlap by more than 0.001. Example: an actor with Feet 1 and Height 0.5
		' supports expectedFeet 1.5.
		If expectedFeet.HasValue AndAlso _obstacles.Any(Function(body) Math.Abs(body.Feet + body.Height - expectedFeet.Value) < 0.002F AndAlso
							  Math.Abs(body.X - x) < body.ExtentX + radius - 0.001F AndAlso
							  Math.Abs(body.Y - y) < body.ExtentY + radius - 0.001F) Then
			_feetHeight = expectedFeet.Value
			actualLayer = layerZ
		Else
			If Not TryGetSupport(x, y, layerZ, _feetHeight, expectedFeet, actualLayer) OrElse
			   Not HasClearance(x, y, _feetHeight) OrElse
			   (expectedFeet.HasValue AndAlso Math.Abs(_feetHeight - expectedFeet.Value) > 0.001F) Then
				Throw New ArgumentException("Body position needs a walkable surface and enough headroom.")
			End If
		End If

		' Pins the feet to the exact requested value, dropping the up to 0.001 difference that the
		' grid check allowed.
		If expectedFeet.HasValue Then _feetHeight = expectedFeet.Value
		If Not HasClearance(x, y, _feetHeight) Then Throw New ArgumentException("Body position needs sufficient headroom.")
		' The layer can differ from the requested one when TryGetSupport took a higher surface
		' from another layer.
		_layerZ = actualLayer
	End Sub
	Public Sub MoveBy(dx As Single, dy As Single)
		If Not Single.IsFinite(dx) OrElse Not Single.IsFinite(dy) Then Return
		' Each substep is at most min(0.05, radius/2) on its larger axis. Example: dx 0.5 with
		' radius 0.4 gives a 0.05 limit and 10 substeps of 0.05.
		Dim steps = Math.Max(1, CInt(Math.Ceiling(Math.Max(Math.Abs(dx), Math.Abs(dy)) / Math.Min(0.05F, Me.BodyRadius * 0.5F))))

		For i = 1 To steps
			Dim stepX = dx / steps
			Dim stepY = dy / steps
			Dim beforeX = _x
			Dim beforeY = _y

			' Moving X and Y separately lets the body slide along a wall that blocks only one
			' axis.
			TryMove(_x + stepX, _y)
			TryMove(_x, _y + stepY)

			' Squared lengths are compared, so the 0.25 factor means the body covered less than
			' half of the substep.
			If (_x - beforeX) * (_x - beforeX) + (_y - beforeY) * (_y - beforeY) < (stepX * stepX + stepY * stepY) * 0.25F AndAlso NearAngledWall() Then
				SlideDiagonally(stepX, stepY)
			End If
		Next
	End Sub
	''' <summary>
	''' Projects the step onto the two diagonals, strongest first, and stops at the first one that
	''' actually moves the body. Example: a step of (0.05, 0) projects 0.0354 onto either diagonal,
	''' so it tries a move of about (0.025, 0.025).
	''' </summary>
	Private Sub SlideDiagonally(stepX As Single, stepY As Single)
		For Each axis In {(0.7071068F, 0.7071068F), (0.7071068F, -0.7071068F)}.OrderByDescending(Function(candidate) Math.Abs(stepX * candidate.Item1 + stepY * candidate.Item2))
			Dim magnitude = stepX * axis.Item1 + stepY * axis.Item2
			If Math.Abs(magnitude) < 0.000001F Then Continue For
			Dim beforeX = _x, beforeY = _y
			TryMove(_x + magnitude * axis.Item1, _y + magnitude * axis.Item2)
			If _x <> beforeX OrElse _y <> beforeY Then Exit For
		Next
	End Sub
	Private Function NearAngledWall() As Boolean
		' Only layers whose Z lies within 0.5 of the body's vertical span are checked, and the
		' cell scan reaches 0.1 beyond the radius.
		For Each layer In _layersByZ.Values.Where(Function(candidate) candidate.Z + 0.5F >= _feetHeight AndAlso
												  candidate.Z - 0.5F <= _feetHeight + BodyHeight)

			For cellY = CInt(Math.Floor(_y - BodyRadius - 0.1F)) To CInt(Math.Floor(_y + BodyRadius + 0.1F))
				For cellX = CInt(Math.Floor(_x - BodyRadius - 0.1F)) To CInt(Math.Floor(_x + BodyRadius + 0.1F))
					If layer.GetCell(cellX, cellY).Primitive = CellPrimitiveType.AngledWall Then Return True
				Next
			Next
		Next
		Return False
	End Function
	''' <summary>
	''' Tries layers whose centre (Z + 0.5) is closest to feet first. Each failed construction is
	''' swallowed and the next layer is tried; returns Nothing when none fits within 0.001.
	''' </summary>
	Public Shared Function TryAtFeet(map As GridMap, x As Single, y As Single, feet As Single,
									 radius As Single, height As Single) As GridBodyController
		For Each layer In map.Layers.OrderBy(Function(candidate) Math.Abs(candidate.Z + 0.5F - feet))
			Try
				Dim controller = New GridBodyController(map, x, y, layer.Z, radius, height, feet)
				If Math.Abs(controller.FeetHeight - feet) < 0.001F Then Return controller
			Catch ex As ArgumentException
			End Try
		Next
		Return Nothing
	End Function

	Private Sub TryMove(x As Single, y As Single)
		If x = _x AndAlso y = _y Then Return
		If _groundProbe IsNot Nothing Then
			' The probe searches up to MaximumStep above and below the current feet; its result is
			' also limited to a 0.252 change and must clear actors with EntityId 0 and the grid.
			Dim support As GroundSupport? = _groundProbe(x, y, _feetHeight, MaximumStep, MaximumStep)
			If support.HasValue AndAlso Math.Abs(support.Value.Feet - _feetHeight) <= 0.252F AndAlso
			   HasClearance(x, y, support.Value.Feet, True) Then
				_x = x : _y = y
				_feetHeight = support.Value.Feet
				_verticalVelocity = 0F
				_isGrounded = True
				UpdateGroundLayer()
				Return
			End If
		End If
		Dim supportFeet As Single
		Dim newLayer As Integer
		' Layers closest to the current feet go first, and the first one giving support within
		' 0.251 with headroom wins.
		For Each layerZ As Integer In _layersByZ.Keys.OrderBy(Function(z) Math.Abs(z + 0.5F - _feetHeight))
			If Not TryGetSupport(x, y, layerZ, supportFeet, _feetHeight, newLayer) OrElse Math.Abs(supportFeet - _feetHeight) > 0.251F Then Continue For
			If Not HasClearance(x, y, supportFeet) Then
				' This scan reports actors only; when grid geometry alone blocks the spot, no
				' event is raised.
				For Each body In _obstacles
					If Math.Abs(x - body.X) < Me.BodyRadius + body.ExtentX AndAlso
					   Math.Abs(y - body.Y) < Me.BodyRadius + body.ExtentY AndAlso
					   body.Feet + body.Height > supportFeet + 0.0015F AndAlso body.Feet < supportFeet + Me.BodyHeight - 0.0015F Then RaiseEvent ActorBlocked(body, x - Me._x, y - Me._y)
				Next
			Else
				_x = x
				_y = y
				_feetHeight = supportFeet
				_layerZ = newLayer
				_isGrounded = True
				_verticalVelocity = 0F
				Return
			End If
		Next
		' With a probe, the body may step off a ledge at its current feet height and become
		' ungrounded, so that AdvanceGrounding can make it fall. Without a probe, the move is
		' refused.
		If _groundProbe IsNot Nothing AndAlso HasClearance(x, y, _feetHeight) Then
			_x = x
			_y = y
			_isGrounded = False
		End If
	End Sub
	''' <summary>
	''' Returns one endpoint at the cell centre for each distinct feet height, within 0.01, from
	''' unblocked portal cells. Each endpoint needs support and headroom, and the list is sorted by
	''' rising feet.
	''' </summary>
	Public Function GetPortalEndpoints(cellX As Integer, cellY As Integer) As List(Of GridNavigationPoint)
		Dim endpoints As New List(Of GridNavigationPoint)
		For Each layer In _layersByZ.Values.OrderBy(Function(item) item.Z)
			Dim cell = layer.GetCell(cellX, cellY)
			If (cell.Flags And CellFlags.Portal) = 0 OrElse (cell.Flags And CellFlags.Blocked) <> 0 Then Continue For
			Dim endpointX = cellX + 0.5F
			Dim endpointY = cellY + 0.5F
			Dim endpointFeet As Single
			Dim endpointLayer As Integer

			If Not TryGetSupport(endpointX, endpointY, layer.Z, endpointFeet, Nothing, endpointLayer) OrElse
							   Not HasClearance(endpointX, endpointY, endpointFeet) OrElse
			   endpoints.Any(Function(item) Math.Abs(item.Feet - endpointFeet) < 0.01F) Then Continue For
			endpoints.Add(New GridNavigationPoint With {
						  .X = endpointX, .Y = endpointY, .Feet = endpointFeet, .Elevation = endpointLayer})
		Next
		endpoints.Sort(Function(a, b) a.Feet.CompareTo(b.Feet))
		Return endpoints
	End Function
	''' <summary>
	''' Direction 1 picks the nearest endpoint above and -1 the nearest below. The body's own feet
	''' must already match an endpoint in its cell.
	''' </summary>
	Public Function TryGetPortalTarget(direction As Integer, ByRef target As GridNavigationPoint) As Boolean
		If direction <> 1 AndAlso direction <> -1 Then Throw New ArgumentOutOfRangeException("direction")
		Dim current = GetPortalEndpoints(CInt(Math.Floor(_x)), CInt(Math.Floor(_y)))
		Dim currentFeet = _feetHeight
		If Not current.Any(Function(item) Math.Abs(item.Feet - currentFeet) < 0.01F) Then Return False
		Dim candidates = If(direction = 1,
			current.Where(Function(item) item.Feet > currentFeet + 0.01F).OrderBy(Function(item) item.Feet),
			current.Where(Function(item) item.Feet < currentFeet - 0.01F).OrderByDescending(Function(item) item.Feet)).ToList()
		If candidates.Count = 0 Then Return False
		target = candidates(0)
		Return True
	End Function
	Public Function TryUsePortal(direction As Integer) As Boolean
		Dim target As GridNavigationPoint
		If Not TryGetPortalTarget(direction, target) OrElse Not HasClearance(target.X, target.Y, target.Feet) Then Return False
		_x = target.X
		_y = target.Y
		_feetHeight = target.Feet
		_layerZ = target.Elevation
		_verticalVelocity = 0F
		_isGrounded = True
		Return True
	End Function
	''' <summary>
	''' Applies the offset with no support, clearance or bounds check and leaves the layer
	''' unchanged, so the caller must make sure the result is valid.
	''' </summary>
	Friend Sub Carry(dx As Single, dy As Single, dz As Single)
		_x += dx
		_y += dy
		_feetHeight += dz
		_verticalVelocity = 0F
		_isGrounded = True
	End Sub

	Friend Sub AdvanceGrounding(elapsed As Single)
		If _groundProbe Is Nothing Then Return
		' A small window of 0.02 up and 0.04 down lets the body follow gentle slopes without ever
		' becoming airborne.
		Dim support As GroundSupport? = _groundProbe(_x, _y, _feetHeight, 0.02F, 0.04F)
		If support.HasValue AndAlso HasClearance(_x, _y, support.Value.Feet, True) Then
			_feetHeight = support.Value.Feet : _verticalVelocity = 0F : _isGrounded = True : UpdateGroundLayer() : Return
		End If
		_isGrounded = False
		' Example: from rest with elapsed 0.1, velocity becomes -0.981 and fall 0.0981, so the
		' second probe searches 0.1031 down.
		_verticalVelocity = Math.Max(-20F, _verticalVelocity - 9.81F * elapsed)
		Dim fall = -_verticalVelocity * elapsed
		support = _groundProbe(_x, _y, _feetHeight, 0.02F, fall + 0.005F)
		If support.HasValue AndAlso HasClearance(_x, _y, support.Value.Feet, True) Then
			_feetHeight = support.Value.Feet : _verticalVelocity = 0F : _isGrounded = True : UpdateGroundLayer() : Return
		End If
		' If the drop would hit something, the body stays in place and loses its velocity rather
		' than passing through.
		If HasClearance(_x, _y, _feetHeight - fall, True) Then _feetHeight -= fall Else _verticalVelocity = 0F
	End Sub
	''' <summary>
	''' Sets the layer to the first one, in dictionary order, that has an unblocked cell under the
	''' footprint whose solid top is within 0.003 of the feet. The layer is kept when none matches.
	''' </summary>
	Private Sub UpdateGroundLayer()
		For Each layer In _layersByZ.Values
			For cellY = CInt(Math.Floor(_y - BodyRadius)) To CInt(Math.Floor(_y + BodyRadius))
				For cellX = CInt(Math.Floor(_x - BodyRadius)) To CInt(Math.Floor(_x + BodyRadius))
					Dim cell = layer.GetCell(cellX, cellY)
					Dim minimumFeet As Single, maximumFeet As Single
					If (cell.Flags And CellFlags.Blocked) <> 0 Then Continue For
					If GridCellGeometry.TryGetSolidBounds(cell, layer.Z, _x - BodyRadius - cellX, _x + BodyRadius - cellX,
														  _y - BodyRadius - cellY, _y + BodyRadius - cellY, minimumFeet, maximumFeet) AndAlso
					   Math.Abs(maximumFeet - _feetHeight) < 0.003F Then _layerZ = layer.Z : Return
				Next
			Next
		Next
	End Sub
	Protected Function TryGetSupport(x As Single, y As Single, elevation As Integer, ByRef height As Single,
									 Optional previousFeet As Single? = Nothing, Optional ByRef supportElevation As Integer = 0) As Boolean
		Dim layer = FindLayer(elevation)
		' The whole footprint must lie inside the layer; the right and bottom edges are exclusive.
		If layer Is Nothing OrElse Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) OrElse
		   x - BodyRadius < 0F OrElse y - BodyRadius < 0F OrElse
		   x + BodyRadius >= layer.Width OrElse y + BodyRadius >= layer.Height Then Return False
		Dim cellX = CInt(Math.Floor(x)), cellY = CInt(Math.Floor(y))
		Dim middle = layer.GetCell(cellX, cellY)
		' The centre cell must be an unblocked, non-empty primitive, and any blocked cell in the
		' footprint on this layer fails the check too.
		If (middle.Flags And CellFlags.Blocked) <> 0 OrElse middle.Primitive = CellPrimitiveType.None Then Return False
		supportElevation = elevation : height = Single.NegativeInfinity
		For centerY = CInt(Math.Floor(y - Me.BodyRadius)) To CInt(Math.Floor(y + Me.BodyRadius))
			For centerX = CInt(Math.Floor(x - Me.BodyRadius)) To CInt(Math.Floor(x + Me.BodyRadius))
				Dim cell = layer.GetCell(centerX, centerY)
				If (cell.Flags And CellFlags.Blocked) <> 0 Then Return False
				Dim minimum As Single, maximum As Single
				If GridCellGeometry.TryGetSolidBounds(cell, layer.Z, x - Me.BodyRadius - centerX, x + Me.BodyRadius - centerX,
													  y - Me.BodyRadius - centerY, y + Me.BodyRadius - centerY, minimum, maximum) Then height = Math.Max(height, maximum)
			Next
		Next
		If Not Single.IsFinite(height) Then Return False
		' Other layers may raise the surface by up to MaximumStep above the higher of this layer's
		' top and the previous feet. Example: a top of 1.0, previous feet 1.2 and another layer
		' top 1.4 give 1.4, since 1.4 <= 1.451.
		Dim walkable = If(previousFeet.HasValue, Math.Max(height, previousFeet.Value), height)
		For Each other In _layersByZ.Values.Where(Function(item) item.Z <> layer.Z)
			For centerY = CInt(Math.Floor(y - Me.BodyRadius)) To CInt(Math.Floor(y + Me.BodyRadius))
				For centerX = CInt(Math.Floor(x - Me.BodyRadius)) To CInt(Math.Floor(x + Me.BodyRadius))
					Dim candidateCell = other.GetCell(centerX, centerY)
					If (candidateCell.Flags And CellFlags.Blocked) <> 0 Then Continue For
					Dim minimum As Single, maximum As Single
					If GridCellGeometry.TryGetSolidBounds(candidateCell, other.Z, x - Me.BodyRadius - centerX, x + Me.BodyRadius - centerX,
														  y - Me.BodyRadius - centerY, y + Me.BodyRadius - centerY, minimum, maximum) AndAlso
					   maximum <= walkable + MaximumStep AndAlso maximum > height Then height = maximum : supportElevation = other.Z
				Next
			Next
		Next
		Return True
	End Function
	Protected Function FindLayer(elevation As Integer) As GridLayer
		Dim layer As GridLayer = Nothing
		_layersByZ.TryGetValue(elevation, layer)
		Return layer
	End Function
	''' <summary>
	''' Fails outside the map, on any actor box, or on any layer's solid geometry overlapping the
	''' body's vertical span, with a 0.0015 tolerance. With skipPhysics, only actors with EntityId 0
	''' are checked.
	''' </summary>
	Protected Function HasClearance(x As Single, y As Single, feet As Single, Optional skipPhysics As Boolean = False) As Boolean
		If x - BodyRadius < 0F OrElse y - BodyRadius < 0F OrElse
		   x + BodyRadius >= _mapWidth OrElse y + Me.BodyRadius >= _mapHeight Then Return False
		For Each body In _obstacles
			If skipPhysics AndAlso body.EntityId <> 0 Then Continue For
			If Math.Abs(x - body.X) < Me.BodyRadius + body.ExtentX AndAlso
			   Math.Abs(y - body.Y) < Me.BodyRadius + body.ExtentY AndAlso
			   body.Feet + body.Height > feet + 0.0015F AndAlso body.Feet < feet + Me.BodyHeight - 0.0015F Then Return False
		Next
		For Each layer In _layersByZ.Values
			For cellY = CInt(Math.Floor(y - Me.BodyRadius)) To CInt(Math.Floor(y + Me.BodyRadius))
				For cellX = CInt(Math.Floor(x - Me.BodyRadius)) To CInt(Math.Floor(x + Me.BodyRadius))
					Dim minimumFeet As Single, maximumFeet As Single
					If GridCellGeometry.TryGetSolidBounds(layer.GetCell(cellX, cellY), layer.Z, x - Me.BodyRadius - cellX,
														  x + Me.BodyRadius - cellX,
														  y - Me.BodyRadius - cellY, y + Me.BodyRadius - cellY, minimumFeet, maximumFeet) AndAlso
					   maximumFeet > feet + 0.0015F AndAlso minimumFeet < feet + Me.BodyHeight - 0.0015F Then Return False
				Next
			Next
		Next
		Return True
	End Function
End Class
End Namespace
