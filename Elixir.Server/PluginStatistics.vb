' Brings the stored plugin rows of an environment entity in line with a reported plugin list. The
' reported list becomes a name-to-version map and is compared with the rows read by SQL. Rows for
' plugins no longer reported are deleted, rows with a changed version are updated, and reported
' plugins with no row are added. Plugin names and versions are compared case-insensitively.
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Logging

Imports ProspectDirector.Core.Extensions.Objects
Imports Ex = ProspectDirector.Core

''' <summary>
''' Represents an Elixir Plugin.
''' </summary>
Friend NotInheritable Class PluginStatistics

#Region " CONSTANTS "

  ''' <summary>
  ''' The Entity Type reserved for use by Elixir Plugins.
  ''' </summary>
  Private Const EXTENSION_ID As String = "plugin-statistics"

#End Region

#Region " SHARED "

  ''' <summary>
  ''' Log4net Logger.
  ''' </summary>
  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of PluginStatistics)()

  Friend Shared Sub Update(entID As Integer, plugins As Ex.Elixir.ElixirPluginCollection)

    ' Null or empty input gives an empty map, and then every stored row is deleted below.
    Dim src = CreateMap(plugins)  'new stuff
    Dim session = New ObjectSession()
    ' The extension is loaded by its custom ID because the delete call needs it.
    Dim extension = ElementWithCustomId(Of Ex.Extensions.Extension, Integer).Load(EXTENSION_ID)     '<-- this is the main extension
    Dim stored = PluginStatistics.List(entID)        '<-- list of child extensions
    ' Holds the names of stored rows already handled, so the second loop adds only plugins that
    ' have no row.
    Dim dst = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)  '<-- don't add same record twice

    Dim value As String

    For Each d In stored

      value = Nothing
      ' Example: a stored "Reports" 1.0 against a reported "reports" 1.1 is found by the
      ' case-insensitive lookup, updated to 1.1, and not added again.
      If (Not src.TryGetValue(d.Name, value)) Then
        'delete old version if new version is not present
        If (Log.IsDebugEnabled) Then Log.DebugFormat("Deleting {0} {1} ...", d.Name, d.Version)
        Ex.Extensions.ExtensionDAO.Delete(extension, d.EntityID, d.RowID)

      ElseIf (Not String.Equals(d.Version, value, StringComparison.OrdinalIgnoreCase)) Then
        'update version if versions are not same
        If (Log.IsDebugEnabled) Then Log.DebugFormat("Updating {0} {1} to {2} ...", d.Name, d.Version, value)
        d.Version = value
        session.Save(d, d.EntityID, d.RowID)
        session.Flush()

      End If
      ' Names of deleted rows also go in, which changes nothing because those names are absent
      ' from the map.
      dst.Add(d.Name)

    Next

    For Each entry In src
      Dim name = entry.Key
      If (dst.Contains(name)) Then Continue For

      Dim version = entry.Value
      If (Log.IsDebugEnabled) Then Log.DebugFormat("Adding {0} {1} ...", name, version)
      Dim d = New PluginStatistics() With {
              .EntityID = entID,
              .Name = name,
              .Version = version
          }
      ' New rows are saved under the environment entity ID with row ID 0.
      session.Save(d, entID, 0)
      session.Flush()

    Next

  End Sub

  Private Shared Function CreateMap(plugins As Ex.Elixir.ElixirPluginCollection) As Dictionary(Of String, String)

    Dim dict = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' plugins?.Count is Nothing for a null collection, and If treats that comparison as false.
    If (plugins?.Count > 0) Then
      For Each plugin In plugins
        ' If a name repeats, the indexer overwrites the value, so the last version wins without an
        ' exception.
        dict(plugin.Name) = plugin.Version
      Next
    End If

    Return dict

  End Function

  Private Shared Function List(entID As Integer) As List(Of PluginStatistics)

    ' Rows come back only when the entity is active (Status 1) and of type 'environment', ordered
    ' by name; otherwise the list is empty and Update adds every reported plugin.
    Dim query = CurrentSession.CreateSQLQuery(<![CDATA[
SELECT ext.[RowID], ext.[Name], ext.[Version]
FROM [ext].[PluginStatistics] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('environment')
AND ent.[EntityID] = :ent
ORDER BY ext.[Name]
]]>.Value, False)
    query.SetInt32("ent", entID)

    Dim results = New List(Of PluginStatistics)()

    For Each row In query.List(Of Object())()

      ' RowID identifies the row for a later update or delete.
      Dim dto = New PluginStatistics() With {
          .EntityID = entID,
          .RowID = CInt(row(0)),
          .Name = CStr(row(1)),
          .Version = CStr(row(2))
      }
      results.Add(dto)
    Next

    Return results

  End Function

#End Region

#Region " PRIVATE "

  ''' <summary>
  ''' Unlike Name and Version, EntityID and RowID have no Column attribute; they hold the keys
  ''' passed to Save and Delete.
  ''' </summary>
  Private _EntityID As Integer
  Private _RowID As Integer
  Private _Name As String
  Private _Version As String

  Friend Property EntityID() As Integer
    Get
      Return _EntityID
    End Get
    Set(value As Integer)
      _EntityID = value
    End Set
  End Property

  Friend Property RowID() As Integer
    Get
      Return _RowID
    End Get
    Set(value As Integer)
      _RowID = value
    End Set
  End Property

  <Column(EXTENSION_ID, "name")>
  Friend Property Name() As String
    Get
      Return _Name
    End Get
    Set(value As String)
      _Name = value
    End Set
  End Property

  <Column(EXTENSION_ID, "version")>
  Friend Property Version() As String
    Get
      Return _Version
    End Get
    Set(value As String)
      _Version = value
    End Set
  End Property

#End Region

End Class
