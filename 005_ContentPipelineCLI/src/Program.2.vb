' Builds the content pipeline's command-line interface. Each subcommand declares its options,
' binds them by position to a handler lambda and is registered on a root command, which Main runs
' with the process arguments. The import and build commands share an incremental copy routine: it
' hashes every source file with SHA-256, compares each hash with a JSON cache kept in the output
' folder, copies only new or changed files and can prune stale outputs. Pack, list, VFS and
' validation commands pass their paths to the packaging, virtual file system and project loaders,
' while the check commands run self-contained suites. On failure a handler catches the exception,
' writes to standard error and sets Environment.ExitCode to 1, which Main returns in preference to
' the parser's own result.
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports IO = System.IO
Imports TaldaNex.Engine.Core.Packaging
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Licensing
Imports TaldaNex.Engine.Core.Scripting
Imports System.CommandLine
Imports System.CommandLine.Invocation

Module Program
    ''' <summary>
    ''' Streams the whole file through SHA-256 and returns the 32-byte digest as 64 lowercase hex
    ''' characters. BitConverter yields pairs such as "9F-0A-…", so removing the dashes and
    ''' lowercasing gives "9f0a…". These strings are the values stored in the import cache, so
    ''' changing the format would make every file look changed on the next import.
    ''' </summary>
    Private Function ComputeSha256Hex(filePath As String) As String
        Using s = IO.File.OpenRead(filePath)
            Using sha = SHA256.Create()
                Dim hash = sha.ComputeHash(s)
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the import cache, a flat JSON object that maps forward-slash relative paths to hex
    ''' hashes. A missing file yields an empty case-insensitive map, so every source file counts as
    ''' new. Malformed JSON throws, and the caller's handler reports it as an import failure.
    ''' </summary>
    Private Function LoadManifest(path As String) As Dictionary(Of String, String)
        If Not IO.File.Exists(path) Then
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If
        Dim json = IO.File.ReadAllText(path)
        ' Deserialize returns Nothing when the file holds the JSON literal null, which is why the
        ' next line falls back to an empty map.
        Dim dict = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(json)
        Return If(dict, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Writes the cache as indented JSON and replaces the whole file, so entries not present in
    ''' dict are dropped. The parent folder is created first so the write cannot fail on a missing
    ''' directory.
    ''' </summary>
    Private Sub SaveManifest(path As String, dict As Dictionary(Of String, String))
        Dim opts As New JsonSerializerOptions() With {.WriteIndented = True}
        Dim json = System.Text.Json.JsonSerializer.Serialize(dict, opts)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, json)
    End Sub

    ''' <summary>
    ''' Mirrors src into outp and returns how many files were copied and skipped; the two counts
    ''' always add up to the number of source files. A file is copied only when its content hash
    ''' differs from the cached one or its output copy is missing. With clean set, outputs that have
    ''' no matching source file, and folders left empty, are removed afterwards. The cache is
    ''' rewritten from this run's hashes only at the end, so an exception before that point leaves
    ''' the previous cache in place.
    ''' </summary>
    Private Function ImportIncremental(src As String, outp As String, clean As Boolean) As (copied As Integer, skipped As Integer)
        ' A missing source throws before anything in outp is created or touched.
        If Not IO.Directory.Exists(src) Then Throw New IO.DirectoryNotFoundException(src)
        IO.Directory.CreateDirectory(outp)
        ' The cache sits inside the output folder it describes, so the clean pass below has to
        ' step over it by name.
        Dim manifestPath = IO.Path.Combine(outp, ".crcache.json")
        ' load previous manifest
        Dim prev = LoadManifest(manifestPath)
        ' curr records only the files seen in this run. Saving curr rather than prev is what drops
        ' cache entries for files deleted from the source.
        Dim curr = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Every file in every subfolder of src is listed before any copying starts.
        Dim files = IO.Directory.GetFiles(src, "*", SearchOption.AllDirectories)
        Dim copied As Integer = 0
        Dim skipped As Integer = 0

        For Each f In files
            ' The relative path is both the cache key and the location under outp, so the output
            ' tree keeps the source layout.
            Dim rel = IO.Path.GetRelativePath(src, f)
            ' Backslashes become forward slashes so cache keys match between runs on different
            ' platforms, e.g. "textures\wall.png" becomes "textures/wall.png".
            rel = rel.Replace("\", "/")
            ' Every file is read and hashed on every run, including unchanged ones; the
            ' incremental saving is only in copying.
            Dim hash = ComputeSha256Hex(f)
            curr(rel) = hash
            Dim dest = IO.Path.Combine(outp, rel)
            ' The destination's folder is created for each file so nested source folders appear in
            ' outp before the copy runs.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
            Dim prevHash As String = Nothing
            ' A file is skipped only when three conditions hold: it was cached, its hash matches
            ' (compared case-insensitively), and the destination still exists. Deleting an output
            ' by hand therefore forces a fresh copy even though the cache says the file is
            ' unchanged.
            If prev.TryGetValue(rel, prevHash) AndAlso String.Equals(prevHash, hash, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(dest) Then
                ' unchanged
                skipped += 1
            Else
                ' Overwrite is enabled because a changed file's earlier copy is normally still at
                ' dest.
                File.Copy(f, dest, True)
                copied += 1
            End If
        Next

        ' The clean pass compares output files against curr, the set of files just imported,
        ' rather than rescanning the source folder.
        If clean Then
            ' remove files in outp that are not in the current manifest
            For Each ofile In IO.Directory.GetFiles(outp, "*", SearchOption.AllDirectories)
                ' The cache file is recognised by file name alone, so a file with that name is
                ' kept in any subfolder of outp, not only at its root.
                If IO.Path.GetFileName(ofile).Equals(".crcache.json", StringComparison.OrdinalIgnoreCase) Then Continue For
                ' Output paths get the same slash normalisation as source paths, so "a\b.png" in
                ' outp matches the key "a/b.png" recorded above; curr's comparer also ignores
                ' case.
                Dim rel = IO.Path.GetRelativePath(outp, ofile).Replace("\", "/")
                If Not curr.ContainsKey(rel) Then
                    ' If a file cannot be deleted, the error is swallowed, the file stays in place
                    ' and the import still succeeds.
                    Try
                        IO.File.Delete(ofile)
                    Catch
                    End Try
                End If
            Next
            ' remove empty dirs, deepest first
            For Each d In IO.Directory.GetDirectories(outp, "*", SearchOption.AllDirectories).OrderByDescending(Function(dir) dir.Length)
                ' The folders are sorted by path length, longest first, so every child is visited
                ' before its parent, since a child's path always extends its parent's. For
                ' example, "out/a/b" is removed before "out/a" is tested, so a parent whose only
                ' content was an empty child is itself empty by the time it is checked.
                If IO.Directory.GetFiles(d).Length = 0 AndAlso IO.Directory.GetDirectories(d).Length = 0 Then
                    Try
                        ' The delete is non-recursive, so a folder that gained content since the
                        ' check is not removed; failures are ignored like the file deletions
                        ' above.
                        IO.Directory.Delete(d, False)
                    Catch
                    End Try
                End If
            Next
        End If

        ' save manifest
        SaveManifest(manifestPath, curr)
        ' These counts feed the "Copied …, skipped …" line printed by both import and build.
        Return (copied, skipped)
    End Function

    ''' <summary>
    ''' Creates the root command and every subcommand. In each SetHandler call, the option objects
    ''' listed after the lambda are bound to the lambda's parameters in that order. Adding an option
    ''' therefore means adding both the symbol and a parameter of matching type at the same
    ''' position.
    ''' </summary>
    Public Function BuildRootCommand() As RootCommand
        Dim root As New RootCommand("TaldaNex Content Pipeline CLI")

        ' import command
        Dim importCmd As New Command("import", "Import assets into a working directory (incremental)")
        ' Because these options are required, the parser rejects a call that omits them before any
        ' handler runs.
        Dim srcOption As New [Option](Of String)("--src", "Source path") With {.IsRequired = True}
        Dim outOption As New [Option](Of String)("--out", "Output path") With {.IsRequired = True}
        Dim cleanOption As New [Option](Of Boolean)("--clean", "Remove outputs not present in source")
        ' --clean is a flag: giving it without a value sets it to true, and leaving it out gives
        ' false.
        cleanOption.SetDefaultValue(False)
        importCmd.AddOption(srcOption)
        importCmd.AddOption(outOption)
        importCmd.AddOption(cleanOption)
        ' The parameters src, outp and clean receive --src, --out and --clean, following the order
        ' of the symbols passed after the lambda.
        importCmd.SetHandler(Sub(src As String, outp As String, clean As Boolean)
                                 Try
                                     Dim res = ImportIncremental(src, outp, clean)
                                     Console.WriteLine($"Import complete. Copied {res.copied}, skipped {res.skipped}.")
                                 Catch ex As Exception
                                     Console.Error.WriteLine($"Import failed: {ex.Message}")
                                     ' Setting the exit code instead of rethrowing keeps the
                                     ' console output to one line; Main turns the value into the
                                     ' process result.
                                     Environment.ExitCode = 1
                                 End Try
                             End Sub, srcOption, outOption, cleanOption)

        ' pack
        Dim packCmd As New Command("pack", "Pack content into .crpak")
        Dim inputOption As New [Option](Of String)("--input", "Input directory") With {.IsRequired = True}
        Dim pakOption As New [Option](Of String)("--pak", "Output .crpak file") With {.IsRequired = True}
        ' No default is set here, so an omitted --compression reaches the handler as Nothing.
        Dim compressionOption As New [Option](Of String)("--compression", "Compression: none|lz4")
        packCmd.AddOption(inputOption)
        packCmd.AddOption(pakOption)
        packCmd.AddOption(compressionOption)
        packCmd.SetHandler(Sub(inputDir As String, pak As String, comp As String)
                               Try
                                   ' Only the word "none", in any case, turns compression off.
                                   ' Anything else, including Nothing or a misspelling such as
                                   ' "lz5", selects LZ4.
                                   Dim kind = If(String.Equals(comp, "none", StringComparison.OrdinalIgnoreCase), CompressionKind.None, CompressionKind.LZ4)
                                   ' Pack reads inputDir exactly as given; unlike build, no import
                                   ' step runs first.
                                   CrPak.Pack(inputDir, pak, kind)
                                   Console.WriteLine($"Packed '{inputDir}' -> '{pak}' ({kind})")
                               Catch ex As Exception
                                   Console.Error.WriteLine($"Pack failed: {ex.Message}")
                                   Environment.ExitCode = 1
                               End Try
                           End Sub, inputOption, pakOption, compressionOption)

        ' build (import then pack)
        Dim buildCmd As New Command("build", "Import (incremental) then pack into .crpak")
        Dim buildSrc As New [Option](Of String)("--src", "Source path") With {.IsRequired = True}
        Dim buildStage As New [Option](Of String)("--staging", "Staging/output directory") With {.IsRequired = True}
        Dim buildPak As New [Option](Of String)("--pak", "Output .crpak file") With {.IsRequired = True}
        Dim buildCompression As New [Option](Of String)("--compression", "Compression: none|lz4")
        ' Build defaults to "lz4" explicitly, unlike pack; the outcome matches pack's because of
        ' the mapping below.
        buildCompression.SetDefaultValue("lz4")
        Dim buildClean As New [Option](Of Boolean)("--clean", "Remove outputs not present in source")
        buildClean.SetDefaultValue(False)
        buildCmd.AddOption(buildSrc)
        buildCmd.AddOption(buildStage)
        buildCmd.AddOption(buildPak)
        buildCmd.AddOption(buildCompression)
        buildCmd.AddOption(buildClean)
        buildCmd.SetHandler(Sub(src As String, stage As String, pak As String, comp As String, clean As Boolean)
                                Try
                                    ' The staging folder is both import's output and pack's input.
                                    ' Without --clean, files left there from an earlier source
                                    ' layout stay in the folder Pack reads, and the .crcache.json
                                    ' file is also present there when Pack runs.
                                    Dim ires = ImportIncremental(src, stage, clean)
                                    Console.WriteLine($"Import complete. Copied {ires.copied}, skipped {ires.skipped}.")
                                    Dim kind = If(String.Equals(comp, "none", StringComparison.OrdinalIgnoreCase), CompressionKind.None, CompressionKind.LZ4)
                                    ' If the import throws, this line is never reached, so no
                                    ' package is written from a half-updated staging folder.
                                    CrPak.Pack(stage, pak, kind)
                                    Console.WriteLine($"Built package: '{pak}' from staging '{stage}' ({kind})")
                                Catch ex As Exception
                                    Console.Error.WriteLine($"Build failed: {ex.Message}")
                                    Environment.ExitCode = 1
                                End Try
                            End Sub, buildSrc, buildStage, buildPak, buildCompression, buildClean)

        ' list
        Dim listCmd As New Command("list", "List contents of a .crpak")
        Dim listPakOption As New [Option](Of String)("--pak", "Input .crpak file") With {.IsRequired = True}
        listCmd.AddOption(listPakOption)
        listCmd.SetHandler(Sub(pak As String)
                               Try
                                   ' The Using block disposes the reader once listing ends, even
                                   ' if writing a name to the console fails.
                                   Using r As New CrPakReader(pak)
                                       For Each n In r.ListNames()
                                           Console.WriteLine(n)
                                       Next
                                   End Using
                               Catch ex As Exception
                                   Console.Error.WriteLine($"List failed: {ex.Message}")
                                   Environment.ExitCode = 1
                               End Try
                           End Sub, listPakOption)

        ' vfs-list
        Dim vfsListCmd As New Command("vfs-list", "List files in a mounted VFS path")
        Dim mount As New [Option](Of String)("--mount", "Mount name") With {.IsRequired = True}
        Dim pathOption As New [Option](Of String)("--path", "Mount source (folder or .crpak)") With {.IsRequired = True}
        vfsListCmd.AddOption(mount)
        vfsListCmd.AddOption(pathOption)
        vfsListCmd.SetHandler(Sub(m As String, p As String)
                                  Try
                                      ' Each invocation gets a fresh VFS. The mount name given on
                                      ' the command line is also the name passed to Enumerate, so
                                      ' the listing covers exactly the source given in --path.
                                      Dim vfs As IVirtualFileSystem = New SimpleVfs()
                                      vfs.Mount(m, p)
                                      For Each s In vfs.Enumerate(m)
                                          Console.WriteLine(s)
                                      Next
                                  Catch ex As Exception
                                      Console.Error.WriteLine($"vfs-list failed: {ex.Message}")
                                      Environment.ExitCode = 1
                                  End Try
                              End Sub, mount, pathOption)

        ' Mounts the package under the fixed name "proj" and loads a level manifest addressed
        ' relative to that mount; the manifest defaults to level.crlevel.json.
        Dim validateLevelCmd As New Command("validate-level", "Validate a packaged level manifest, scene, and map")
        Dim validateLevelPakOption As New [Option](Of String)("--pak", "Input .crpak file") With {.IsRequired = True}
        Dim validateLevelManifestOption As New [Option](Of String)("--manifest", "Manifest path inside the package")
        validateLevelManifestOption.SetDefaultValue("level.crlevel.json")
        validateLevelCmd.AddOption(validateLevelPakOption)
        validateLevelCmd.AddOption(validateLevelManifestOption)
        validateLevelCmd.SetHandler(Sub(pak As String, manifest As String)
                                        ' The VFS is created before the Try block so the Finally
                                        ' block can reach it to unmount.
                                        Dim vfs As IVirtualFileSystem = New SimpleVfs()
                                        Try
                                            vfs.Mount("proj", pak)
                                            ' A load that throws is the failure signal. On success
                                            ' a summary is printed, e.g. "Valid level: Hall; 12
                                            ' entities; 3 layers; 64x64 cells".
                                            Dim level = PackagedLevelLoader.Load(vfs, "proj", manifest, Nothing)
                                            Console.WriteLine($"Valid level: {level.Scene.Name}; {level.Scene.Entities.Count} entities; {level.Map.Layers.Count} layers; {level.Map.Width}x{level.Map.Height} cells")
                                        Catch ex As Exception
                                            Console.Error.WriteLine($"Level validation failed: {ex.Message}")
                                            Environment.ExitCode = 1
                                        Finally
                                            ' The unmount runs on success and failure alike.
                                            vfs.Unmount("proj")
                                        End Try
                                    End Sub, validateLevelPakOption, validateLevelManifestOption)

        ' smoke
        Dim smokeCmd As New Command("smoke", "Run engine smoke tests (serialization, VFS, jobs)")

        ' check-visual-scripts: visual script and general script checks.
        Dim checkScriptsCmd As New Command("check-visual-scripts", "Check graph compilation, generated Lua, packaging and saved progress")
        ' The visual suite runs first. If it throws, the general suite does not run, and the whole
        ' exception, including its type and stack trace, is written rather than only its message.
        checkScriptsCmd.SetHandler(Sub()
                                       Try
                                           VisualScriptChecks.Run()
                                           GeneralScriptChecks.Run()
                                       Catch ex As Exception
                                           Console.Error.WriteLine(ex)
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub)
        ' Commands declared from here on are registered right after their handler. The ones
        ' declared earlier are only added near the end of this function, so a new command must be
        ' added to root somewhere or it is unreachable.
        root.AddCommand(checkScriptsCmd)

        ' check-weapon-animations: held weapon animation states, sheets,
        ' playback, assets and packages.
        Dim checkWeaponAnimsCmd As New Command("check-weapon-animations", "Check held weapon animation states, sheets, playback, assets and packages")
        checkWeaponAnimsCmd.SetHandler(Sub()
                                           Try
                                               ' The suite signals failure by throwing; nothing is
                                               ' printed here on success.
                                               WeaponAnimationChecks.Run()
                                           Catch ex As Exception
                                               Console.Error.WriteLine(ex)
                                               Environment.ExitCode = 1
                                           End Try
                                       End Sub)
        root.AddCommand(checkWeaponAnimsCmd)

        ' check-weapons: projectile/melee combat, pickups, switching and
        ' saved inventory.
        Dim checkWeaponsCmd As New Command("check-weapons", "Check multiple weapons, projectile/melee combat, pickups, switching and saved inventory")
        checkWeaponsCmd.SetHandler(Sub()
                                       Try
                                           WeaponChecks.Run()
                                           ' Of the check commands in this function, only this one
                                           ' prints a success line itself.
                                           Console.WriteLine("Weapon checks: OK")
                                       Catch ex As Exception
                                           Console.Error.WriteLine(ex)
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub)
        root.AddCommand(checkWeaponsCmd)

        ' encode-texture: offline content conversion to a .ktx2 texture.
        Dim encodeCmd As New Command("encode-texture", "Encode a PNG/JPG/TGA/BMP image to a KTX2 texture (BCn or RGBA8, optional Zstd)")
        Dim encodeIn As New [Option](Of String)("--in", "Input image") With {.IsRequired = True}
        Dim encodeOut As New [Option](Of String)("--out", "Output .ktx2 (default: input with .ktx2)")
        ' The format option gets its default from a factory returning "bc7". The three flag
        ' options default to false, so a plain call writes an sRGB BC7 texture with mipmaps and
        ' without Zstd.
        Dim encodeFormat As New [Option](Of String)("--format", Function() "bc7", "bc7 | bc3 | bc1 | bc5 | rgba8")
        Dim encodeLinear As New [Option](Of Boolean)("--linear", "Store as linear data (normal/roughness maps) instead of sRGB")
        Dim encodeNoMips As New [Option](Of Boolean)("--no-mips", "Write only the base level")
        Dim encodeZstd As New [Option](Of Boolean)("--zstd", "Apply KTX2 Zstandard supercompression")
        encodeCmd.AddOption(encodeIn)
        encodeCmd.AddOption(encodeOut)
        encodeCmd.AddOption(encodeFormat)
        encodeCmd.AddOption(encodeLinear)
        encodeCmd.AddOption(encodeNoMips)
        encodeCmd.AddOption(encodeZstd)
        ' This handler takes the invocation context and reads each option from the parse result
        ' itself, instead of having the options bound to lambda parameters.
        encodeCmd.SetHandler(Sub(ctx As InvocationContext)
                                 Dim r = ctx.ParseResult
                                 Try
                                     Dim input = r.GetValueForOption(encodeIn)
                                     ' Without --out, the input's extension is replaced, e.g.
                                     ' "art/wall.png" becomes "art/wall.ktx2"; an input with no
                                     ' extension gets ".ktx2" appended.
                                     Dim output = If(r.GetValueForOption(encodeOut),
                                                     IO.Path.ChangeExtension(input, ".ktx2"))
                                     Dim textureEncoding As Ktx2Encoding
                                     ' Parsing ignores case, so "BC7" and "bc7" select the same
                                     ' encoding. A name outside the enumeration throws here and is
                                     ' reported like any other failure.
                                     If Not [Enum].TryParse(Of Ktx2Encoding)(r.GetValueForOption(encodeFormat), True, textureEncoding) Then
                                         Throw New ArgumentException("Unknown --format; use bc7, bc3, bc1, bc5 or rgba8.")
                                     End If
                                     Dim image As StbImageSharp.ImageResult
                                     Using stream = IO.File.OpenRead(input)
                                         ' Decoding always requests four components, so image.Data
                                         ' holds width × height × 4 bytes whatever channels the
                                         ' file had; a 256×256 image gives 262,144 bytes, which is
                                         ' the layout Encode receives.
                                         image = StbImageSharp.ImageResult.FromStream(stream, StbImageSharp.ColorComponents.RedGreenBlueAlpha)
                                     End Using
                                     Dim texture = Ktx2Texture.Encode(image.Data, image.Width, image.Height,
                                                                      New Ktx2EncodeOptions With {
                                                                          .Encoding = textureEncoding,
                                                                          .Srgb = Not r.GetValueForOption(encodeLinear),
                                                                          .GenerateMipmaps = Not r.GetValueForOption(encodeNoMips),
                                                                          .Zstd = r.GetValueForOption(encodeZstd)
                                                                      })
                                     texture.Save(output)
                                     ' Reading the saved file back makes a texture that cannot be
                                     ' parsed fail the command; the file written by Save stays on
                                     ' disk in that case.
                                     Ktx2Texture.Load(output) ' round-trip validation
                                     ' The level count printed comes from the encoded texture, so
                                     ' with --no-mips it reports the levels actually written.
                                     Console.WriteLine($"Encoded {image.Width}x{image.Height} {textureEncoding} ({texture.Levels.Count} levels) -> {output}")
                                 Catch ex As Exception
                                     Console.Error.WriteLine("Texture encode failed: " + ex.Message)
                                     Environment.ExitCode = 1
                                 End Try
                             End Sub)
        root.AddCommand(encodeCmd)

        ' check-reachability: checks that keys/pickups/checkpoints/exits are
        ' reachable from the Player Spawn. Exit 1 when any level reports issues.
        Dim reachCmd As New Command("check-reachability", "Check that each level's keys, pickups, checkpoints and exits are reachable from its Player Spawn")
        Dim reachProject As New [Option](Of String)("--project", "Input .crproject") With {.IsRequired = True}
        reachCmd.AddOption(reachProject)
        reachCmd.SetHandler(Sub(projectPath As String)
                                Try
                                    ' Opens the project once; each level's scene and map are then
                                    ' taken from the session's documents, looked up by level id.
                                    Dim session = GameProjectSession.Open(projectPath)
                                    ' Keys found in a level are carried into every later level, in
                                    ' the project's level order. A door in the second level that
                                    ' needs a key from the first is therefore not reported, and
                                    ' reordering levels can change the results.
                                    Dim inheritedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                    Dim totalIssues As Integer = 0
                                    For Each level In session.Project.Levels
                                        Dim document = session.Documents(level.Id)
                                        Dim report = LevelReachability.Analyze(document.Scene, document.Map, inheritedKeys)
                                        Console.WriteLine($"{level.Name}: {report.CheckedItems} items, {report.ReachablePoints} reachable points, keys [{String.Join(", ", report.Keys)}], {report.Issues.Count} issue(s)")
                                        For Each issue In report.Issues
                                            Console.WriteLine("  ISSUE " & issue.ToString())
                                        Next
                                        For Each assumption In report.Assumptions
                                            Console.WriteLine("  assumes " & assumption)
                                        Next
                                        ' Issues are summed over all levels instead of stopping
                                        ' early, so every level's report is printed before the
                                        ' exit code is decided.
                                        totalIssues += report.Issues.Count
                                        ' keys found propagate into later levels
                                        inheritedKeys.UnionWith(report.Keys)
                                    Next
                                    ' Issues alone set exit code 1 without any exception; the
                                    ' reports themselves still go to standard output.
                                    If totalIssues > 0 Then Environment.ExitCode = 1
                                Catch ex As Exception
                                    Console.Error.WriteLine("Reachability check failed: " & ex.Message)
                                    Environment.ExitCode = 1
                                End Try
                            End Sub, reachProject)
        root.AddCommand(reachCmd)

        Dim checkBindingsCmd As New Command("check-bindings", "Check Lua solid-body control and weapon-configuration bindings")
        checkBindingsCmd.SetHandler(Sub()
                                        Try
                                            ' Like the other suites, the binding checks signal
                                            ' failure only by throwing.
                                            BindingChecks.Run()
                                        Catch ex As Exception
                                            Console.Error.WriteLine(ex)
                                            Environment.ExitCode = 1
                                        End Try
                                    End Sub)
        root.AddCommand(checkBindingsCmd)

        Dim checkConsoleCmd As New Command("check-console", "Check Lua hot-reload and the developer console")
        checkConsoleCmd.SetHandler(Sub()
                                       Try
                                           ' A thrown exception is printed in full, so a failing
                                           ' console check shows where it failed.
                                           ConsoleChecks.Run()
                                       Catch ex As Exception
                                           Console.Error.WriteLine(ex)
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub)
        root.AddCommand(checkConsoleCmd)

        ' console-send: send one Lua snippet to a game started with --console-pipe.
        Dim consoleSendCmd As New Command("console-send", "Send a Lua snippet to a game started with --console-pipe")
        Dim consoleSendPipe As New [Option](Of String)("--pipe", "Pipe name") With {.IsRequired = True}
        Dim consoleSendCode As New [Option](Of String)("--code", "Lua snippet") With {.IsRequired = True}
        consoleSendCmd.AddOption(consoleSendPipe)
        consoleSendCmd.AddOption(consoleSendCode)
        consoleSendCmd.SetHandler(Sub(pipe As String, code As String)
                                      Try
                                          ' The reply returned by Send is written to standard
                                          ' output; any exception from it becomes a one-line error
                                          ' and exit code 1.
                                          Console.WriteLine(DevConsoleServer.Send(pipe, code, 5000))
                                      Catch ex As Exception
                                          Console.Error.WriteLine("Console send failed: " & ex.Message)
                                          Environment.ExitCode = 1
                                      End Try
                                  End Sub, consoleSendPipe, consoleSendCode)
        root.AddCommand(consoleSendCmd)

        Dim checkNpcsCmd As New Command("check-npcs", "Check the neutral NPC template and AI")
        checkNpcsCmd.SetHandler(Sub()
                                    Try
                                        ' The NPC suite runs without arguments; its outcome
                                        ' reaches the exit code only through an exception.
                                        NpcChecks.Run()
                                    Catch ex As Exception
                                        Console.Error.WriteLine(ex)
                                        Environment.ExitCode = 1
                                    End Try
                                End Sub)
        root.AddCommand(checkNpcsCmd)

        ' check-decals: persistent surface-impact decals.
        Dim checkDecalsCmd As New Command("check-decals", "Check persistent surface-impact decals")
        checkDecalsCmd.SetHandler(Sub()
                                       Try
                                           ' Like the other check suites, decal checks take no
                                           ' options and report through the exit code.
                                           DecalChecks.Run()
                                       Catch ex As Exception
                                           Console.Error.WriteLine(ex)
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub)
        root.AddCommand(checkDecalsCmd)

        Dim checkArmorCmd As New Command("check-armor", "Check armor pickups, absorption and saved progress")
        checkArmorCmd.SetHandler(Sub()
                                     Try
                                         ' Armor checks follow the same pattern: full exception
                                         ' text on failure, no output here on success.
                                         ArmorChecks.Run()
                                     Catch ex As Exception
                                         Console.Error.WriteLine(ex)
                                         Environment.ExitCode = 1
                                     End Try
                                 End Sub)
        root.AddCommand(checkArmorCmd)

        Dim checkTemplatesCmd As New Command("check-templates", "Check project and level templates")
        checkTemplatesCmd.SetHandler(Sub()
                                         Try
                                             ' Template checks run in-process with no input paths.
                                             TemplateChecks.Run()
                                         Catch ex As Exception
                                             Console.Error.WriteLine(ex)
                                             Environment.ExitCode = 1
                                         End Try
                                     End Sub)
        root.AddCommand(checkTemplatesCmd)

        ' check-reflections: baked reflection probes: placement, bake, file format
        ' and packaging.
        Dim checkReflectionsCmd As New Command("check-reflections", "Check baked reflection probes: placement, bake, file format and packaging")
        checkReflectionsCmd.SetHandler(Sub()
                                           Try
                                               ' Reflection probe checks follow the same
                                               ' throw-to-fail contract as the other suites.
                                               ReflectionChecks.Run()
                                           Catch ex As Exception
                                               Console.Error.WriteLine(ex)
                                               Environment.ExitCode = 1
                                           End Try
                                       End Sub)
        root.AddCommand(checkReflectionsCmd)

        ' check-angled-walls: collision, mesh, brushes, rotation, sliding and
        ' shot normals of angled walls.
        Dim checkAngledWallsCmd As New Command("check-angled-walls", "Check angled walls: collision, mesh, brushes, rotation, sliding and shot normals")
        checkAngledWallsCmd.SetHandler(Sub()
                                           Try
                                               ' Angled wall checks also report failure only by
                                               ' throwing.
                                               AngledWallChecks.Run()
                                           Catch ex As Exception
                                               Console.Error.WriteLine(ex)
                                               Environment.ExitCode = 1
                                           End Try
                                       End Sub)
        root.AddCommand(checkAngledWallsCmd)

        ' check-ambient: placed ambient sounds.
        Dim checkAmbientCmd As New Command("check-ambient", "Check placed ambient sounds")
        checkAmbientCmd.SetHandler(Sub()
                                       Try
                                           ' Ambient sound checks follow the same pattern.
                                           AmbientSoundChecks.Run()
                                       Catch ex As Exception
                                           Console.Error.WriteLine(ex)
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub)
        root.AddCommand(checkAmbientCmd)

        ' check-navigation: A* pursuit, stairs, ladder links and cross-floor
        ' reachability.
        Dim checkNavCmd As New Command("check-navigation", "Check A* pursuit, stairs, ladder links and cross-floor reachability")
        checkNavCmd.SetHandler(Sub()
                                   Try
                                       ' Navigation checks follow the same pattern.
                                       NavigationChecks.Run()
                                   Catch ex As Exception
                                       Console.Error.WriteLine(ex)
                                       Environment.ExitCode = 1
                                   End Try
                               End Sub)
        root.AddCommand(checkNavCmd)

        ' check-textures: KTX2 encoding, optional Zstd supercompression,
        ' parsing and corruption handling.
        Dim checkTexturesCmd As New Command("check-textures", "Check KTX2 encoding, Zstd supercompression, parsing and corruption handling")
        checkTexturesCmd.SetHandler(Sub()
                                        Try
                                            ' The texture suite is separate from encode-texture
                                            ' and takes no input image.
                                            TextureChecks.Run()
                                        Catch ex As Exception
                                            Console.Error.WriteLine(ex)
                                            Environment.ExitCode = 1
                                        End Try
                                    End Sub)
        root.AddCommand(checkTexturesCmd)

        ' check-materials: material parameters, maps, UV motion, packages and
        ' saved progress.
        Dim checkMaterialsCmd As New Command("check-materials", "Check material parameters, maps, UV motion, packages and saved progress")
        checkMaterialsCmd.SetHandler(Sub()
                                         Try
                                             ' Material checks follow the same pattern.
                                             MaterialChecks.Run()
                                         Catch ex As Exception
                                             Console.Error.WriteLine(ex)
                                             Environment.ExitCode = 1
                                         End Try
                                     End Sub)
        root.AddCommand(checkMaterialsCmd)

        ' check-world-materials: painted world materials, their dependencies
        ' and packaging.
        Dim checkWorldMatsCmd As New Command("check-world-materials", "Check painted world materials, dependencies and packaging")
        checkWorldMatsCmd.SetHandler(Sub()
                                         Try
                                             ' World material checks follow the same pattern.
                                             WorldMaterialChecks.Run()
                                         Catch ex As Exception
                                             Console.Error.WriteLine(ex)
                                             Environment.ExitCode = 1
                                         End Try
                                     End Sub)
        root.AddCommand(checkWorldMatsCmd)

        ' check-lighting: scene lighting, shadows, probe baking and post-processing.
        Dim checkLightingCmd As New Command("check-lighting", "Check scene lighting, shadows, probe baking and post-processing")
        checkLightingCmd.SetHandler(Sub()
                                        Try
                                            ' Lighting checks follow the same pattern.
                                            LightingChecks.Run()
                                        Catch ex As Exception
                                            Console.Error.WriteLine(ex)
                                            Environment.ExitCode = 1
                                        End Try
                                    End Sub)
        root.AddCommand(checkLightingCmd)

        Dim lightingSampleCmd As New Command("create-lighting-sample", "Create the Phase 9 lighting sample in Samples/Lighting")
        lightingSampleCmd.SetHandler(Sub()
                                         Try
                                             ' Creates the sample project through the lighting
                                             ' suite's helper, then builds it with Nothing as the
                                             ' package path and prints the builder's result. No
                                             ' release license check runs here, unlike
                                             ' build-project.
                                             Dim session = LightingChecks.CreateProject("Samples/Lighting/Game.crproject")
                                             Console.WriteLine("Lighting sample: " & GameProjectBuilder.Build(session, Nothing))
                                         Catch ex As Exception
                                             Console.Error.WriteLine(ex)
                                             Environment.ExitCode = 1
                                         End Try
                                     End Sub)
        root.AddCommand(lightingSampleCmd)

        ' check-raytracing: DXR shaders, scene capture and packaged fallbacks.
        Dim checkRayTracingCmd As New Command("check-raytracing", "Check DXR shaders, scene capture and packaged fallbacks")
        checkRayTracingCmd.SetHandler(Sub()
                                          Try
                                              RayTracingChecks.Run()
                                          Catch ex As Exception
                                              Console.Error.WriteLine(ex)
                                              Environment.ExitCode = 1
                                          End Try
                                      End Sub)
        root.AddCommand(checkRayTracingCmd)

        Dim rayTracingSampleCmd As New Command("create-raytracing-sample", "Create the Phase 10 ray tracing sample in Samples/RayTracing")
        rayTracingSampleCmd.SetHandler(Sub()
                                           Try
                                               ' Mirrors the lighting sample: the ray tracing suite
                                               ' creates the project and the builder's result is
                                               ' printed.
                                               Dim session = RayTracingChecks.CreateProject("Samples/RayTracing/Game.crproject")
                                               Console.WriteLine("Ray tracing sample: " & GameProjectBuilder.Build(session, Nothing))
                                           Catch ex As Exception
                                               Console.Error.WriteLine(ex)
                                               Environment.ExitCode = 1
                                           End Try
                                       End Sub)
        root.AddCommand(rayTracingSampleCmd)

        ' check-animations: animated sprites, model clips, combat playback and
        ' saved progress.
        Dim checkAnimationsCmd As New Command("check-animations", "Check animated sprites, model clips, combat playback and saved progress")
        checkAnimationsCmd.SetHandler(Sub()
                                          Try
                                              ' Animation checks follow the same pattern.
                                              AnimationChecks.Run()
                                          Catch ex As Exception
                                              Console.Error.WriteLine(ex)
                                              Environment.ExitCode = 1
                                          End Try
                                      End Sub)
        root.AddCommand(checkAnimationsCmd)

        ' generate-lua: visual graph validation and Lua export.
        Dim graphScriptCmd As New Command("generate-lua", "Validate a visual graph and export its sibling Lua file")
        Dim graphScriptOption As New [Option](Of String)("--graph", "Input .crgraph file") With {.IsRequired = True}
        graphScriptCmd.AddOption(graphScriptOption)
        graphScriptCmd.SetHandler(Sub(graphFile As String)
                                      Try
                                          ' The full path resolves a relative --graph against the
                                          ' current directory. The graph's own folder becomes the
                                          ' "proj" mount, so the graph is addressed as "proj:/"
                                          ' followed by its file name.
                                          Dim fullPath = IO.Path.GetFullPath(graphFile)
                                          Dim graphDirectory = IO.Path.GetDirectoryName(fullPath)
                                          Dim vfs As IVirtualFileSystem = New SimpleVfs()
                                          vfs.Mount("proj", graphDirectory)
                                          Dim relative = "proj:/" & IO.Path.GetFileName(fullPath)
                                          Dim graph = VisualScriptAssets.Load(vfs, relative)
                                          ' Save receives the real folder together with the VFS
                                          ' path. The printed Lua name is derived separately from
                                          ' the graph path, e.g. "/work/door.crgraph" gives
                                          ' "/work/door.lua".
                                          VisualScriptAssets.Save(graphDirectory, relative, graph)
                                          Console.WriteLine("Generated Lua: " & IO.Path.ChangeExtension(fullPath, ".lua"))
                                      Catch ex As Exception
                                          Console.Error.WriteLine("Visual script generation failed: " & ex.Message)
                                          Environment.ExitCode = 1
                                      End Try
                                  End Sub, graphScriptOption)
        root.AddCommand(graphScriptCmd)

        ' check-ui: UI persistence, packaging, startup config and script screen actions.
        Dim checkUiCmd As New Command("check-ui", "Check UI persistence, packaging, startup config and script screen actions")
        checkUiCmd.SetHandler(Sub()
                                  Try
                                      ' UI checks follow the same pattern as the other suites.
                                      UiChecks.Run()
                                  Catch ex As Exception
                                      Console.Error.WriteLine(ex)
                                      Environment.ExitCode = 1
                                  End Try
                              End Sub)
        root.AddCommand(checkUiCmd)

        Dim buildProjectCmd As New Command("build-project", "Validate and build a multi-level game project")
        Dim buildProjectOption As New [Option](Of String)("--project", "Input .crproject") With {.IsRequired = True}
        Dim buildPakOption As New [Option](Of String)("--pak", "Output package (default: project Build/game.crpak)")
        buildProjectCmd.AddOption(buildProjectOption)
        buildProjectCmd.AddOption(buildPakOption)
        buildProjectCmd.SetHandler(Sub(projectPath As String, pak As String)
                                       Try
                                           ' The license check runs first, so a missing release
                                           ' license fails before the project is opened.
                                           EngineLicense.RequireReleaseLicense()
                                           ' When --pak is left out, Nothing is passed to Build,
                                           ' and the builder's returned result is what gets
                                           ' printed.
                                           Console.WriteLine("Built game: " & GameProjectBuilder.Build(GameProjectSession.Open(projectPath), pak))
                                       Catch ex As Exception
                                           Console.Error.WriteLine($"Project build failed: {ex.Message}")
                                           Environment.ExitCode = 1
                                       End Try
                                   End Sub, buildProjectOption, buildPakOption)
        root.AddCommand(buildProjectCmd)

        Dim validateGameCmd As New Command("validate-game", "Validate a game package and all registered levels")
        Dim validateGamePakOption As New [Option](Of String)("--pak", "Input .crpak") With {.IsRequired = True}
        validateGameCmd.AddOption(validateGamePakOption)
        validateGameCmd.SetHandler(Sub(pak As String)
                                       Dim vfs As IVirtualFileSystem = New SimpleVfs()
                                       Try
                                           vfs.Mount("proj", pak)
                                           ' Opening the campaign from the mounted package is the
                                           ' validation; any problem surfaces as an exception.
                                           Dim campaign = GameCampaign.Open(vfs, "proj", Nothing)
                                           Console.WriteLine($"Valid game: {campaign.Manifest.Name}; {campaign.Manifest.Levels.Count} levels")
                                       Catch ex As Exception
                                           Console.Error.WriteLine($"Game validation failed: {ex.Message}")
                                           Environment.ExitCode = 1
                                       Finally
                                           ' The unmount runs whether or not the campaign opened.
                                           vfs.Unmount("proj")
                                       End Try
                                   End Sub, validateGamePakOption)
        root.AddCommand(validateGameCmd)

        ' Smoke.Run's integer result becomes the exit code directly. There is no Try block here,
        ' so an exception from it is not caught by this handler.
        smokeCmd.SetHandler(Sub() Environment.ExitCode = Smoke.Run())

        ' add commands to root
        root.Add(importCmd)
        ' These seven subcommands were declared earlier in this function but are only attached to
        ' the root here.
        root.Add(packCmd)
        root.Add(buildCmd)
        root.Add(listCmd)
        root.Add(vfsListCmd)
        root.Add(validateLevelCmd)
        root.Add(smokeCmd)

        Return root
    End Function

    ''' <summary>
    ''' STAThread runs the entry thread in a single-threaded COM apartment.
    ''' </summary>
    <STAThread>
    Public Function Main(args As String()) As Integer
        ' Build root command and invoke
        Dim root As RootCommand = BuildRootCommand()

        ' Invoke and honor any non-zero exit code set by handlers via Environment.ExitCode
        Dim rc As Integer = root.Invoke(args, Nothing)
        ' Handlers set ExitCode instead of throwing, and a handler that returns normally leaves rc
        ' at zero. A non-zero ExitCode therefore takes precedence, while rc still carries the
        ' parser's own result, for example when a required option is missing.
        If Environment.ExitCode <> 0 Then
            Return Environment.ExitCode
        End If
        Return rc
    End Function


End Module
