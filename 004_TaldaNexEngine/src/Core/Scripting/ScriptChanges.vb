' Holds plain data for scripting. ScriptChanges gathers the effects a script run produces as lists
' plus optional message and UI-screen strings. ScriptSignal carries a named value from a sender
' entity to a target, ordered by a sequence number. ScriptEntityEdit holds a set of per-entity
' edits whose nullable fields and Nothing references let any subset be present.
Option Strict On

Imports System.Numerics

Imports TaldaNex.Engine.Core.Components

Namespace Core.Scripting

Public Class ScriptChanges
    Public ReadOnly Entities As New List(Of UInteger)()
    Public ReadOnly Health As New List(Of ScriptHealthChange)()
    Public ReadOnly Sounds As New List(Of (Cue As GameSoundCue, Source As UInteger))()
    Public Message As String
    Public UiScreen As String
    Public ReadOnly Impulses As New List(Of (Target As UInteger, Value As Vector3))()
    Public ReadOnly StoppedBodies As New List(Of UInteger)()
    Public ReadOnly WeaponSelections As New List(Of (Target As UInteger, Weapon As String))()

    ''' <summary>
    ''' Health, Impulses, StoppedBodies and WeaponSelections are not checked, so a run that filled
    ''' only those lists reports False.
    ''' </summary>
    Public ReadOnly Property HasEffects As Boolean
        Get
            Return Entities.Count > 0 OrElse Message IsNot Nothing OrElse UiScreen IsNot Nothing OrElse Sounds.Count > 0
        End Get
    End Property
End Class

Friend Class ScriptSignal
    Public Sequence As Long
    Public Target As UInteger
    Public Sender As UInteger
    Public Name As String
    Public Value As MoonSharp.Interpreter.DynValue
End Class

Friend Class ScriptEntityEdit
    Public Health As Single?
    Public Ammo As Integer?
    Public Keys As List(Of String)
    Public Visible As Boolean?
    Public Size As Single?
    Public Position As Vector3?
    Public Animation As AnimationStateComponent
    Public Impulse As Vector3?
    Public StopBody As Boolean
    Public Weapons As Dictionary(Of String, WeaponComponent)
    Public SelectedWeapon As String
End Class

End Namespace
