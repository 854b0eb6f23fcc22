-- Sample host data, standing in for what an administrator enters in the host: a client with its
-- client id, a contact, a product instance under the client, and the instance's current licence
-- terms for platform and impex. Load it with stubs/load-sample once the site has started.
WITH x (EntityID, EntityType, ParentID, Name) AS (VALUES
  (101, 'client', NULL, 'Acme Ltd'), (102, 'client.contact', 101, 'Jane Doe'),
  (103, 'product.instance', 101, 'Acme Production'),
  (104, 'product.license', 103, 'Acme Platform'), (105, 'product.license', 103, 'Acme Import/Export'))
INSERT INTO dbo.Entity (EntityID, EntityTypeID, ParentID, Name, Status)
SELECT x.EntityID, et.EntityTypeID, x.ParentID, x.Name, 1 FROM x JOIN dbo.Entity_Type AS et ON et.CustomID = x.EntityType;

INSERT INTO ext.Client (EntityID, RowID, ClientID) VALUES (101, 1, 'ACME-001');
INSERT INTO ext.ClientContact (EntityID, RowID, EmailAddress) VALUES (102, 1, 'jane.doe@acme.example');
INSERT INTO ext.ProductInstance (EntityID, RowID, InstanceID, LicensesUpdated, EnvironmentCount, EnvironmentMax)
VALUES (103, 1, 'acme-prod-1', '2026-12-01 09:00:00', 0, 3);

WITH x (EntityID, Product, Issued, Expiration, Contact, JobsModule, Full, ReadOnly, Templates, Translations) AS (VALUES
  (104, 'platform', '2026-12-01 00:00:00', '2027-11-30 00:00:00', 102, 1, '25', '10', NULL, NULL),
  (105, 'impex', NULL, NULL, NULL, NULL, NULL, NULL, '5', '3'))
INSERT INTO ext.ProductLicense (EntityID, RowID, IssuedDate, ExpirationDate, Contact, LicenseType, JobsModule,
  LicenseCountFull, LicenseCountRead, NoOfTemplates, NoOfTranslations, [Current])
SELECT x.EntityID, 1, x.Issued, x.Expiration, x.Contact, item.SelectionListItemID, x.JobsModule, x.Full, x.ReadOnly,
  x.Templates, x.Translations, 1
FROM x JOIN dbo.SelectionListItem AS item ON item.CustomID = x.Product
JOIN dbo.SelectionList AS list ON list.SelectionListID = item.SelectionListID AND list.ColumnID = 'license-type';
