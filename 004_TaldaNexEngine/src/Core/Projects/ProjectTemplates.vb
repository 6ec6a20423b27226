' Builds game levels and starter projects from code instead of through the editor. LevelBuilder
' wraps one GridMap and Scene. It turns short calls into WorldBuilding.Apply brush strokes and
' GameplayAuthoring entities, and it hands out sequential entity ids. ProjectTemplates keeps fixed
' tables of level and project templates. CreateProject creates a session and applies each level
' template in order; ApplyLevelTemplate replaces the map, keeps only the Player Spawn and runs the
' template's Build delegate with a fresh LevelBuilder. The exits are then chained to the following
' level and the session is saved.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

Namespace Core.Projects

    ''' <summary>
    ''' Authoring helpers used by level and project templates to build levels
    ''' from plain data without going through the editor UI.
    ''' </summary>
    Public NotInheritable Class LevelBuilder

        ''' <summary>
        ''' Id given to the next entity created by Add. It starts one past the highest id in the
        ''' scene at construction and goes up by one after each Add, so ids handed out here never
        ''' reuse an id that existed when the builder was made.
        ''' </summary>
        Private _nextId As UInteger

        Public ReadOnly Property Map As GridMap
        Public ReadOnly Property Scene As Scene.Scene

        Public Sub New(map As GridMap, scene As Scene.Scene)
            Me.Map = map
            Me.Scene = scene
            ' For example, a scene holding ids 1 and 4 starts at 5, and an empty scene starts at
            ' 1.
            _nextId = If(scene.Entities.Count = 0, 1UI, scene.Entities.Max(Function(item) item.Id) + 1UI)
        End Sub

        ''' <summary>
        ''' Always paints at elevation 0. The templates pass corners spanning the whole map, for
        ''' example 0,0,15,15 on the 16 × 16 arena map.
        ''' </summary>
        Public Sub Room(x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer)
            WorldBuilding.Apply(Map, 0, WorldBrush.Room, x0, y0, x1, y1, Nothing, 0, Nothing, Nothing)
        End Sub

        Public Sub Wall(x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer, Optional elevation As Integer = 0)
            WorldBuilding.Apply(Map, elevation, WorldBrush.Wall, x0, y0, x1, y1, Nothing, 0, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Passing the same cell as both corners erases walls in exactly one cell. This cuts a
        ''' doorway in a line drawn by Wall, as in Wall(7,1,7,7) followed by Opening(7,4).
        ''' </summary>
        Public Sub Opening(x As Integer, y As Integer, Optional elevation As Integer = 0)
            WorldBuilding.Apply(Map, elevation, WorldBrush.EraseWalls, x, y, x, y, Nothing, 0, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Unlike the other brush helpers, this one takes the elevation first. If no layer has that
        ''' Z yet, it creates one named "Elevation N" at full map size before painting.
        ''' </summary>
        Public Sub Floor(elevation As Integer, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer)
            If Not Map.Layers.Any(Function(layer) layer.Z = elevation) Then
                Map.Layers.Add(New GridLayer($"Elevation {elevation}", Map.Width, Map.Height, elevation))
            End If
            WorldBuilding.Apply(Map, elevation, WorldBrush.Floor, x0, y0, x1, y1, Nothing, 0, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Stairs is the only helper that passes a non-zero rotation through to the brush.
        ''' </summary>
        Public Sub Stairs(x As Integer, y As Integer, rotation As Integer, Optional elevation As Integer = 0)
            WorldBuilding.Apply(Map, elevation, WorldBrush.StairFlight, x, y, x, y, Nothing, rotation, Nothing, Nothing)
        End Sub

        Public Sub Ladder(x As Integer, y As Integer, Optional elevation As Integer = 0)
            WorldBuilding.Apply(Map, elevation, WorldBrush.Ladder, x, y, x, y, Nothing, 0, Nothing, Nothing)
        End Sub

        Public Sub MoveSpawn(x As Single, y As Single, Optional elevation As Integer = 0, Optional yaw As Single = 0)
            ' Single throws unless exactly one entity is named Player Spawn, compared
            ' case-insensitively. ApplyLevelTemplate keeps every such entity, so duplicates would
            ' fail here.
            Dim spawn = Me.Scene.Entities.Single(Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
            ' Replaces the whole transform dictionary, so any other keys on the old transform are
            ' lost. The elevation is stored as an Integer under pz and the yaw under ry.
            spawn.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                {"px", x}, {"py", y}, {"pz", elevation}, {"ry", yaw}}
        End Sub

        Public Function Add(kind As GameplayItemKind, x As Single, y As Single,
                            Optional elevation As Integer = 0,
                            Optional name As String = Nothing) As SceneEntity
            ' The entity receives the current id before the counter moves on. Its default name
            ' from CreateItem is overridden only when a name is supplied.
            Dim entity = GameplayAuthoring.CreateItem(kind, _nextId, x, y, elevation)
            _nextId += 1UI
            If name IsNot Nothing Then entity.Name = name
            Me.Scene.Entities.Add(entity)
            Return entity
        End Function

        Public Shared Sub Rotate(entity As SceneEntity, yaw As Single)
            ' Shared because it touches only the entity. The cast throws if the transform is
            ' missing or is not a Dictionary(Of String, Object). Unlike MoveSpawn, it changes only
            ' ry and keeps the other transform keys.
            Dim transform = CType(entity.Components("TransformComponent"), Dictionary(Of String, Object))
            transform("ry") = yaw
        End Sub

        Public Function AddExit(x As Single, y As Single, Optional elevation As Integer = 0,
                                Optional requiredKey As String = "",
                                Optional defeatEnemies As Boolean = False) As SceneEntity
            ' Replaces the exit's ExitComponent with a fresh one. DestinationLevelId is left unset
            ' here; CreateProject fills it in when it chains levels.
            Dim [exit] = Add(GameplayItemKind.ExitTrigger, x, y, elevation, name:="Exit")
            [exit].Components("ExitComponent") = New ExitComponent With {
                .RequiredKey = requiredKey,
                .RequireEnemiesDefeated = defeatEnemies
            }
            Return [exit]
        End Function

    End Class

    ''' <summary>
    ''' Built-in level templates and project templates ("starter games").
    ''' A level template populates an existing level; a project template names the
    ''' ordered list of level templates a new game starts with.
    ''' </summary>
    Public Module ProjectTemplates

        Private _LevelTemplates As IReadOnlyList(Of LevelTemplate)
        Private _ProjectTemplatesList As IReadOnlyList(Of ProjectTemplate)

        ''' <summary>
        ''' Runs once before either table is first read. ProjectTemplate.Levels refers to level
        ''' templates by these ids, and ApplyLevelTemplate chooses map sizes by id, so renaming an
        ''' id means updating those places too.
        ''' </summary>
        Sub New()
            _LevelTemplates = Array.AsReadOnly({
                New LevelTemplate With {.Id = "blank-room", .Name = "Blank room",
                    .Description = "An 8 × 8 walled room with a Player Spawn. Start here to build from scratch.",
                    .Build = Sub(b)
                                 ' Nothing to add: the session already provides a Player Spawn.
                             End Sub},
                New LevelTemplate With {.Id = "arena", .Name = "Combat arena",
                    .Description = "A 16 × 16 arena with three guards, health/ammo/armor pickups, a checkpoint and an exit that opens once the guards are defeated.",
                    .Build = AddressOf BuildArena},
                New LevelTemplate With {.Id = "key-door", .Name = "Key and locked door",
                    .Description = "Two rooms joined by a gold-keyed door. The key is in the first room and the exit is in the second.",
                    .Build = AddressOf BuildKeyDoor},
                New LevelTemplate With {.Id = "multi-floor", .Name = "Multi-floor tower",
                    .Description = "A ground floor with a stair flight to an upper deck and a ladder back down. The checkpoint and exit are upstairs.",
                    .Build = AddressOf BuildMultiFloor},
                New LevelTemplate With {.Id = "plate-puzzle", .Name = "Pressure-plate puzzle",
                    .Description = "Push the crate onto the pressure plate to open the linked gate, then reach the exit.",
                    .Build = AddressOf BuildPlatePuzzle},
                New LevelTemplate With {.Id = "npc-plaza", .Name = "NPC plaza",
                    .Description = "An open plaza with three wandering neutral NPCs. The keeper carries a silver key that it drops if defeated (for scripting or optional routes).",
                    .Build = AddressOf BuildNpcPlaza}
            })

            ' The order of Levels is the play order. The first id reuses the session's default
            ' level, and the later ids become added levels.
            _ProjectTemplatesList = Array.AsReadOnly({
                New ProjectTemplate With {.Id = "blank", .Name = "Blank game",
                    .Description = "One blank room. Build everything yourself.",
                    .Levels = {"blank-room"}},
                New ProjectTemplate With {.Id = "shooter", .Name = "Shooter starter",
                    .Description = "A combat arena followed by a key-and-door level, joined by linked exits.",
                    .Levels = {"arena", "key-door"}},
                New ProjectTemplate With {.Id = "explorer", .Name = "Explorer starter",
                    .Description = "A multi-floor tower, a pressure-plate puzzle and an NPC plaza. Exploration without combat pressure.",
                    .Levels = {"multi-floor", "plate-puzzle", "npc-plaza"}},
                New ProjectTemplate With {.Id = "showcase", .Name = "Feature showcase",
                    .Description = "Every level template in sequence: a tour of the engine's gameplay systems.",
                    .Levels = {"arena", "key-door", "multi-floor", "plate-puzzle", "npc-plaza"}}
            })
        End Sub

        ''' <summary>All built-in level templates.</summary>
        Public ReadOnly Property LevelTemplates As IReadOnlyList(Of LevelTemplate)
            Get
                Return _LevelTemplates
            End Get
        End Property

        ''' <summary>All built-in project (starter game) templates.</summary>
        Public ReadOnly Property ProjectTemplatesList As IReadOnlyList(Of ProjectTemplate)
            Get
                Return _ProjectTemplatesList
            End Get
        End Property

        ''' <summary>Finds a level template by id, throwing for an unknown id.</summary>
        Public Function FindLevelTemplate(id As String) As LevelTemplate
            ' Returns the first template whose Id equals the argument. Any id not in the table
            ' throws rather than returning Nothing.
            Dim template = LevelTemplates.FirstOrDefault(Function(item) item.Id = id)
            If template Is Nothing Then Throw New ArgumentException($"Unknown level template '{id}'.")
            Return template
        End Function

        ''' <summary>
        ''' Creates and saves a project from a project template: builds every
        ''' template level and links each level's exit to the next one, so the
        ''' generated game plays through in order.
        ''' </summary>
        Public Function CreateProject(manifestPath As String, name As String, templateId As String) As GameProjectSession
            ' Throws before any session is created, so an unknown template id leaves nothing on
            ' disk.
            Dim template = ProjectTemplatesList.FirstOrDefault(Function(item) item.Id = templateId)
            If template Is Nothing Then Throw New ArgumentException($"Unknown project template '{templateId}'.")

            Dim session = GameProjectSession.Create(manifestPath, name)
            ' Makes sure the starter sprites exist before any template places items.
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)

            Dim firstLevel = session.Project.Levels(0)
            Dim levels As New List(Of ProjectLevel)

            For index = 0 To template.Levels.Length - 1
                Dim levelTemplate = FindLevelTemplate(template.Levels(index))
                If index = 0 Then
                    ' Reuse the default level that the new session already created.
                    session.RenameLevel(firstLevel.Id, levelTemplate.Name)
                    ApplyLevelTemplate(session, firstLevel, levelTemplate)
                    levels.Add(firstLevel)
                Else
                    ' The new level takes the template's display name. This path calls
                    ' EnsureStarterSprites again.
                    levels.Add(AddLevelFromTemplate(session, levelTemplate.Name, levelTemplate.Id))
                End If
            Next

            ' Chain the levels: every exit but the last leads to the next level.
            For index = 0 To levels.Count - 2
                ' Every entity carrying an ExitComponent points to the following level. For
                ' example, the showcase template has five levels, so indexes 0 to 3 are linked:
                ' arena to key-door, key-door to multi-floor, and so on. The blank template has
                ' one level, so this loop does not run.
                For Each [exit] In session.Documents(levels(index).Id).Scene.Entities.Where(Function(entity) entity.Components.ContainsKey("ExitComponent"))
                    CType([exit].Components("ExitComponent"), ExitComponent).DestinationLevelId = levels(index + 1).Id
                Next
            Next

            ' Saving comes after chaining, so the saved data includes the exit destinations.
            session.Save()
            Return session
        End Function

        ''' <summary>Adds a new level built from the named level template.</summary>
        Public Function AddLevelFromTemplate(session As GameProjectSession,
                                             name As String,
                                             templateId As String) As ProjectLevel
            ' Looking up the template first means an unknown id throws before a level is added to
            ' the session.
            Dim template = FindLevelTemplate(templateId)
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)

            Dim level = session.AddLevel(name)
            ApplyLevelTemplate(session, level, template)
            Return level
        End Function

        Private Sub ApplyLevelTemplate(session As GameProjectSession, level As ProjectLevel, template As LevelTemplate)
            ' The blank room keeps the session's default map and spawn unchanged, and its Build
            ' delegate is never called.
            If template.Id = "blank-room" Then Return

            ' A fresh level arrives with a player spawn; the template supplies the
            ' whole map, so everything but the player spawn is removed.
            Dim document = session.Documents(level.Id)
            document.Scene.Entities.RemoveAll(Function(item) Not String.Equals(item.Name, "Player Spawn",
                                                                                 StringComparison.OrdinalIgnoreCase))

            ' Map size is chosen by template id: arena is 16 × 16, key-door is 15 × 9, multi-floor
            ' is 14 × 14, and any other id is 12 × 12. Each Build method's Room call must stay
            ' inside these bounds; for example, key-door uses Room(0,0,14,8).
            Dim width = If(template.Id = "arena", 16, If(template.Id = "key-door", 15,
                        If(template.Id = "multi-floor", 14, 12)))
            Dim height = If(template.Id = "arena", 16, If(template.Id = "key-door", 9,
                         If(template.Id = "multi-floor", 14, 12)))
            Dim map As New GridMap(width, height) With {.Name = level.Name}
            map.AddLayer("Floor")
            ' The camera's first argument is half the width, for example 8.0 on the 16-wide arena.
            map.Camera = New GridCamera(width / 2.0F, -2.0F, 14.0F, 0.0F, -50.0F)
            ' Assigning the map discards the document's previous map entirely.
            document.Map = map

            ' Build runs after the entity removal, so the builder's id counter starts one past the
            ' surviving spawn's id.
            template.Build.Invoke(New LevelBuilder(map, document.Scene))
        End Sub

        Private Sub BuildArena(b As LevelBuilder)
            b.Room(0, 0, 15, 15)
            b.MoveSpawn(8.5F, 1.5F)
            ' All three guards share the name Guard. Each one's EnemyComponent is replaced with
            ' movement enabled, 8 damage and a 7-unit attack range.
            For Each post As (Single, Single) In {(12.5F, 12.5F), (3.5F, 12.5F), (12.5F, 6.5F)}
                Dim guard = b.Add(GameplayItemKind.Enemy, post.Item1, post.Item2, name:="Guard")
                guard.Components("EnemyComponent") = New EnemyComponent With {.CanMove = True, .Damage = 8.0F,
                                                                              .AttackRange = 7.0F}
            Next
            b.Add(GameplayItemKind.HealthPickup, 8.5F, 8.5F)
            b.Add(GameplayItemKind.AmmoPickup, 2.5F, 7.5F)
            b.Add(GameplayItemKind.ArmorPickup, 13.5F, 2.5F)
            b.Add(GameplayItemKind.Checkpoint, 8.5F, 4.5F)
            ' This exit requires all enemies defeated, so the player must clear the guards before
            ' leaving.
            b.AddExit(8.5F, 14.5F, defeatEnemies:=True)
        End Sub

        Private Sub BuildKeyDoor(b As LevelBuilder)
            b.Room(0, 0, 14, 8)
            b.Wall(7, 1, 7, 7)
            b.Opening(7, 4)
            b.MoveSpawn(2.5F, 4.5F)
            ' The door sits at the coordinates of the cell opened at (7,4) and is turned 90
            ' degrees to match the vertical wall at x = 7.
            LevelBuilder.Rotate(b.Add(GameplayItemKind.Door, 7.5F, 4.5F, name:="Gold door"), 90.0F)
            b.Add(GameplayItemKind.KeyPickup, 4.5F, 6.5F, name:="Gold key")
            b.Add(GameplayItemKind.Checkpoint, 9.5F, 4.5F)
            b.AddExit(12.5F, 4.5F)
        End Sub

        Private Sub BuildMultiFloor(b As LevelBuilder)
            b.Room(0, 0, 13, 13)
            ' Adds an elevation-3 floor covering x 7 to 12 and y 1 to 12. The checkpoint and exit
            ' below pass elevation 3 and lie at x 8.5 and 11.5, inside that deck.
            b.Floor(3, 7, 1, 12, 12)
            ' The stair flight starts at cell (3,3) on the ground floor with rotation 90. The
            ' ladder at (10,10) is also painted at elevation 0.
            b.Stairs(3, 3, 90)
            b.Ladder(10, 10)
            b.MoveSpawn(1.5F, 3.5F, yaw:=90.0F)
            b.Add(GameplayItemKind.HealthPickup, 2.5F, 10.5F)
            b.Add(GameplayItemKind.Checkpoint, 8.5F, 3.5F, 3, name:="Upper deck")
            b.AddExit(11.5F, 2.5F, 3)
        End Sub

        Private Sub BuildPlatePuzzle(b As LevelBuilder)
            b.Room(0, 0, 11, 11)
            b.Wall(6, 1, 6, 10)
            b.Opening(6, 5)
            b.MoveSpawn(1.5F, 1.5F)
            Dim gate = b.Add(GameplayItemKind.Door, 6.5F, 5.5F, name:="Plate gate")
            LevelBuilder.Rotate(gate, 90.0F)
            ' Replaces the door's DoorComponent so it opens by trigger and needs no key.
            gate.Components("DoorComponent") = New DoorComponent With {
                .Activation = DoorActivation.Trigger,
                .RequiredKey = ""
            }
            Dim plate = b.Add(GameplayItemKind.PressurePlate, 3.5F, 7.5F, name:="Gate plate")
            ' Links the plate to the gate by the gate's id, which Add assigned. The gate must
            ' therefore be created before this component.
            Dim trigger = New TriggerVolumeComponent With {.DoorId = gate.Id}
            plate.Components("TriggerVolumeComponent") = trigger
            b.Add(GameplayItemKind.PhysicsCrate, 3.5F, 4.5F, name:="Push onto the plate")
            b.AddExit(9.5F, 5.5F)
        End Sub

        Private Sub BuildNpcPlaza(b As LevelBuilder)
            b.Room(0, 0, 11, 11)
            b.MoveSpawn(5.5F, 1.5F)
            Dim keeper = b.Add(GameplayItemKind.NPC, 8.5F, 8.5F, name:="Keeper")
            ' Relies on the NPC kind already carrying an InventoryComponent from CreateItem. The
            ' cast throws if it is missing. The silver key is appended to the Keeper only.
            CType(keeper.Components("InventoryComponent"), InventoryComponent).Keys.Add("silver")
            b.Add(GameplayItemKind.NPC, 3.5F, 6.5F, name:="Visitor")
            b.Add(GameplayItemKind.NPC, 6.5F, 4.5F, name:="Trader")
            ' The exit has no key or enemy requirement, so the NPCs never block leaving.
            b.AddExit(5.5F, 10.5F)
        End Sub

    End Module

End Namespace
