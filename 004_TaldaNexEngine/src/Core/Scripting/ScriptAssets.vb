' Reads Lua script source through the virtual file system with a 32 KiB cap, builds a restricted
' MoonSharp interpreter, and checks that a script compiles in that interpreter. Validate calls
' Read, then compiles the text in a fresh sandbox, and wraps any failure in InvalidDataException
' with the path in the message.
Option Strict On

Imports System.IO
Imports System.Text
Imports TaldaNex.Engine.Core.VFS
Imports MoonSharp.Interpreter

Namespace Core.Scripting

Public Module ScriptAssets

Public Const MaximumScripts As Integer = 64
Public Const MaximumSourceBytes As Integer = 32768

Public Function Read(vfs As IVirtualFileSystem, path As String) As String
    Using stream = vfs.OpenRead(path), buffer = New MemoryStream()
        Dim blockSize = New Byte(4095) {}
        Do
            ' Each read asks for at most one byte past the cap. Once 32768 bytes are buffered, the
            ' request is for 1 byte, so an oversized file is caught while holding no more than
            ' 32769 bytes.
            Dim count = stream.Read(blockSize, 0, Math.Min(blockSize.Length, MaximumSourceBytes + 1 - CInt(buffer.Length)))
            If count = 0 Then Exit Do
            buffer.Write(blockSize, 0, count)
        Loop While buffer.Length <= MaximumSourceBytes
        If buffer.Length > MaximumSourceBytes Then Throw New InvalidDataException("Lua source exceeds 32 KiB.")
        ' The UTF-8 decoder throws on invalid bytes, and leading byte-order-mark characters are
        ' removed.
        Return New UTF8Encoding(False, True).GetString(buffer.ToArray()).TrimStart(ChrW(&HFEFF))
    End Using
End Function

Public Function CreateSandbox() As Script
    Dim script = New Script(CoreModules.Basic Or CoreModules.TableIterators Or CoreModules.Math)
    ' Only the basic, table-iterator and math modules are loaded, and print and collectgarbage are
    ' removed from the globals.
    script.Globals.Set("collectgarbage", DynValue.Nil)
    script.Globals.Set("print", DynValue.Nil)
    Return script
End Function

Public Function Validate(vfs As IVirtualFileSystem, path As String) As String
    Try
        Dim source = Read(vfs, path)
        CreateSandbox().LoadString(source, Nothing, path)
        Return source
    Catch ex As Exception
        Throw New InvalidDataException($"Script '{path}': {ex.Message}", ex)
    End Try
End Function

End Module

End Namespace
