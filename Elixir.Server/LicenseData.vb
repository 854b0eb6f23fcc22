' Holds one product license's extension columns: issue and expiry dates, a contact, a license
' type, a module flag and count limits. Load reads them through ObjectSession for an entity id, as
' InstanceData.LoadLicenses does for each current license. Unlike the other data classes, it keeps
' no entity id or name. GetContact and GetProduct resolve the stored references into a ContactData
' record and a lower-case selection list CustomId.
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Extensions.Objects

Friend NotInheritable Class LicenseData

#Region " Constants "

    Friend Const ENTITY_TYPE As String = "product.instance"
    Private Const EXTENSION_ID As String = "license"

#End Region
#Region " Fields "

    ''' <summary>
    ''' Every column is nullable or a string, so an unset value on the stored license comes back as
    ''' Nothing.
    ''' </summary>
    Private _Issued As Date?
    Private _Expiration As Date?
    Private _ContactID As Integer?
    Private _Product As Integer?
    Private _JobsModule As Boolean?
    Private _MaxUsers As String
    Private _MaxReadOnlyUsers As String
    Private _MaxTemplates As String
    Private _MaxTranslations As String

#End Region
#Region " Properties "

    <Column(EXTENSION_ID, "issued-date")>
    Friend Property Issued As Date?
        Get
            Return _Issued
        End Get
        Set(value As Date?)
            _Issued = value
        End Set
    End Property

    <Column(EXTENSION_ID, "expiration-date")>
    Friend Property Expiration As Date?
        Get
            Return _Expiration
        End Get
        Set(value As Date?)
            _Expiration = value
        End Set
    End Property

    <Column(EXTENSION_ID, "contact")>
    Friend Property ContactID As Integer?
        Get
            Return _ContactID
        End Get
        Set(value As Integer?)
            _ContactID = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the id of a selection list item, not its text; GetProduct turns it into the item's
    ''' CustomId.
    ''' </summary>
    <Column(EXTENSION_ID, "license-type")>
    Friend Property Product As Integer?
        Get
            Return _Product
        End Get
        Set(value As Integer?)
            _Product = value
        End Set
    End Property

    <Column(EXTENSION_ID, "jobs-module")>
    Friend Property JobsModule As Boolean?
        Get
            Return _JobsModule
        End Get
        Set(value As Boolean?)
            _JobsModule = value
        End Set
    End Property

    ''' <summary>
    ''' Count limits are kept as strings exactly as stored; nothing here parses them.
    ''' </summary>
    <Column(EXTENSION_ID, "license.count.full")>
    Friend Property MaxUsers As String
        Get
            Return _MaxUsers
        End Get
        Set(value As String)
            _MaxUsers = value
        End Set
    End Property

    <Column(EXTENSION_ID, "license.count.read")>
    Friend Property MaxReadOnlyUsers As String
        Get
            Return _MaxReadOnlyUsers
        End Get
        Set(value As String)
            _MaxReadOnlyUsers = value
        End Set
    End Property

    <Column(EXTENSION_ID, "no-of-templates")>
    Friend Property MaxTemplates As String
        Get
            Return _MaxTemplates
        End Get
        Set(value As String)
            _MaxTemplates = value
        End Set
    End Property

    <Column(EXTENSION_ID, "no-of-translations")>
    Friend Property MaxTranslations As String
        Get
            Return _MaxTranslations
        End Get
        Set(value As String)
            _MaxTranslations = value
        End Set
    End Property

#End Region
#Region " Public Shared "

    Friend Function GetContact() As ContactData
        ' Nothing when no contact is set, or when ContactData.Load finds no active client.contact
        ' entity for the id.
        If Not ContactID.HasValue Then Return Nothing
        Return ContactData.Load(ContactID.Value)
    End Function

    Friend Function GetProduct() As String
        ' Resolves the id the same way as ElixirServer.GetListItemCustomID: Nothing for an unset
        ' id, a missing item or a blank CustomId, otherwise the CustomId in lower case.
        If Not Product.HasValue Then Return Nothing
        Dim licenseType As ProspectDirector.Core.Extensions.SelectionListItem = Jade.Data.Entities.PersistableBase(Of ProspectDirector.Core.Extensions.SelectionListItem, Integer).Load(Product.Value)
        If licenseType Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(licenseType.CustomId) Then Return Nothing
        Return licenseType.CustomId.ToLower()
    End Function

    Friend Shared Function Load(entID As Integer) As LicenseData
        ' May return Nothing, which LoadLicenses skips.
        Dim sess As New ObjectSession
        Return sess.Load(Of LicenseData)(entID, 0)
    End Function

#End Region

End Class
