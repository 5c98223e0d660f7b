' Base class for this module's result types; it points their resource lookups at this module's own
' embedded resources.
Imports cyrevan.script.common

Public MustInherit Class AbstractGoResultType
    Inherits AbstractResultType

    Public Overrides ReadOnly Property GetResourceManager As Global.System.Resources.ResourceManager
        Get
            Return My.Resources.ResourceManager
        End Get
    End Property
End Class
