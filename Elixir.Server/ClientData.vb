' Wraps the client extension record of the entity that owns a product instance. Load reads the
' extension columns declared by the Column attributes for the instance's parent entity. It then
' fills in the entity's id and name and a lock object from LockCache, none of which are stored
' columns.
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Extensions.Objects

Friend NotInheritable Class ClientData

#Region " Constants "

    Private Const EXTENSION_ID As String = "client"

#End Region
#Region " Fields "

    Private _EntityID As Integer
    Private _EntityName As String
    Private _Lock As Object
    Private _ClientID As String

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

    Friend Property Lock As Object
        Get
            Return _Lock
        End Get
        Set(value As Object)
            _Lock = value
        End Set
    End Property

    <Column(EXTENSION_ID, "client-id")>
    Friend Property ClientID As String
        Get
            Return _ClientID
        End Get
        Set(value As String)
            _ClientID = value
        End Set
    End Property

#End Region
#Region " Public Shared "

    ''' <summary>
    ''' Returns Nothing when the parent entity has no client record. Otherwise EntityID, EntityName
    ''' and Lock are set here from the instance rather than loaded, so a ClientData obtained any
    ''' other way leaves them empty.
    ''' </summary>
    Friend Shared Function Load(instance As InstanceData) As ClientData
        Dim sess As New ObjectSession
        Dim client As ClientData = sess.Load(Of ClientData)(instance.ParentID, 0)
        If client IsNot Nothing Then
            client.EntityID = instance.ParentID
            client.EntityName = instance.ParentName
            client.Lock = LockCache.Instance.GetLock(client.EntityID)
        End If
        Return client
    End Function

#End Region

End Class
