' Loads the email address of an active client contact entity. Load first checks with SQL that the
' id belongs to an entity with status 1, of type client.contact, that has a ClientContact row. It
' then reads the extension columns through ObjectSession and attaches the entity's id and name.
Imports Jade
Imports Jade.Data
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Extensions.Objects

Friend NotInheritable Class ContactData

#Region " Constants "

    Friend Const ENTITY_TYPE As String = "client.contact"
    Private Const EXTENSION_ID As String = "client-contact"

#End Region
#Region " Fields "

    Private _EntityID As Integer
    Private _EntityName As String
    Private _EmailAddress As String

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

    <Column(EXTENSION_ID, "email-address")>
    Friend Property EmailAddress As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

#End Region
#Region " Public Shared "

    Friend Shared Function Load(contactID As Integer) As ContactData
        ' TOP 1 with ORDER BY makes the query return at most one row, which UniqueResult needs. A
        ' missing, inactive or differently typed entity yields no row.
        Dim sql As String = <![CDATA[
SELECT TOP 1 ent.[EntityID], ent.[Name]
FROM [ext].[ClientContact] AS ext
JOIN [dbo].[Entity] AS ent ON ent.[EntityID] = ext.[EntityID]
JOIN [dbo].[Entity_Type] AS et ON et.[EntityTypeID] = ent.[EntityTypeID]
WHERE ent.[Status] = 1
AND et.[CustomID] IN ('client.contact')
AND ext.[EntityID] = :contact
ORDER BY ent.[EntityID]
]]>.Value
        Dim query As NHibernate.ISQLQuery = CurrentSession.CreateSQLQuery(sql, False)
        query.SetInt32("contact", contactID)
        Dim items() As Object = query.UniqueResult(Of Object())
        ' No matching row gives Nothing, so LicenseData.GetContact returns Nothing for a license
        ' whose contact is not an active client.contact entity.
        If items Is Nothing Then Return Nothing
        Dim id As Integer = items(0)
        Dim name As String = items(1)
        Dim sess As New ObjectSession
        Dim oData As ContactData = sess.Load(Of ContactData)(id, 0)
        ' EntityID and EntityName carry no Column attribute, so they are set from the query row.
        If oData IsNot Nothing Then
            oData.EntityID = id
            oData.EntityName = name
        End If
        Return oData
    End Function

#End Region

End Class
