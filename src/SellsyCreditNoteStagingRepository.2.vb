Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Stores credit notes in their staging table, one row per id, together with the full JSON and the
''' time the details were last stored.
''' </summary>
Public Class SellsyCreditNoteStagingRepository
    Private ReadOnly _connStr As String
    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Follows the invoice upsert without the due date and deposit flag. An existing row is fully
    ''' overwritten, with Nothing arguments clearing their columns, and both DetailsFetchedAtUtc and
    ''' LastSeenAtUtc are set to now. A new row gets DetailsFetchedAtUtc only.
    ''' </summary>
    Public Sub UpsertCreditNote(id As String, number As String, status As String,
                                docDate As Date?, createdAtUtc As DateTime?, currency As String,
                                totalInclTax As Decimal?, totalExclTax As Decimal?,
                                companyId As String, companyName As String, companyRef As String,
                                pdfLink As String, publicLink As String, rawJson As String)

        Using conn As New SqlConnection(_connStr)
            conn.Open()
            Using cmd As New SqlCommand("
IF EXISTS (SELECT 1 FROM dbo.SellsyCreditNote_Staging WHERE SellsyCreditNoteId=@Id)
BEGIN
  UPDATE dbo.SellsyCreditNote_Staging
  SET Number=@Number, Status=@Status, CreditNoteDate=@DocDate, CreatedAtSellsyUtc=@CreatedAtUtc,
      Currency=@Currency, TotalInclTax=@TotalInclTax, TotalExclTax=@TotalExclTax,
      CompanyId=@CompanyId, CompanyName=@CompanyName, CompanyReference=@CompanyReference,
      PdfLink=@PdfLink, PublicLink=@PublicLink,
      RawJson=@RawJson, DetailsFetchedAtUtc=SYSUTCDATETIME(), LastSeenAtUtc=SYSUTCDATETIME()
  WHERE SellsyCreditNoteId=@Id;
END
ELSE
BEGIN
  INSERT INTO dbo.SellsyCreditNote_Staging
  (SellsyCreditNoteId, Number, Status, CreditNoteDate, CreatedAtSellsyUtc, Currency, TotalInclTax, TotalExclTax,
   CompanyId, CompanyName, CompanyReference, PdfLink, PublicLink, RawJson, DetailsFetchedAtUtc)
  VALUES
  (@Id, @Number, @Status, @DocDate, @CreatedAtUtc, @Currency, @TotalInclTax, @TotalExclTax,
   @CompanyId, @CompanyName, @CompanyReference, @PdfLink, @PublicLink, @RawJson, SYSUTCDATETIME());
END
", conn)
                ' The id is the only argument sent without a DBNull fallback, so it must not be
                ' Nothing. Every other string becomes NULL when missing.
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = id
                cmd.Parameters.Add("@Number", SqlDbType.NVarChar, 100).Value = If(number, DBNull.Value)
                cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 30).Value = If(status, DBNull.Value)

                ' .Date drops any time part, so a value carrying 15:30 is stored as that day
                ' alone. The cast to Object gives both branches of If a common type with DBNull.
                cmd.Parameters.Add("@DocDate", SqlDbType.Date).Value = If(docDate.HasValue, CType(docDate.Value.Date, Object), DBNull.Value)
                ' The creation time is sent unchanged, with no conversion to UTC.
                cmd.Parameters.Add("@CreatedAtUtc", SqlDbType.DateTime2).Value = If(createdAtUtc.HasValue, CType(createdAtUtc.Value, Object), DBNull.Value)

                cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = If(currency, DBNull.Value)
                ' Missing totals are stored as NULL, not zero, so a zero total stays distinct from
                ' an unknown one.
                cmd.Parameters.Add("@TotalInclTax", SqlDbType.Decimal).Value = If(totalInclTax.HasValue, CType(totalInclTax.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@TotalExclTax", SqlDbType.Decimal).Value = If(totalExclTax.HasValue, CType(totalExclTax.Value, Object), DBNull.Value)

                cmd.Parameters.Add("@CompanyId", SqlDbType.NVarChar, 50).Value = If(companyId, DBNull.Value)
                cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 300).Value = If(companyName, DBNull.Value)
                cmd.Parameters.Add("@CompanyReference", SqlDbType.NVarChar, 100).Value = If(companyRef, DBNull.Value)

                ' Links are capped at 1000 characters by the parameter size.
                cmd.Parameters.Add("@PdfLink", SqlDbType.NVarChar, 1000).Value = If(pdfLink, DBNull.Value)
                cmd.Parameters.Add("@PublicLink", SqlDbType.NVarChar, 1000).Value = If(publicLink, DBNull.Value)

                ' The unsized parameter carries the full JSON text.
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson, DBNull.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
