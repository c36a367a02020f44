Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Keeps one staging row per company id, inserting it the first time the id is seen and overwriting
''' it on later calls.
''' </summary>
Public Class SellsyCompanyStagingRepository
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Every field is written on both paths, including the JSON; a Nothing argument becomes NULL,
    ''' so an update clears a column whose value is now missing instead of keeping the old one.
    ''' </summary>
    Public Sub UpsertCompany(
    sellsyCompanyId As String,
    companyType As String,
    name As String,
    email As String,
    phoneNumber As String,
    mobileNumber As String,
    website As String,
    isArchived As Boolean?,
    createdAtUtc As DateTime?,
    rawJson As String
)
        Using conn As New SqlConnection(_connStr)
            conn.Open()

            ' The EXISTS check picks the branch: only the UPDATE path refreshes LastSeenAtUtc,
            ' while the INSERT path leaves that column to whatever the table gives new rows.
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

                ' sellsyCompanyId is not null-checked and is the lookup key for both branches.
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = sellsyCompanyId
                ' Each optional string becomes DBNull.Value when Nothing, because a SqlClient
                ' parameter whose Value is Nothing counts as not supplied and makes the command
                ' fail.
                cmd.Parameters.Add("@CompanyType", SqlDbType.NVarChar, 20).Value = If(companyType Is Nothing, CType(DBNull.Value, Object), companyType)
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 250).Value = If(name Is Nothing, CType(DBNull.Value, Object), name)
                cmd.Parameters.Add("@Email", SqlDbType.NVarChar, 320).Value = If(email Is Nothing, CType(DBNull.Value, Object), email)
                cmd.Parameters.Add("@PhoneNumber", SqlDbType.NVarChar, 50).Value = If(phoneNumber Is Nothing, CType(DBNull.Value, Object), phoneNumber)
                cmd.Parameters.Add("@MobileNumber", SqlDbType.NVarChar, 50).Value = If(mobileNumber Is Nothing, CType(DBNull.Value, Object), mobileNumber)
                cmd.Parameters.Add("@Website", SqlDbType.NVarChar, 500).Value = If(website Is Nothing, CType(DBNull.Value, Object), website)
                ' A present flag maps to bit 1 or 0 and a missing one to NULL, which keeps unknown
                ' apart from not archived.
                If isArchived.HasValue Then
                    cmd.Parameters.Add("@IsArchived", SqlDbType.Bit).Value = If(isArchived.Value, 1, 0)
                Else
                    cmd.Parameters.Add("@IsArchived", SqlDbType.Bit).Value = DBNull.Value
                End If

                ' No time zone conversion happens here, so the column holds UTC only if the caller
                ' passes a UTC value.
                If createdAtUtc.HasValue Then
                    cmd.Parameters.Add("@CreatedAt", SqlDbType.DateTime2).Value = createdAtUtc.Value
                Else
                    cmd.Parameters.Add("@CreatedAt", SqlDbType.DateTime2).Value = DBNull.Value
                End If

                ' No size is given for RawJson, so SqlClient sizes the parameter from the string
                ' it receives.
                cmd.Parameters.Add("@RawJson", SqlDbType.NVarChar).Value = If(rawJson Is Nothing, CType(DBNull.Value, Object), rawJson)
                cmd.ExecuteNonQuery()
            End Using

        End Using
    End Sub


End Class
