' Serializable record holding a control action, the time to run it, and a flag for whether it is
' done.
Imports HomeSeerAPI

<Serializable()> Friend Class DelayedExecute_Obj
    Public CC As CAPI.CAPIControl
    Public RunAt As Date
    Public Done As Boolean = False
End Class
