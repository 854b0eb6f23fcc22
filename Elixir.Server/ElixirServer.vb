''' <summary>
''' Shared helpers for the server's services. GetPlugin returns the registered ElixirPlugin, or
''' throws ServiceException with code 1 when it is not registered and code 2 when it is disabled, so
''' callers can stop a request before touching data. GetListItemCustomID turns a selection list item
''' id into its CustomId in lower case. It returns Nothing for an unset id, a missing item or a
''' blank CustomId. GetListItemID goes the other way with a parameterized SQL lookup by entity type,
''' column and item CustomId; when several items match, the one with the lowest id is returned.
''' </summary>
Friend Module ElixirServer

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

    Friend Function GetListItemCustomID(itemID As Integer?) As String
        If Not itemID.HasValue Then Return Nothing

        Dim oItem As ProspectDirector.Core.Extensions.SelectionListItem = Jade.Data.Entities.PersistableBase(Of ProspectDirector.Core.Extensions.SelectionListItem, Integer).Load(itemID.Value)
        If oItem Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(oItem.CustomId) Then Return Nothing
        Return oItem.CustomId.ToLower()
    End Function

    ''' <summary>
    ''' Returns the id of the selection list item with this CustomId in the list of the entity
    ''' type's column, or Nothing when there is none; the inverse of GetListItemCustomID.
    ''' </summary>
    Friend Function GetListItemID(entityType As String, column As String, customID As String) As Integer?
        Dim sql As String = <![CDATA[
SELECT TOP 1 item.[SelectionListItemID]
FROM [dbo].[SelectionListItem] AS item
JOIN [dbo].[SelectionList] AS list ON list.[SelectionListID] = item.[SelectionListID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = list.[EntityTypeID]
WHERE et.[CustomID] = :type
AND list.[ColumnID] = :column
AND item.[CustomID] = :item
ORDER BY item.[SelectionListItemID]
]]>.Value
        Dim query As NHibernate.ISQLQuery = Jade.Data.CurrentSession.CreateSQLQuery(sql, False)
        query.SetString("type", entityType)
        query.SetString("column", column)
        query.SetString("item", customID)
        Dim value As Object = query.UniqueResult()
        If value Is Nothing Then Return Nothing
        Return CInt(value)
    End Function

End Module
