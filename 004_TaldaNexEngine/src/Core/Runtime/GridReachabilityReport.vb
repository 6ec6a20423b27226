' Holds the results of a reachability check, meaning the problems found per entity plus collected
' keys, assumptions and counts.
Imports System.Collections.Generic

Namespace Core.Runtime
Public Class ReachabilityIssue
    Public Property EntityId As UInteger
    Public Property Name As String
    Public Property Message As String
    Public Overrides Function ToString() As String
        Return $"{Name} ({EntityId}): {Message}"
    End Function
End Class

Public Class ReachabilityReport
    ''' <summary>
    ''' Keys, Assumptions and the counters are filled by callers; only Issues decides IsValid.
    ''' </summary>
    Public ReadOnly Property Issues As New List(Of ReachabilityIssue)
    Public ReadOnly Property Keys As New List(Of String)
    Public ReadOnly Property Assumptions As New List(Of String)
    Public Property ReachablePoints As Integer
    Public Property CheckedItems As Integer
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Issues.Count = 0
        End Get
    End Property
End Class
End Namespace
