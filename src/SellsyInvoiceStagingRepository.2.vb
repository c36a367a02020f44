Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Stores invoices in their staging table, one row per id. It works with ShouldFetchDetails, which
''' reads the same row to decide whether the details need fetching again.
''' </summary>
Public Class SellsyInvoiceStagingRepository
    Private ReadOnly _connStr As String
    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Upserts by id. An existing row is fully overwritten, with Nothing arguments clearing their
    ''' columns, and both DetailsFetchedAtUtc and LastSeenAtUtc are set to now. A new row gets
    ''' DetailsFetchedAtUtc only. Because that timestamp is always set, ShouldFetchDetails then
    ''' returns False unless isDeposit or rawJson was Nothing. For example, isDeposit False with
    ''' JSON present is skipped on later runs, while isDeposit Nothing is fetched again on every
    ''' run.
    ''' </summary>
    Public Sub UpsertInvoice(id As String, number As String, status As String,
                             invoiceDate As Date?, dueDate As Date?, createdAtUtc As DateTime?,
                             isDeposit As Boolean?, currency As String,
                             totalInclTax As Decimal?, totalExclTax As Decimal?,
                             companyId As String, companyName As String, companyRef As String,
                             pdfLink As String, publicLink As String, rawJson As String)

        Using conn As New SqlConnection(_connStr)
            conn.Open()
            Using cmd As New SqlCommand("
IF EXISTS (SELECT 1 FROM dbo.SellsyInvoice_Staging WHERE SellsyInvoiceId=@Id)
BEGIN
  UPDATE dbo.SellsyInvoice_Staging
  SET Number=@Number, Status=@Status, InvoiceDate=@InvoiceDate, DueDate=@DueDate, CreatedAtSellsyUtc=@CreatedAtUtc,
      IsDeposit=@IsDeposit, Currency=@Currency, TotalInclTax=@TotalInclTax, TotalExclTax=@TotalExclTax,
      CompanyId=@CompanyId, CompanyName=@CompanyName, CompanyReference=@CompanyReference,
      PdfLink=@PdfLink, PublicLink=@PublicLink,
      RawJson=@RawJson, DetailsFetchedAtUtc=SYSUTCDATETIME(), LastSeenAtUtc=SYSUTCDATETIME()
  WHERE SellsyInvoiceId=@Id;
END
ELSE
BEGIN
  INSERT INTO dbo.SellsyInvoice_Staging
  (SellsyInvoiceId, Number, Status, InvoiceDate, DueDate, CreatedAtSellsyUtc, IsDeposit, Currency, TotalInclTax, TotalExclTax,
   CompanyId, CompanyName, CompanyReference, PdfLink, PublicLink, RawJson, DetailsFetchedAtUtc)
  VALUES
  (@Id, @Number, @Status, @InvoiceDate, @DueDate, @CreatedAtUtc, @IsDeposit, @Currency, @TotalInclTax, @TotalExclTax,
   @CompanyId, @CompanyName, @CompanyReference, @PdfLink, @PublicLink, @RawJson, SYSUTCDATETIME());
END
", conn)
                ' The id has no DBNull fallback and must not be Nothing.
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = id
                cmd.Parameters.Add("@Number", SqlDbType.NVarChar, 100).Value = If(number, DBNull.Value)
                cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 30).Value = If(status, DBNull.Value)

                ' .Date trims any time of day before the Date parameter, for both the invoice date
                ' and the due date. The Object cast gives If a common type with DBNull.
                cmd.Parameters.Add("@InvoiceDate", SqlDbType.Date).Value = If(invoiceDate.HasValue, CType(invoiceDate.Value.Date, Object), DBNull.Value)
                cmd.Parameters.Add("@DueDate", SqlDbType.Date).Value = If(dueDate.HasValue, CType(dueDate.Value.Date, Object), DBNull.Value)
                ' The creation time is sent unchanged, so callers must supply UTC.
                cmd.Parameters.Add("@CreatedAtUtc", SqlDbType.DateTime2).Value = If(createdAtUtc.HasValue, CType(createdAtUtc.Value, Object), DBNull.Value)

                ' The Boolean is boxed to match DBNull. A NULL here is exactly what makes
                ' ShouldFetchDetails ask for the details again.
                cmd.Parameters.Add("@IsDeposit", SqlDbType.Bit).Value = If(isDeposit.HasValue, CType(isDeposit.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = If(currency, DBNull.Value)
                ' Missing totals become NULL rather than zero, so an unknown total is not mistaken
                ' for a zero one.
                cmd.Parameters.Add("@TotalInclTax", SqlDbType.Decimal).Value = If(totalInclTax.HasValue, CType(totalInclTax.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@TotalExclTax", SqlDbType.Decimal).Value = If(totalExclTax.HasValue, CType(totalExclTax.Value, Object), DBNull.Value)

                cmd.Parameters.Add("@CompanyId", SqlDbType.NVarChar, 50).Value = If(companyId, DBNull.Value)
                cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 300).Value = If(companyName, DBNull.Value)
                cmd.Parameters.Add("@CompanyReference", SqlDbType.NVarChar, 100).Value = If(companyRef, DBNull.Value)

                ' Both links are capped at 1000 characters by the parameter size.
                cmd.Parameters.Add("@PdfLink", SqlDbType.NVarChar, 1000).Value = If(pdfLink, DBNull.Value)
                cmd.Parameters.Add("@PublicLink", SqlDbType.NVarChar, 1000).Value = If(publicLink, DBNull.Value)

                ' The unsized parameter sends the whole JSON. A NULL here also keeps the invoice
                ' due for another detail fetch.
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson, DBNull.Value)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
