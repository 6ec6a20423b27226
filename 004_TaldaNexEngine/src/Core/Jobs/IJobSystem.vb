' Declares a job scheduling contract with a plain and a state-carrying overload, plus Flush.
Namespace Core.Jobs
    Public Interface IJobSystem
        Sub Schedule(action As Action)
        Sub Schedule(Of T)(action As Action(Of T), state As T)
        Sub Flush()
    End Interface
End Namespace
