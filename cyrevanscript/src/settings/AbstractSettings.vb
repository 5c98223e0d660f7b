Namespace cyrevan.settings
    ''' <summary>Settings that a part keeps in a file of its own.</summary>
    Public Interface ISettings
        Function Load() As ISettings
        Sub Save()
    End Interface

    Public MustInherit Class AbstractSettings
        Implements ISettings

        ''' <summary>The user's application data folder, under which each part keeps its settings.</summary>
        Public Shared ReadOnly ApplicationDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        Public MustOverride Function Load() As ISettings Implements ISettings.Load
        Public MustOverride Sub Save() Implements ISettings.Save
    End Class
End Namespace
