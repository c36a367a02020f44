Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Each call opens and closes its own connection, so every invoice is a separate round trip, and
''' rows are matched only on SellsyInvoiceId.
''' </summary>
Public Class SellsyInvoiceStagingRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Every optional argument that is Nothing or has no value is sent as SQL NULL, so an update
    ''' replaces the stored column with NULL instead of keeping the old value; id is passed as
    ''' given, with no null conversion.
    ''' </summary>
    Public Sub UpsertInvoice(
        id As String,
        number As String,
        status As String,
        invoiceDate As DateTime?,
        dueDate As DateTime?,
        createdAtUtc As DateTime?,
        isDeposit As Boolean?,
        currency As String,
        totalInclTax As Decimal?,
        totalExclTax As Decimal?,
        companyId As String,
        companyName As String,
        companyRef As String,
        pdfLink As String,
        publicLink As String,
        rawJson As String
    )
        Using cn As New SqlConnection(_connStr)
            cn.Open()

            ' The batch updates the row if the id exists and inserts it if not. An update stamps
            ' both DetailsFetchedAtUtc and LastSeenAtUtc with server UTC time, while an insert
            ' sets only DetailsFetchedAtUtc and leaves LastSeenAtUtc out of its column list.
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
", cn)

                ' Each explicit size sets the parameter length, and SqlClient cuts longer strings
                ' to that length, so an id of 60 characters would be sent as its first 50.
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = id
                cmd.Parameters.Add("@Number", SqlDbType.NVarChar, 100).Value = If(number Is Nothing, DBNull.Value, CObj(number))
                cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 30).Value = If(status Is Nothing, DBNull.Value, CObj(status))

                ' Only the date part is kept, so a value at 15:30 on some day is stored as that
                ' day with no time.
                cmd.Parameters.Add("@InvoiceDate", SqlDbType.Date).Value = If(invoiceDate.HasValue, CObj(invoiceDate.Value.Date), DBNull.Value)
                cmd.Parameters.Add("@DueDate", SqlDbType.Date).Value = If(dueDate.HasValue, CObj(dueDate.Value.Date), DBNull.Value)
                ' Unlike the two dates above, this keeps its time part, and its Kind is not
                ' converted, so the caller must already pass UTC.
                cmd.Parameters.Add("@CreatedAtUtc", SqlDbType.DateTime2).Value = If(createdAtUtc.HasValue, CObj(createdAtUtc.Value), DBNull.Value)

                cmd.Parameters.Add("@IsDeposit", SqlDbType.Bit).Value = If(isDeposit.HasValue, CObj(isDeposit.Value), DBNull.Value)

                cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = If(currency Is Nothing, DBNull.Value, CObj(currency))
                ' Precision and scale are not set here, so SqlClient takes them from each value
                ' passed.
                cmd.Parameters.Add("@TotalInclTax", SqlDbType.Decimal).Value = If(totalInclTax.HasValue, CObj(totalInclTax.Value), DBNull.Value)
                cmd.Parameters.Add("@TotalExclTax", SqlDbType.Decimal).Value = If(totalExclTax.HasValue, CObj(totalExclTax.Value), DBNull.Value)

                cmd.Parameters.Add("@CompanyId", SqlDbType.NVarChar, 50).Value = If(companyId Is Nothing, DBNull.Value, CObj(companyId))
                cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 300).Value = If(companyName Is Nothing, DBNull.Value, CObj(companyName))
                cmd.Parameters.Add("@CompanyReference", SqlDbType.NVarChar, 100).Value = If(companyRef Is Nothing, DBNull.Value, CObj(companyRef))

                cmd.Parameters.Add("@PdfLink", SqlDbType.NVarChar, 1000).Value = If(pdfLink Is Nothing, DBNull.Value, CObj(pdfLink))
                cmd.Parameters.Add("@PublicLink", SqlDbType.NVarChar, 1000).Value = If(publicLink Is Nothing, DBNull.Value, CObj(publicLink))

                ' With no size given, the length comes from the string itself, so the whole JSON
                ' is sent.
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson Is Nothing, DBNull.Value, CObj(rawJson))

                ' The affected row count is not checked.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
