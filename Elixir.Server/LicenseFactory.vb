' Builds a signed license XML for one client instance and environment. The product named in the
' terms selects an XML template resource. The template is filled with properties from the client,
' contact, instance, web server, database and product-specific terms, and the result is parsed and
' signed. The signed text is then read back as a license to get the product ID and name. Returns
' Nothing when the terms have no product or the environment has no web server; expansion and
' validation errors are logged and rethrown.
Imports System.IO

Imports Jade.Core.Extensions
Imports Jade.Core.Internals
Imports Jade.Core.Security
Imports Jade.Logging

Imports Ex = ProspectDirector.Core

''' <summary>
''' Generates Elixir-managed licenses bound to a product and environment.
''' </summary>
Friend NotInheritable Class LicenseFactory

  ''' <summary>
  ''' Log4net Logger.
  ''' </summary>
  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of LicenseFactory)()

#Region " SHARED "

  ''' <summary>
  ''' Produces an Elixir License to authorize the server using the given Client and License Terms.
  ''' </summary>
  Friend Shared Function Create(client As ClientData, instance As InstanceData, env As EnvironmentData, terms As LicenseData) As Ex.Elixir.ElixirLicense

    Dim product = terms.GetProduct()
    If (product Is Nothing) Then Return Nothing

    'try to load a template specific to the license product
    Dim xmlTemplateName = Path.ChangeExtension(product, ".xml")
    ' The resource name is the product with an .xml extension, e.g. product "platform" gives
    ' "platform.xml", looked up next to the LicenseFactory type.
    Dim xmlTemplateContent = ResourceLoader.GetContent(GetType(LicenseFactory), xmlTemplateName)

    Dim pe = New PropertyExpander()

    ' Missing dates fall back: with no Issued and no Expiration the license runs 14 days from now,
    ' and a given Issued with no Expiration runs 14 days from that Issued.
    Dim issued = If(terms.Issued, Date.Now)
    Dim expiration = If(terms.Expiration, issued.AddDays(14))

    'implied properties
    pe.Define("issued", issued.ToString("yyyy-MM-dd"))
    ' Only the date part reaches the template, in yyyy-MM-dd form.
    pe.Define("expiration", expiration.ToString("yyyy-MM-dd"))
    pe.Define("client-id", client.ClientID)
    pe.Define("client-name", client.EntityName)

    Dim contact = terms.GetContact()
    ' The contact may be Nothing, and a missing name or email becomes "n/a" rather than an empty
    ' value.
    pe.Define("client-contact", If(contact?.EntityName, "n/a"))
    pe.Define("client-email", If(contact?.EmailAddress, "n/a"))
    pe.Define("instance-id", instance.InstanceID)

    Dim webServer = env.GetWebServer()
    ' The host name is required, so with no web server the method returns before any template
    ' expansion.
    If (webServer Is Nothing) Then Return Nothing

    pe.Define("host-name", webServer.FQDN)

    pe.Define("database-name", env.DatabaseName)

    ' Only "platform" and "impex" add product-specific properties; any other product gets only the
    ' common ones above.
    Select Case product

      Case "platform"
        ' An unset JobsModule becomes its type's default value before ToString.
        pe.Define("jobs-module", terms.JobsModule.GetValueOrDefault().ToString())
        pe.Define("max-users", terms.MaxUsers)
        pe.Define("max-users-read-only", terms.MaxReadOnlyUsers)

      Case "impex"
        pe.Define("max-templates", terms.MaxTemplates)
        pe.Define("max-translations", terms.MaxTranslations)

    End Select

    Try
      xmlTemplateContent = pe.Expand(xmlTemplateContent)
    Catch exc As PropertyExpander.Exception
      ' The failing Name and Path from the expander are logged before the error itself, and Throw
      ' keeps the original stack.
      Log.ErrorFormat("Name = [{0}]", exc.Name)
      Log.ErrorFormat("Path = [{0}]", exc.Path)
      Log.[Error]("Failed to create license.", exc)
      Throw
    Catch exc As Exception
      Log.[Error]("Failed to create license.", exc)
      Throw
    End Try

    ' The expanded text is parsed into an XmlDocument so it can be signed in place.
    Dim d = XDocument.Parse(xmlTemplateContent).ToXmlDocument()

    'sign license
    XmlSignature.Sign(d)

    ' The text is serialized after signing, so the returned XML includes the signature.
    xmlTemplateContent = d.Format(False)

    'validate license (ensure license fits domain schema)
    Try
      ' The signed text is parsed as a license, and the product ID and name are taken from that
      ' parse, not from the terms.
      Dim dto = Jade.Core.Licensing.License.Create(xmlTemplateContent)
      Return New Ex.Elixir.ElixirLicense With {
        .ProductID = dto.Product.ID,
        .ProductName = dto.Product.Name,
        .LicenseXML = xmlTemplateContent
      }
    Catch exc As Exception
      ' A license that fails to parse is logged and rethrown, so no ElixirLicense is returned for
      ' it.
      Log.[Error]("Failed to validate license.", exc)
      Throw
    End Try

  End Function

#End Region

End Class
