' Represents a product instance entity and the counters that limit how many environments it may
' have. Find locates an active instance by its InstanceID string, loads its extension columns and
' fills in its own and its parent's id and name, defaulting the limit to 3 and the count to 0.
' ReserveEnvironment and ReleaseEnvironment adjust the count and save at once, and
' CheckLimitReached turns a full instance into a ServiceException. Inquire compares
' LicensesUpdated with an environment's LicensesConfirmed, and LoadLicenses yields the current
' license records.
Imports Jade
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Server.Services
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Extensions.Objects

Friend NotInheritable Class InstanceData

#Region " Constants "

    Private Const ENTITY_TYPE As String = "product.instance"
    Private Const EXTENSION_ID As String = "product-instance"

#End Region
#Region " Fields "

    Private _EntityID As Integer
    Private _EntityName As String
    Private _ParentID As Integer
    Private _ParentName As String
    Private _InstanceID As String
    Private _LicensesUpdated As Date?
    Private _EnvironmentCount As Integer?
    Private _EnvironmentMax As Integer?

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

    Friend Property ParentID As Integer
        Get
            Return _ParentID
        End Get
        Set(value As Integer)
            _ParentID = value
        End Set
    End Property

    Friend Property ParentName As String
        Get
            Return _ParentName
        End Get
        Set(value As String)
            _ParentName = value
        End Set
    End Property

    <Column(EXTENSION_ID, "instance-id")>
    Friend Property InstanceID As String
        Get
            Return _InstanceID
        End Get
        Set(value As String)
            _InstanceID = value
        End Set
    End Property

    <Column(EXTENSION_ID, "licenses-updated")>
    Friend Property LicensesUpdated As Date?
        Get
            Return _LicensesUpdated
        End Get
        Set(value As Date?)
            _LicensesUpdated = value
        End Set
    End Property

    <Column(EXTENSION_ID, "environment-count")>
    Friend Property EnvironmentCount As Integer?
        Get
            Return _EnvironmentCount
        End Get
        Set(value As Integer?)
            _EnvironmentCount = value
        End Set
    End Property

    <Column(EXTENSION_ID, "environment-max")>
    Friend Property EnvironmentMax As Integer?
        Get
            Return _EnvironmentMax
        End Get
        Set(value As Integer?)
            _EnvironmentMax = value
        End Set
    End Property

    ''' <summary>
    ''' This is a lifted comparison: if either value is Nothing the result is Nothing and
    ''' GetValueOrDefault gives False, so an unset limit never blocks. For example, count 3 with max
    ''' 3 gives True, and count 2 with max 3 gives False.
    ''' </summary>
    Friend ReadOnly Property IsLimitReached() As Boolean
        Get
            Return (EnvironmentCount >= EnvironmentMax).GetValueOrDefault()
        End Get
    End Property

#End Region
#Region " Public Shared "

    Friend Sub CheckLimitReached()
        If IsLimitReached Then
            ' Code 6 keeps this failure apart from the codes 1 and 2 raised by
            ' ElixirServer.GetPlugin.
            Throw New ServiceException(6, "Environment limit reached.")
        End If
    End Sub

    Friend Shared Function Find(instanceID As String) As InstanceData
        ' The join on the parent entity drops instances without a parent. The parent's id and name
        ' are what ClientData.Load uses to find the client.
        Dim sql As String = <![CDATA[
SELECT TOP 1 ent.[EntityID], ent.[Name],
    parent.[EntityID] AS [ParentID], parent.[Name] AS [ParentName]
FROM [ext].[ProductInstance] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
JOIN [dbo].[Entity] AS parent ON parent.[EntityID] = ent.[ParentID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('product.instance')
AND ext.[InstanceID] = :instance
ORDER BY ent.[EntityID]
]]>.Value
        Dim query As NHibernate.ISQLQuery = CurrentSession.CreateSQLQuery(sql, False)
        query.SetString("instance", instanceID)
        Dim items() As Object = query.UniqueResult(Of Object())
        If items Is Nothing Then Return Nothing
        Dim id As Integer = items(0)
        Dim sess As New ObjectSession
        Dim oData As InstanceData = sess.Load(Of InstanceData)(id, 0)
        If oData IsNot Nothing Then
            oData.EntityID = id
            oData.EntityName = items(1)
            oData.ParentID = items(2)
            oData.ParentName = items(3)
            ' These defaults are applied in memory only and reach the database on the next Save.
            If Not oData.EnvironmentMax.HasValue Then oData.EnvironmentMax = 3
            If Not oData.EnvironmentCount.HasValue Then oData.EnvironmentCount = 0
        End If
        Return oData
    End Function

    ''' <summary>
    ''' Returns True when the environment should fetch licenses again: there is no environment, it
    ''' was never confirmed, or licenses were updated after the confirmation. For example, updated
    ''' 10:05 and confirmed 10:00 gives True. An unset LicensesUpdated counts as Date.MinValue and
    ''' so never beats a confirmation.
    ''' </summary>
    Friend Function Inquire(env As EnvironmentData) As Boolean
        If env Is Nothing Then Return True
        If Not env.LicensesConfirmed.HasValue Then Return True
        If (LicensesUpdated.GetValueOrDefault() > env.LicensesConfirmed.Value) Then Return True
        Return False
    End Function

    Friend Sub ReleaseEnvironment()
        ' The count is clamped at zero, so an extra release cannot drive it negative: 0 becomes -1
        ' and then 0 again.
        EnvironmentCount -= 1
        If EnvironmentCount < 0 Then EnvironmentCount = 0
        Save()
    End Sub

    Friend Sub ReserveEnvironment()
        EnvironmentCount += 1
        Save()
    End Sub

    Friend Sub Save()
        Save(Me.EntityID)
    End Sub

    ''' <summary>
    ''' Writes the extension columns onto the given entity id and flushes immediately.
    ''' </summary>
    Friend Sub Save(entID As Integer)
        Dim sess As New ObjectSession
        sess.Save(Me, entID, 0)
        sess.Flush()
    End Sub

    ''' <summary>
    ''' This is an iterator, so the query runs only when the result is first enumerated, and
    ''' CurrentSession must still be open then. Only active product.license children flagged Current
    ''' are listed, and ids for which LicenseData.Load returns Nothing are skipped.
    ''' </summary>
    Friend Iterator Function LoadLicenses() As IEnumerable(Of LicenseData)
        Dim sql As String = <![CDATA[
SELECT ent.[EntityID]
FROM [ext].[ProductLicense] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('product.license')
AND ent.[ParentID] = :instance
AND ext.[Current] = 1
ORDER BY ent.[EntityID]
]]>.Value
        Dim query As NHibernate.IQuery = CurrentSession.CreateSQLQuery(sql, False)
        query.SetInt32("instance", Me.EntityID)
        For Each nID As Integer In query.List(Of Integer)()
            Dim oData As LicenseData = LicenseData.Load(nID)
            If oData Is Nothing Then Continue For
            Yield oData
        Next
    End Function

#End Region

End Class
