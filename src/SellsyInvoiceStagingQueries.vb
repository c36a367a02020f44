Imports Microsoft.Data.SqlClient
Imports System.Data

''' <summary>
''' Decides from its staging row whether an invoice still needs its details downloaded.
''' </summary>
Public Class SellsyInvoiceStagingQueries
    Private ReadOnly _connStr As String

    Public Sub New(connStr As String)
        _connStr = connStr
    End Sub

    ''' <summary>
    ''' Returns False only when a row has DetailsFetchedAtUtc, IsDeposit and RawJson all non-null; a
    ''' missing row or any NULL among them gives True, so a row with IsDeposit NULL is fetched
    ''' again.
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
                Return CInt(cmd.ExecuteScalar()) = 1
            End Using
        End Using
    End Function
End Class
