Imports Microsoft.Data.SqlClient

''' <summary>
''' Keeps one staging row per credit note id, inserting on first sight and overwriting every field
''' on later calls.
''' </summary>
Public Class SellsyCreditNoteStagingRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Every call, whether it inserts or updates, stamps DetailsFetchedAtUtc with the server's
    ''' current UTC time, which marks the stored details as just fetched.
    ''' </summary>
    Public Sub UpsertCreditNote(
    id As String,
    number As String,
    status As String,
    docDate As DateTime?,
    createdAtUtc As DateTime?,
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
        Using conn As New SqlConnection(_connStr)
            conn.Open()

            ' Both branches set DetailsFetchedAtUtc, but only the update also refreshes
            ' LastSeenAtUtc; on update, a Nothing argument overwrites the stored value with NULL.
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
                ' id is the key used by both branches and is passed without a null check.
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = id
                cmd.Parameters.Add("@Number", SqlDbType.NVarChar, 100).Value = If(number Is Nothing, CType(DBNull.Value, Object), number)
                cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 30).Value = If(status Is Nothing, CType(DBNull.Value, Object), status)
                ' Only the calendar part of docDate is kept: DateTime.Date drops the time, so a
                ' value at 18:45 is sent as midnight of that same day and stored as a date.
                cmd.Parameters.Add("@DocDate", SqlDbType.Date).Value = If(docDate.HasValue, docDate.Value.Date, CType(DBNull.Value, Object))
                ' Unlike docDate, createdAtUtc keeps its time of day and is written as given, with
                ' no time zone conversion.
                cmd.Parameters.Add("@CreatedAtUtc", SqlDbType.DateTime2).Value = If(createdAtUtc.HasValue, createdAtUtc.Value, CType(DBNull.Value, Object))
                cmd.Parameters.Add("@Currency", SqlDbType.NVarChar, 10).Value = If(currency Is Nothing, CType(DBNull.Value, Object), currency)
                ' Missing totals are stored as NULL rather than zero, so an unknown amount stays
                ' distinct from a credit note worth 0.
                cmd.Parameters.Add("@TotalInclTax", SqlDbType.Decimal).Value = If(totalInclTax.HasValue, totalInclTax.Value, CType(DBNull.Value, Object))
                cmd.Parameters.Add("@TotalExclTax", SqlDbType.Decimal).Value = If(totalExclTax.HasValue, totalExclTax.Value, CType(DBNull.Value, Object))
                cmd.Parameters.Add("@CompanyId", SqlDbType.NVarChar, 50).Value = If(companyId Is Nothing, CType(DBNull.Value, Object), companyId)
                cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar, 300).Value = If(companyName Is Nothing, CType(DBNull.Value, Object), companyName)
                cmd.Parameters.Add("@CompanyReference", SqlDbType.NVarChar, 100).Value = If(companyRef Is Nothing, CType(DBNull.Value, Object), companyRef)
                cmd.Parameters.Add("@PdfLink", SqlDbType.NVarChar, 1000).Value = If(pdfLink Is Nothing, CType(DBNull.Value, Object), pdfLink)
                cmd.Parameters.Add("@PublicLink", SqlDbType.NVarChar, 1000).Value = If(publicLink Is Nothing, CType(DBNull.Value, Object), publicLink)
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson Is Nothing, CType(DBNull.Value, Object), rawJson)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


End Class
