' Gives out one shared lock object per entity ID, kept in a cache, so callers that synchronize on
' it for the same entity use the same object.
Imports Jade.Core.Internals

''' <summary>
''' Thread-safe lock cache keyed by Entity ID.
''' </summary>
Friend NotInheritable Class LockCache
  Inherits CacheManager

#Region " SINGLETON "

  Private Shared _Instance As LockCache = New LockCache()

  ''' <summary>
  ''' Singleton for the Lock Cache.
  ''' </summary>
  Friend Shared ReadOnly Property Instance() As LockCache
    Get
      Return _Instance
    End Get
  End Property

  Private Sub New()
    ' Cache entries are kept for 30 minutes (0 hours, 30 minutes, 0 seconds).
    MyBase.New(New TimeSpan(0, 30, 0))
  End Sub

  Friend Function GetLock(entID As Integer) As Object

    Dim key = GetKey(entID)
    ' A new Object is created only when the key has no cached entry.
    Return MyBase.GetObject(Of Object)(key, Function() New Object())

  End Function

  '-------------------------------------------------------------------------

  Private Function GetKey(entID As Integer) As String

    Return MyBase.GetKey(Of LockCache)(entID)

  End Function

#End Region

End Class
