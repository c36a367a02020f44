Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Keeps one staging row per company id and refreshes it every time the same company is passed in
''' again.
''' </summary>
Public Class SellsyCompanyStagingRepository
    Private ReadOnly _connStr As String
    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Upserts by id in a single batch. If a row exists, every column is overwritten and
    ''' LastSeenAtUtc is stamped; a Nothing argument clears its column to NULL. Otherwise a new row
    ''' is inserted without setting LastSeenAtUtc. Unlike invoices and credit notes, no
    ''' details-fetched time is recorded.
    ''' </summary>
    Public Sub UpsertCompany(sellsyCompanyId As String,
                             companyType As String,
                             name As String,
                             email As String,
                             phoneNumber As String,
                             mobileNumber As String,
                             website As String,
                             isArchived As Boolean?,
                             createdAtUtc As DateTime?,
                             rawJson As String)

        Using conn As New SqlConnection(_connStr)
            conn.Open()
            Using cmd As New SqlCommand("
IF EXISTS (SELECT 1 FROM dbo.SellsyCompany_Staging WHERE SellsyCompanyId = @Id)
BEGIN
    UPDATE dbo.SellsyCompany_Staging
    SET CompanyType = @CompanyType,
        Name = @Name,
        Email = @Email,
        PhoneNumber = @PhoneNumber,
        MobileNumber = @MobileNumber,
        Website = @Website,
        IsArchived = @IsArchived,
        CreatedAtSellsyUtc = @CreatedAt,
        RawJson = @RawJson,
        LastSeenAtUtc = SYSUTCDATETIME()
    WHERE SellsyCompanyId = @Id;
END
ELSE
BEGIN
    INSERT INTO dbo.SellsyCompany_Staging
    (SellsyCompanyId, CompanyType, Name, Email, PhoneNumber, MobileNumber, Website, IsArchived, CreatedAtSellsyUtc, RawJson)
    VALUES
    (@Id, @CompanyType, @Name, @Email, @PhoneNumber, @MobileNumber, @Website, @IsArchived, @CreatedAt, @RawJson);
END
", conn)

                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = sellsyCompanyId
                ' A parameter whose value is Nothing counts as not supplied and makes the command
                ' fail, so each optional string falls back to DBNull.
                cmd.Parameters.Add("@CompanyType", SqlDbType.NVarChar, 20).Value = If(companyType, DBNull.Value)
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 250).Value = If(name, DBNull.Value)
                cmd.Parameters.Add("@Email", SqlDbType.NVarChar, 320).Value = If(email, DBNull.Value)
                cmd.Parameters.Add("@PhoneNumber", SqlDbType.NVarChar, 50).Value = If(phoneNumber, DBNull.Value)
                cmd.Parameters.Add("@MobileNumber", SqlDbType.NVarChar, 50).Value = If(mobileNumber, DBNull.Value)
                cmd.Parameters.Add("@Website", SqlDbType.NVarChar, 500).Value = If(website, DBNull.Value)

                ' The nullable flag is sent as 1, 0 or NULL, so an unknown archive state is stored
                ' as NULL rather than as false.
                If isArchived.HasValue Then
                    cmd.Parameters.Add("@IsArchived", SqlDbType.Bit).Value = If(isArchived.Value, 1, 0)
                Else
                    cmd.Parameters.Add("@IsArchived", SqlDbType.Bit).Value = DBNull.Value
                End If

                ' The value is stored as given, with no time-zone conversion here, so callers must
                ' already pass UTC.
                If createdAtUtc.HasValue Then
                    cmd.Parameters.Add("@CreatedAt", SqlDbType.DateTime2).Value = createdAtUtc.Value
                Else
                    cmd.Parameters.Add("@CreatedAt", SqlDbType.DateTime2).Value = DBNull.Value
                End If

                ' No size is given, so the parameter length follows the string and the whole JSON
                ' text is sent, whatever its length.
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson, DBNull.Value)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
