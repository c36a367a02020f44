Imports System.Data
Imports System.Data.SqlClient

Public Class SellsyInvoiceStagingQueries

    Private ReadOnly _connStr As String
    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Returns False only when a row exists with DetailsFetchedAtUtc, IsDeposit and RawJson all
    ''' filled. A missing row, or a NULL in any of the three, returns True, so partly stored
    ''' invoices are fetched again.
    ''' </summary>
    Public Function ShouldFetchDetails(invoiceId As String) As Boolean
        Using conn As New SqlConnection(_connStr)
            conn.Open()

            Using cmd As New SqlCommand("
SELECT CASE WHEN EXISTS(
  SELECT 1 FROM dbo.SellsyInvoice_Staging
  WHERE SellsyInvoiceId = @Id
    AND DetailsFetchedAtUtc IS NOT NULL
    AND IsDeposit IS NOT NULL
    AND RawJson IS NOT NULL
) THEN 0 ELSE 1 END;", conn)

                cmd.Parameters.Add("@Id", SqlDbType.NVarChar, 50).Value = invoiceId
                ' The CASE always yields exactly one row holding 0 or 1, so ExecuteScalar never
                ' returns NULL here.
                Dim result = CInt(cmd.ExecuteScalar())
                Return (result = 1)

            End Using
        End Using
    End Function

End Class
