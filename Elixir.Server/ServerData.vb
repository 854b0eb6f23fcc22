Imports NHibernate

Imports Jade.Data
Imports Jade.Data.Entities

Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions.Objects

''' <summary>
''' Represents an Elixir Server.
''' </summary>
Friend NotInheritable Class ServerData

#Region " CONSTANTS "

  ''' <summary>
  ''' The Entity Type reserved for use by Elixir Servers.
  ''' </summary>
  Private Const ENTITY_TYPE As String = "server"

  ''' <summary>
  ''' Elixir Server extension ID.
  ''' </summary>
  Private Const EXTENSION_ID As String = "server"

  ''' <summary>
  ''' Elixir Server Role column.
  ''' </summary>
  Private Const SERVER_ROLE As String = "role"

  Friend Const WEB_SERVER As String = "web.server"
  Friend Const FILE_SERVER As String = "file.server"
  Friend Const DATA_SERVER As String = "data.server"

#End Region

#Region " SHARED "

  ''' <summary>
  ''' Creates an Elixir Server based on the fqdn and role.
  ''' </summary>
  Friend Shared Function Create(client As ClientData, fqdn As String, role As String) As ServerData

    'ensure uppercase format (Elixir admin prefers uppercase)
    fqdn = fqdn.ToUpper()

    'split the host name from domain
    Dim host As String
    Dim domain As String
    Dim dot As Integer = fqdn.IndexOf("."c)
    ' Without a dot, the whole name becomes the host and there is no domain.
    ' "web01.corp.local" gives FQDN "WEB01.CORP.LOCAL", host "WEB01" and domain "CORP.LOCAL".
    ' "web01" gives host "WEB01". Only the first dot splits.
    If (dot < 0) Then
      host = fqdn
      domain = Nothing
    Else
      host = fqdn.Substring(0, dot)
      domain = fqdn.Substring(dot + 1)
    End If

    'create server
    Dim et = ElementWithCustomId(Of EntityType, Integer).Load(ENTITY_TYPE)
    Dim ent = et.CreateEntity(host)
    Dim client_ent = PersistableBase(Of EntityBase, Integer).Load(client.EntityID)
    client_ent.Components.Add(ent)
    ' Flushed so the new entity is written before ent.Id is read and the extension row is saved
    ' under it.
    CurrentSession.Flush()

    Dim server = New ServerData() With {
        .EntityID = ent.Id,
        .EntityName = ent.Name,
        .Domain = domain,
        .FQDN = fqdn,
        .Role = GetRoleID(role)
      }
    server.Save()

    Return server

  End Function

  ''' <summary>
  ''' Searches for an Elixir Server by the FQDN.
  ''' </summary>
  Friend Shared Function Find(fqdn As String) As ServerData

    ' The FQDN must match exactly, though the column collation decides whether case matters.
    ' Create stores FQDNs upper-cased. When several active servers match, the lowest EntityID
    ' wins.
    Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(<![CDATA[
SELECT TOP 1 ent.[EntityID], ent.[Name]
FROM [ext].[Server] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('server')
AND ext.[FQDN] = :fqdn
ORDER BY ent.[EntityID]
]]>.Value, False)
    q.SetString("fqdn", fqdn)

    Return Load(q)

  End Function

  '------------------------

  Friend Shared Function Load(serverID As Integer) As ServerData

    ' Only a server entity with Status = 1 is returned. An inactive or differently typed entity
    ' yields Nothing.
    Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(<![CDATA[
SELECT TOP 1 ent.[EntityID], ent.[Name]
FROM [ext].[Server] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('server')
AND ext.[EntityID] = :server
ORDER BY ent.[EntityID]
]]>.Value, False)
    q.SetInt32("server", serverID)

    Return Load(q)

  End Function

#End Region

#Region " PRIVATE "

  Private _EntityID As Integer
  Private _EntityName As String
  Private _Domain As String
  Private _FQDN As String
  Private _Role As Integer?

  Friend Property EntityID As Integer
    Get
      Return _EntityID
    End Get
    Set(value As Integer)
      _EntityID = value
    End Set
  End Property

  Friend Property EntityName As String
    Get
      Return _EntityName
    End Get
    Set(value As String)
      _EntityName = value
    End Set
  End Property

  <Column(EXTENSION_ID, "domain")>
  Friend Property Domain() As String
    Get
      Return _Domain
    End Get
    Set(value As String)
      _Domain = value
    End Set
  End Property

  <Column(EXTENSION_ID, "fqdn")>
  Friend Property FQDN() As String
    Get
      Return _FQDN
    End Get
    Set(value As String)
      _FQDN = value
    End Set
  End Property

  <Column(EXTENSION_ID, SERVER_ROLE)>
  Friend Property Role As Integer?
    Get
      Return _Role
    End Get
    Set(value As Integer?)
      _Role = value
    End Set
  End Property

  Friend Sub Save()
    Save(EntityID)
  End Sub

  Friend Sub Save(entID As Integer)

    Dim session = New ObjectSession()
    session.Save(Me, entID, 0)

    session.Flush()

  End Sub

  Friend Function GetRole() As String

    Return ElixirServer.GetListItemCustomID(Role)

  End Function

  '-------------------------------------------------------------------------

  Friend Shared Function GetRoleID(itemID As String) As Integer?

    Return ElixirServer.GetListItemID(ENTITY_TYPE, SERVER_ROLE, itemID)

  End Function

  '-------------------------------------------------------------------------

  Private Shared Function Load(q As IQuery) As ServerData

    'null result?
    Dim items = q.UniqueResult(Of Object())()
    ' No matching row gives Nothing.
    If (items Is Nothing) Then Return Nothing

    Dim id As Integer = CInt(items(0))
    Dim name As String = CStr(items(1))

    ' EntityID and EntityName carry no Column attribute, so they are filled from the query row
    ' rather than the extension load.
    Dim server = New ObjectSession().Load(Of ServerData)(id, 0)

    If (server IsNot Nothing) Then
      server.EntityID = id
      server.EntityName = name
    End If

    Return server

  End Function

#End Region

End Class
