' Stand-in for the maker's UCClient library, which can't be had here (see README): the callback
' types through which Tapi32 reports to its host (a TAPI application, or TAPI's service).

Public NotInheritable Class Interfaces
    Public Delegate Sub LineEvent_Delegate64(htLine As UInteger, htCall As UInteger, dwMsg As UInteger, dwParam1 As UIntPtr, dwParam2 As UIntPtr, dwParam3 As UIntPtr)
    Public Delegate Sub MasterLineEvent_Delegate64(hDevice As UInteger, dwMsg As UInteger, dwCallbackInstance As UInteger, dwParam1 As UIntPtr, dwParam2 As UIntPtr, dwParam3 As UIntPtr)
    Public Delegate Sub AsyncCompletion_Delegate(dwRequestID As Integer, lResult As Integer)
End Class
