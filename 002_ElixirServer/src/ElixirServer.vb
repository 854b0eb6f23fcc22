Friend Module ElixirServer

    ''' <summary>
    ''' Throws code 1 when no ElixirPlugin is registered and code 2 when one is registered but
    ''' disabled, so a successful call never returns Nothing.
    ''' </summary>
    Friend Function GetPlugin() As ElixirPlugin
        Dim plugin As ElixirPlugin = Jade.Core.Plugins.PluginRegistry.GetPlugin(Of ElixirPlugin)()
        If plugin Is Nothing Then
            Throw New Jade.Server.Services.ServiceException(1, "Elixir plugin not found.")
        End If
        If Not plugin.IsEnabled Then
            Throw New Jade.Server.Services.ServiceException(2, "Elixir plugin not enabled.")
        End If
        Return plugin
    End Function

    ''' <summary>
    ''' Returns the lower-cased CustomId of a selection list item, or Nothing when the id is
    ''' absent, the item isn't found or its CustomId is blank.
    ''' </summary>
    Friend Function GetListItemCustomID(itemID As Integer?) As String
        If Not itemID.HasValue Then Return Nothing

        Dim oItem As ProspectDirector.Core.Extensions.SelectionListItem = Jade.Data.Entities.PersistableBase(Of ProspectDirector.Core.Extensions.SelectionListItem, Integer).Load(itemID.Value)
        If oItem Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(oItem.CustomId) Then Return Nothing
        Return oItem.CustomId.ToLower()
    End Function

End Module
