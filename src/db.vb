Imports System
Imports System.Data.SqlClient
Imports System.IO


Public Class DB

    ''' <summary>
    ''' Holds the "Dokumente" table filled by Get_Dokumente or gaga; UpdateData writes into its
    ''' first table afterwards, so it must be filled before any update.
    ''' </summary>
    Public dsDaten As New DataSet
    Public dsdaten1 As New DataSet
    Public dsdatendocm As New DataSet
    Public dadaten As SqlDataAdapter
    Public dadatendocm As SqlDataAdapter

    Dim sql As String

    Public Function UpdateData(Dokumentid As String, Feldwert As String, insertupdate As Integer, dokumentinfonr As Integer) As Boolean


        Dim comm As New SqlCommand
        Dim conn As New SqlConnection
        Dim adapter As New SqlDataAdapter("", conn)

        comm.CommandText = "sp_plugin_dokwert_korrektur"

        comm.Parameters.Add("@fnkt", SqlDbType.Int, 4)
        comm.Parameters.Add("@param1", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param2", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param3", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param4", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param5", SqlDbType.VarChar, 255)
        Dim p1 As New SqlParameter("@keyvalue", SqlDbType.Int, 4)
        Dim p2 As New SqlParameter("@ReturnCode", SqlDbType.Int, 4)
        p1.Direction = System.Data.ParameterDirection.Output
        p2.Direction = System.Data.ParameterDirection.Output
        comm.Parameters.Add(p1)
        comm.Parameters.Add(p2)


        ' Parameters are set by position: index 0 is @fnkt, 1 to 5 are @param1 to @param5
        ' (integers are sent as VarChar), 6 is @keyvalue and 7 is @ReturnCode, so adding a
        ' parameter out of order shifts every value.
        comm.Parameters(0).Value = 2
        comm.Parameters(1).Value = Dokumentid
        comm.Parameters(2).Value = Feldwert
        comm.Parameters(3).Value = insertupdate
        comm.Parameters(4).Value = dokumentinfonr
        comm.Parameters(5).Value = Mitarbeiternr
        comm.Parameters(6).Value = 0
        comm.Parameters(7).Value = 0

        comm.CommandType = CommandType.StoredProcedure
        comm.Connection = conn

        Dim returnvalue As Integer = 0
        Dim ret_dokumentinfonr As Integer = 0


        Try
            conn.ConnectionString = sConnectionstring
            conn.Open()
            comm.ExecuteNonQuery()
            returnvalue = comm.Parameters("@ReturnCode").Value
            ret_dokumentinfonr = comm.Parameters("@Keyvalue").Value

            If returnvalue <> 0 Then
                MsgBox("Update für '" & Dokumentid & "' wurde nicht durchgeführt, da mehr als ein Datensätz geändert worden wäre.", MsgBoxStyle.Exclamation)
                Return False
            Else
                ' If the first table holds two rows with Dokumentid "A1" and @keyvalue comes back
                ' as 57, both rows get dokumentinfonr 57. The DataSet is only changed in memory
                ' and is not written back here.
                For Each row As DataRow In dsDaten.Tables(0).Rows
                    If row("Dokumentid") = Dokumentid Then
                        row("dokumentinfonr") = ret_dokumentinfonr
                    End If
                Next


                Return True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            ' Finally runs after each Return above, so the connection is closed on both success
            ' and failure.
            conn.Close()
            adapter.Dispose()
            comm.Dispose()
        End Try

    End Function

    Public Function Get_Dokumente(partnernr As String, dokumentid As String, datum As String, cbstate As Integer) As Boolean

        ' Removing the tables, not just their rows, lets Fill rebuild "Dokumente" with whatever
        ' columns the procedure returns.
        dsDaten.Tables.Clear()

        Dim comm As New SqlCommand
        Dim conn As New SqlConnection
        Dim adapter As New SqlDataAdapter("", conn)

        comm.CommandText = "sp_plugin_dokwert_korrektur"

        comm.Parameters.Add("@fnkt", SqlDbType.Int, 4)
        comm.Parameters.Add("@param1", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param2", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param3", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param4", SqlDbType.VarChar, 255)
        comm.Parameters.Add("@param5", SqlDbType.VarChar, 255)

        comm.Parameters(0).Value = 1
        comm.Parameters(1).Value = partnernr
        comm.Parameters(2).Value = dokumentid
        comm.Parameters(3).Value = datum
        comm.Parameters(4).Value = cbstate
        comm.Parameters(5).Value = 0


        comm.CommandType = CommandType.StoredProcedure
        comm.Connection = conn

        Try
            conn.ConnectionString = sConnectionstring
            conn.Open()

            adapter.SelectCommand = comm
            adapter.Fill(dsDaten, "Dokumente")

            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            conn.Close()
            adapter.Dispose()
            comm.Dispose()
        End Try

    End Function

  

    ''' <summary>
    ''' Clear keeps the existing tables and schema and only empties their rows, so Fill loads the
    ''' view into the existing "Dokumente" table with the newest erstelltam first. The adapter stays
    ''' in dadaten after the call.
    ''' </summary>
    Public Sub gaga()
        Try
            dsDaten.Clear()
            sql = "Select * from View_Covid_Mail order by erstelltam desc"
            dadaten = New SqlDataAdapter(sql, sConnectionstring)
            dadaten.Fill(dsDaten, "Dokumente")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the doks row for DokumentID and writes the bytes in its second column to Filename,
    ''' replacing any existing file. It returns False on any error, including when no row matches,
    ''' because Rows(0) then throws.
    ''' </summary>
    Public Function Get_From_DB(ByVal DokumentID As String, ByVal Filename As String) As Boolean

        Dim Conn As New SqlConnection

        Dim da As New SqlDataAdapter("Select * From doks where DokumentID=@DokumentID", Conn)
        ' A Nothing DokumentID is sent as an empty string, so the parameter always has a value.
        da.SelectCommand.Parameters.AddWithValue("@DokumentID", If(DokumentID, String.Empty))

        Dim sb As New SqlCommandBuilder(da)
        Dim ds As New DataSet
        Dim dr As DataRow


        Try
            Conn.ConnectionString = sConnectionstring

            'oeffne den Connection
            Conn.Open()

            da.Fill(ds, "docs")


            ' Only the first matching row is used, and the column is picked by index from Select
            ' *, so the content must be the table's second column.
            dr = ds.Tables(0).Rows(0)
            Dim binImg As Byte() = dr(1)



            'write byteArr to a FileStream
            Using fs As New IO.FileStream(Filename, IO.FileMode.Create, IO.FileAccess.Write)
                fs.Write(binImg, 0, binImg.Length)
                fs.Close()
            End Using

        Catch ex As Exception
            Conn.Close()
            Return False
        End Try


        sb = Nothing
        ds = Nothing
        da = Nothing
        Conn.Close()
        Conn = Nothing

        Return True


    End Function


End Class
