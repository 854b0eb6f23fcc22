' Tracks one deployment of a product instance: a child entity of the instance that records the
' database name, the web and database server entities, when licenses were last confirmed and
' whether it is released. Find looks up an existing environment by instance, database name and
' both server host names. Create makes a new one, finding or creating ServerData entities for the
' hosts. Release and Reserve only flip the Released flag and persist it; they do not change the
' instance's EnvironmentCount, which InstanceData adjusts on its own.
Imports Jade
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Extensions.Objects
Imports ProspectDirector.Core.Elixir

Friend NotInheritable Class EnvironmentData

#Region " Constants "

    Private Const ENTITY_TYPE As String = "environment"
    Private Const EXTENSION_ID As String = "environment"

#End Region
#Region " Fields "

    Private _EntityID As Integer
    Private _EntityName As String
    Private _DatabaseName As String
    Private _DatabaseServerID As Integer?
    Private _WebServerID As Integer?
    Private _LicensesConfirmed As Date?
    Private _Released As Boolean

#End Region
#Region " Properties "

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

    <Column(EXTENSION_ID, "database-name")>
    Friend Property DatabaseName As String
        Get
            Return _DatabaseName
        End Get
        Set(value As String)
            _DatabaseName = value
        End Set
    End Property

    <Column(EXTENSION_ID, "database-server")>
    Friend Property DatabaseServerID As Integer?
        Get
            Return _DatabaseServerID
        End Get
        Set(value As Integer?)
            _DatabaseServerID = value
        End Set
    End Property

    <Column(EXTENSION_ID, "web-server")>
    Friend Property WebServerID As Integer?
        Get
            Return _WebServerID
        End Get
        Set(value As Integer?)
            _WebServerID = value
        End Set
    End Property

    <Column(EXTENSION_ID, "licenses-confirmed")>
    Friend Property LicensesConfirmed As Date?
        Get
            Return _LicensesConfirmed
        End Get
        Set(value As Date?)
            _LicensesConfirmed = value
        End Set
    End Property

    <Column(EXTENSION_ID, "released")>
    Friend Property Released As Boolean
        Get
            Return _Released
        End Get
        Set(value As Boolean)
            _Released = value
        End Set
    End Property

#End Region
#Region " Public Shared "

    Friend Shared Function Create(client As ClientData, instance As InstanceData, edata As ElixirData) As EnvironmentData
        ' Creates an entity of type environment named after the application and adds it as a
        ' component of the instance entity.
        Dim oEnv As EntityBase = ElementWithCustomId(Of EntityType, Integer).Load(ENTITY_TYPE).CreateEntity(edata.ApplicationName)
        PersistableBase(Of EntityBase, Integer).
            Load(instance.EntityID).
            Components.Add(oEnv)
        ' The flush writes the new entity before its Id and Name are copied into the extension
        ' record below.
        CurrentSession.Flush()
        Dim oData As New EnvironmentData With {
            .EntityID = oEnv.Id,
            .EntityName = oEnv.Name,
            .DatabaseName = edata.DatabaseName
        }
        ' Server ids are resolved by host name; a host not yet known becomes a new server entity
        ' with the given role.
        oData.WebServerID = GetServerID(client, edata.ServerHost, ServerData.WEB_SERVER)
        ' When the web and database hosts are the same, ignoring case, the database server reuses
        ' the web server's id, so one server entity fills both roles. For example, hosts sql01 and
        ' SQL01 give a single server created with the WEB_SERVER role.
        If String.Equals(edata.ServerHost, edata.DatabaseHost, StringComparison.OrdinalIgnoreCase) Then
            oData.DatabaseServerID = oData.WebServerID
        Else
            oData.DatabaseServerID = GetServerID(client, edata.DatabaseHost, ServerData.DATA_SERVER)
        End If
        ' Extension columns are written only here, after both server ids are set.
        oData.Save()
        Return oData
    End Function

    Friend Shared Function Find(instance As InstanceData, edata As ElixirData) As EnvironmentData
        ' The inner joins mean an environment whose database or web server is unset or has no
        ' Server record is never found. TOP 1 keeps the result to one row for UniqueResult,
        ' choosing the lowest entity id.
        Dim sql As String = <![CDATA[
SELECT TOP 1 ent.[EntityID], ent.[Name]
FROM [ext].[Environment] AS env
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = env.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
JOIN [dbo].[Entity] AS dbe ON dbe.[EntityID] = env.[DatabaseServer]
JOIN [dbo].[Entity] AS wse ON wse.[EntityID] = env.[WebServer]
JOIN [ext].[Server] AS dbx ON dbx.[EntityID] = dbe.[EntityID]
JOIN [ext].[Server] AS wsx ON wsx.[EntityID] = wse.[EntityID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('environment')
AND ent.[ParentID] = :instance
AND env.[DatabaseName] = :dbname
AND dbx.[FQDN] = :dbserver
AND wsx.[FQDN] = :webserver
ORDER BY ent.[EntityID]
]]>.Value
        Dim query As NHibernate.ISQLQuery = CurrentSession.CreateSQLQuery(sql, False)
        query.SetInt32("instance", instance.EntityID)
        query.SetString("dbname", edata.DatabaseName)
        query.SetString("dbserver", edata.DatabaseHost)
        query.SetString("webserver", edata.ServerHost)
        Dim items() As Object = query.UniqueResult(Of Object())
        If items Is Nothing Then Return Nothing
        Dim id As Integer = items(0)
        Dim name As String = items(1)
        Dim sess As New ObjectSession
        Dim oData As EnvironmentData = sess.Load(Of EnvironmentData)(id, 0)
        If oData IsNot Nothing Then
            oData.EntityID = id
            oData.EntityName = name
        End If
        Return oData
    End Function

    Private Shared Function GetServerID(client As ClientData, fqdn As String, role As String) As Integer?
        Dim oServer As ServerData = ServerData.Find(fqdn)
        If oServer Is Nothing Then
            oServer = ServerData.Create(client, fqdn, role)
        End If
        ' Nothing when ServerData.Create returns Nothing, which leaves that server column empty.
        Return oServer?.EntityID
    End Function

    Friend Function GetWebServer() As ServerData
        ' Nothing when no web server is recorded.
        If Not WebServerID.HasValue Then Return Nothing
        Return ServerData.Load(WebServerID.Value)
    End Function

    Friend Sub Release()
        Me.Released = True
        Save()
    End Sub

    Friend Sub Reserve()
        Me.Released = False
        Save()
    End Sub

    Friend Sub Save()
        Save(Me.EntityID)
    End Sub

    ''' <summary>
    ''' Writes the extension columns onto the given entity id and flushes at once, so the change is
    ''' sent to the database before the method returns.
    ''' </summary>
    Friend Sub Save(entID As Integer)
        Dim sess As New ObjectSession
        sess.Save(Me, entID, 0)
        sess.Flush()
    End Sub

#End Region

End Class
