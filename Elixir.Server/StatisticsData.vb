' Records the statistics an environment reports. Update renames the environment entity after the
' reported application name. It then copies each reported figure onto the stored statistics object
' for that entity and saves it. Finally it hands the login and plugin lists to LoginStatistics and
' PluginStatistics, keyed by the same entity ID. Values map onto the "statistics" extension
' through Column attributes. Load and Save both use row ID 0, so they read and write the same row
' for a given entity.
Imports Jade.Data.Entities

Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions.Objects
Imports Ex = ProspectDirector.Core

''' <summary>
''' Represents statistics reported by an Elixir Server.
''' </summary>
Friend NotInheritable Class StatisticsData

#Region " CONSTANTS "

  ''' <summary>
  ''' Statistics extension ID.
  ''' </summary>
  Private Const EXTENSION_ID As String = "statistics"

#End Region

#Region " SHARED "

  Friend Shared Sub Update(env As EnvironmentData, src As Ex.Elixir.ElixirStatistics)

    'update the Environment name and use the stats app name
    Dim entity = PersistableBase(Of EntityBase, Integer).Load(env.EntityID)
    ' The entity takes the reported application name, so the same text ends up as the entity name
    ' and in ApplicationName.
    entity.Name = src.ApplicationName

    ' The existing row is overwritten field by field, so each stored value reflects the latest
    ' report, including Nothing where the report gives none.
    Dim st = Load(env.EntityID)
    st.PlatformVersion = src.PlatformVersion
    st.ApplicationName = src.ApplicationName
    st.ApplicationPath = src.ApplicationPath
    st.ApplicationURL = src.ApplicationURL
    st.RepositoryPath = src.RepositoryPath
    st.WorkDirectory = src.WorkDirectory
    st.ServerHostCPU = src.ServerHostCPU
    ' For a fractional numeric source, CLng rounds halves to even, e.g. 2.5 becomes 2.
    st.ServerHostMemory = CLng(src.ServerHostMemory)
    st.ServerHostVersion = src.ServerHostVersion
    st.SQLServerVersion = src.SQLServerVersion
    ' Both counts are nullable and are copied as they are, so a missing count stays missing
    ' instead of becoming zero.
    st.FullUserCount = src.FullUserCount
    st.ReadOnlyUserCount = src.ReadOnlyUserCount
    ' Statistics are saved before the login and plugin updates, so they stay written if either of
    ' those throws.
    st.Save(env.EntityID)

    ' Logins and plugins are stored under the environment entity ID, not under a separate
    ' statistics ID.
    LoginStatistics.Update(env.EntityID, src.Logins)
    PluginStatistics.Update(env.EntityID, src.Plugins)

  End Sub

  '------------------------

  Friend Shared Function Load(entID As Integer) As StatisticsData

    ' Row ID 0 matches the row that Save writes.
    Return New ObjectSession().Load(Of StatisticsData)(entID, 0)

  End Function

#End Region

#Region " PRIVATE "

  Private _PlatformVersion As String
  Private _ApplicationName As String
  Private _ApplicationURL As String
  Private _ApplicationPath As String
  Private _RepositoryPath As String
  Private _WorkDirectory As String

  Private _ServerHostCPU As String
  Private _ServerHostMemory As Long
  Private _ServerHostVersion As String
  Private _SQLServerVersion As String

  ''' <summary>
  ''' Nullable, so an unreported count can be stored as no value rather than 0.
  ''' </summary>
  Private _FullUserCount As Integer?
  Private _ReadOnlyUserCount As Integer?

  <Column(EXTENSION_ID, "platform-version")>
  Friend Property PlatformVersion As String
    Get
      Return _PlatformVersion
    End Get
    Set(value As String)
      _PlatformVersion = value
    End Set
  End Property

  <Column(EXTENSION_ID, "application-name")>
  Friend Property ApplicationName As String
    Get
      Return _ApplicationName
    End Get
    Set(value As String)
      _ApplicationName = value
    End Set
  End Property

  <Column(EXTENSION_ID, "application-url")>
  Friend Property ApplicationURL As String
    Get
      Return _ApplicationURL
    End Get
    Set(value As String)
      _ApplicationURL = value
    End Set
  End Property

  <Column(EXTENSION_ID, "application-path")>
  Friend Property ApplicationPath As String
    Get
      Return _ApplicationPath
    End Get
    Set(value As String)
      _ApplicationPath = value
    End Set
  End Property

  <Column(EXTENSION_ID, "repository-path")>
  Friend Property RepositoryPath As String
    Get
      Return _RepositoryPath
    End Get
    Set(value As String)
      _RepositoryPath = value
    End Set
  End Property

  <Column(EXTENSION_ID, "work-directory")>
  Friend Property WorkDirectory As String
    Get
      Return _WorkDirectory
    End Get
    Set(value As String)
      _WorkDirectory = value
    End Set
  End Property

  <Column(EXTENSION_ID, "server-host-cpu")>
  Friend Property ServerHostCPU As String
    Get
      Return _ServerHostCPU
    End Get
    Set(value As String)
      _ServerHostCPU = value
    End Set
  End Property

  ''' <summary>
  ''' Stored as Long, filled by the CLng conversion in Update.
  ''' </summary>
  <Column(EXTENSION_ID, "server-host-memory")>
  Friend Property ServerHostMemory As Long
    Get
      Return _ServerHostMemory
    End Get
    Set(value As Long)
      _ServerHostMemory = value
    End Set
  End Property

  <Column(EXTENSION_ID, "server-host-version")>
  Friend Property ServerHostVersion As String
    Get
      Return _ServerHostVersion
    End Get
    Set(value As String)
      _ServerHostVersion = value
    End Set
  End Property

  <Column(EXTENSION_ID, "sql-server-version")>
  Friend Property SQLServerVersion As String
    Get
      Return _SQLServerVersion
    End Get
    Set(value As String)
      _SQLServerVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Together with the read-only count below, this records the full users reported by the
  ''' environment.
  ''' </summary>
  <Column(EXTENSION_ID, "full-user-count")>
  Friend Property FullUserCount As Integer?
    Get
      Return _FullUserCount
    End Get
    Set(value As Integer?)
      _FullUserCount = value
    End Set
  End Property

  <Column(EXTENSION_ID, "readonly-user-count")>
  Friend Property ReadOnlyUserCount As Integer?
    Get
      Return _ReadOnlyUserCount
    End Get
    Set(value As Integer?)
      _ReadOnlyUserCount = value
    End Set
  End Property

  ''' <summary>
  ''' Writes this object to row 0 of the given entity and flushes at once, so the data is in the
  ''' database before Update goes on.
  ''' </summary>
  Friend Sub Save(entID As Integer)
    Dim session = New ObjectSession()
    session.Save(Me, entID, 0)

    session.Flush()
  End Sub

#End Region

End Class
