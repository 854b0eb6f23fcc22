Imports ProspectDirector.Core.Plugins

Friend NotInheritable Class ElixirPlugin
    Inherits PluginBase

    Friend Sub New()
        MyBase.New("elixir", "Elixir", "License Server Plugin")
        ' Platform version range this plugin declares it supports.
        MinPlatform = New Version("6.2.0.78")
        MaxPlatform = New Version("6.2.1.0")
    End Sub

    ''' <summary>
    ''' The plugin is enabled before its data setup runs. InitPluginData runs inside a core
    ''' session and transaction that are disposed even if it throws.
    ''' </summary>
    Protected Overrides Sub InitPlugin()
        IsEnabled = True
        Using New Jade.Data.CoreSession
            Using New Jade.Data.CoreTransaction
                InitPluginData()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sets up the plug-in's data with its embedded schema script, which leaves what is already
    ''' there as it is: entity types, extensions and their tables, and selection lists.
    ''' </summary>
    Private Sub InitPluginData()
        Dim script As String = Jade.Core.Internals.ResourceLoader.GetContent(GetType(ElixirPlugin), "schema.sql")
        Jade.Data.CurrentSession.CreateSQLQuery(script, False).ExecuteUpdate()
    End Sub

End Class
