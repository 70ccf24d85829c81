' Reads and updates contact rows in an external SQL Server database through the Vw12ContactDetails
' view. Each method opens its own connection with OpenDbConnection inside a Using block and runs
' one parameterized command, so no state is shared between calls. A contact is found either by its
' numeric Key or by its UID, and the three update methods each target a row by Key.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.Configuration


Public Class databutler_external_sydavia

    ''' <summary>
    ''' Returns an already opened connection. The caller owns it and must dispose it, as the Using
    ''' blocks below do. If the "external_sydavia_db" connection string entry is missing, this
    ''' throws NullReferenceException.
    ''' </summary>
    Public Shared Function OpenDbConnection() As SqlConnection
        Dim sqlConnection As SqlConnection = New SqlConnection(WebConfigurationManager.ConnectionStrings("external_sydavia_db").ConnectionString)
        sqlConnection.Open()
        Return sqlConnection
    End Function

    ''' <summary>
    ''' Returns a DataTable with the selected columns, empty when no row has that Key. The table is
    ''' filled completely before the Using block ends, so it stays usable after the connection is
    ''' disposed.
    ''' </summary>
    Public Shared Function get_external_sydavia_contact_by_id(ByVal contact_id As Long) As DataTable
        Using SqlConnection = OpenDbConnection()
            Dim cmd As SqlCommand = New SqlCommand

            ' write first parameter with default direction input (can simply write value.
            cmd.Parameters.AddWithValue("@contact_id", SqlDbType.BigInt).Value = contact_id
            cmd.CommandText = "SELECT [Key],UID,Title,FirstName,Surname,OptIn,OptInDate,email FROM Vw12ContactDetails WHERE [Key] = @contact_id"
            cmd.CommandType = CommandType.Text
            cmd.Connection = SqlConnection

            ' The reader is not closed by name; disposing the connection at End Using closes it
            ' along with the reader.
            Dim dataReader As SqlDataReader = cmd.ExecuteReader
            Dim dtResults As DataTable = New DataTable

            dtResults.Load(dataReader)
            Return dtResults
        End Using
    End Function

    Public Shared Function get_external_sydavia_contact_by_UID(ByVal target_UID As String) As DataTable
        Using SqlConnection = OpenDbConnection()
            Dim cmd As SqlCommand = New SqlCommand

            ' write first parameter with default direction input (can simply write value.
            cmd.Parameters.AddWithValue("@target_UID", SqlDbType.UniqueIdentifier).Value = target_UID
            cmd.CommandText = "SELECT [Key],UID,Title,FirstName,Surname,OptIn,OptInDate,email FROM Vw12ContactDetails WHERE Vw12ContactDetails.UID = @target_UID"
            cmd.CommandType = CommandType.Text
            cmd.Connection = SqlConnection

            Dim dataReader As SqlDataReader = cmd.ExecuteReader
            Dim dtResults As DataTable = New DataTable

            dtResults.Load(dataReader)

            ' Close here is followed by Dispose at End Using, which accepts an already closed
            ' connection.
            SqlConnection.Close()
            Return dtResults
        End Using
    End Function
    ''' <summary>
    ''' Writes OptIn and OptInDate for the contact's Key and nulls its UID in the same statement, so
    ''' a UID lookup no longer finds the contact afterwards.
    ''' </summary>
    Public Shared Sub external_sydavia_contact_update_OptIn(ByVal this_external_sydavia_contact As external_sydavia_contact)
        Using SqlConnection As SqlConnection = OpenDbConnection()
            Dim cmd As SqlCommand = New SqlCommand

            With cmd
                .Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = this_external_sydavia_contact.recordKey
                ' CByte throws OverflowException when OptIn converts to a number outside 0 to 255.
                .Parameters.AddWithValue("@OptIn", SqlDbType.TinyInt).Value = CByte(this_external_sydavia_contact.OptIn)
                ' A value IsDate rejects, such as an empty string, is stored as NULL rather than
                ' failing the update.
                If IsDate(this_external_sydavia_contact.OptInDate) Then
                    .Parameters.AddWithValue("@OptInDate", SqlDbType.DateTime).Value = this_external_sydavia_contact.OptInDate
                Else
                    .Parameters.AddWithValue("@OptInDate", SqlDbType.DateTime).Value = DBNull.Value
                End If

                .CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=@OptIn, Vw12ContactDetails.OptInDate=@OptInDate, Vw12ContactDetails.UID=Null WHERE Vw12ContactDetails.[Key]=@recordKey"
                .CommandType = CommandType.Text
                .Connection = SqlConnection
            End With

            cmd.ExecuteNonQuery()
            SqlConnection.Close()
        End Using
    End Sub

    Public Shared Sub external_sydavia_contact_reset_OptIn(ByVal this_external_sydavia_contact As external_sydavia_contact)
        Using SqlConnection As SqlConnection = OpenDbConnection()
            Dim cmd As SqlCommand = New SqlCommand

            With cmd
                .Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = this_external_sydavia_contact.recordKey
                .Parameters.AddWithValue("@OptIn", SqlDbType.TinyInt).Value = CByte(this_external_sydavia_contact.OptIn)
                ' OptInDate is cleared here whatever the object holds, and UID is left unchanged,
                ' unlike external_sydavia_contact_update_OptIn.
                .Parameters.AddWithValue("@OptInDate", SqlDbType.DateTime).Value = DBNull.Value

                .CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=@OptIn, Vw12ContactDetails.OptInDate=@OptInDate WHERE Vw12ContactDetails.[Key]=@recordKey"
                .CommandType = CommandType.Text
                .Connection = SqlConnection
            End With

            cmd.ExecuteNonQuery()
            SqlConnection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Sets a new UID so get_external_sydavia_contact_by_UID can find the contact until
    ''' external_sydavia_contact_update_OptIn clears it.
    ''' </summary>
    Public Shared Sub external_sydavia_contact_update_UID(ByVal this_external_sydavia_contact As external_sydavia_contact)
        Using SqlConnection As SqlConnection = OpenDbConnection()
            Dim cmd As SqlCommand = New SqlCommand

            With cmd
                .Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = this_external_sydavia_contact.recordKey
                .Parameters.AddWithValue("@new_UID", SqlDbType.UniqueIdentifier).Value = this_external_sydavia_contact.UID

                .CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.UID=@new_UID WHERE Vw12ContactDetails.[Key]=@recordKey"
                .CommandType = CommandType.Text
                .Connection = SqlConnection
            End With

            cmd.ExecuteNonQuery()
            SqlConnection.Close()
        End Using
    End Sub


End Class
