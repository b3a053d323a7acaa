''' <summary>
''' The EDOKA database (PostgreSQL, schema in edoka.sql). Each call opens its own connection.
''' </summary>
Public Class clsdb
    Public Connectionstring As String

    Private Const Pendent As String = " dokument_statusnr = 0 AND (@id IS NULL OR dokumentid = @id)"

    ''' <summary>Barcode documents (a label number, no stored file yet) that are pending; all, or only dokumentid.</summary>
    Public Function Get_Pendente_BCK(dokumentid As String) As DataTable
        Return Get_Data("SELECT dokumentid, barcodenr FROM dokument WHERE barcodenr IS NOT NULL AND dokument IS NULL AND" & Pendent & " ORDER BY dokumentid", Id(dokumentid)).Tables(0)
    End Function

    ''' <summary>Documents with a stored file that are pending; all, or only dokumentid.</summary>
    Public Function Get_Archivdokumente(dokumentid As String) As DataTable
        Return Get_Data("SELECT dokumentid FROM dokument WHERE dokument IS NOT NULL AND" & Pendent & " ORDER BY dokumentid", Id(dokumentid)).Tables(0)
    End Function

    Public Function Get_Dokument(dokumentid As String) As DataTable
        Return Get_Data("SELECT dokumentname, dokumenttypnr FROM dokument WHERE dokumentid = @id", Id(dokumentid)).Tables(0)
    End Function

    ''' <summary>Writes the stored file of the document to filename.</summary>
    Public Sub Get_From_DB(dokumentid As String, filename As String)
        IO.File.WriteAllBytes(filename, Get_Data("SELECT dokument FROM dokument WHERE dokumentid = @id", Id(dokumentid)).Tables(0).Rows(0).Item("dokument"))
    End Sub

    ''' <summary>Table 0: the document's data; table 1: its attributes (fieldname, fieldvalue).</summary>
    Public Function Get_OnBase_Datastream(dokumentid As String) As DataSet
        Return Get_Data("SELECT dokumenttypnr::varchar AS Dokumenttyp, bpnummer AS BPNummer, personnummer AS PersonNummer, to_char(dokumentdatum, 'YYYY-MM-DD') AS Dokumentdatum FROM dokument WHERE dokumentid = @id;" &
                        "SELECT fieldname, fieldvalue FROM dokument_attribut WHERE dokumentid = @id", Id(dokumentid))
    End Function

    Public Function Get_Status(dokumentid As String) As DataTable
        Return Get_Data("SELECT dokument_statusnr, status_bezeichnungnr FROM dokument_status WHERE dokumentid = @id ORDER BY dokument_statusnr", Id(dokumentid)).Tables(0)
    End Function

    Public Sub insert_history_status(dokument_statusnr As Integer, dokumentid As String)
        Get_Data("INSERT INTO dokument_status_history (dokument_statusnr, dokumentid) VALUES (@nr, @id)", Id(dokumentid), New NpgsqlParameter("nr", dokument_statusnr))
    End Sub

    ''' <summary>The document takes the status number; with a number other than 0 it is no longer pending.</summary>
    Public Sub update_dokument(dokument_statusnr As Integer, dokumentid As String)
        Get_Data("UPDATE dokument SET dokument_statusnr = @nr WHERE dokumentid = @id", Id(dokumentid), New NpgsqlParameter("nr", dokument_statusnr))
    End Sub

    ''' <summary>Keeps one journal row per document: a later call replaces its answer and error flag.</summary>
    Public Sub Update_EDOKA_IL_Status(dokumentid As String, response As String, senderror As String)
        Get_Data("INSERT INTO edoka_il_journal (dokumentid, response, senderror) VALUES (@id, @response, @senderror) " &
                 "ON CONFLICT (dokumentid) DO UPDATE SET response = @response, senderror = @senderror, erstellt = now()",
                 Id(dokumentid), New NpgsqlParameter("response", response), New NpgsqlParameter("senderror", senderror))
    End Sub

    Private Function Id(dokumentid As String) As NpgsqlParameter
        Return New NpgsqlParameter("id", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(CObj(dokumentid), DBNull.Value)}
    End Function

    Private Function Get_Data(sql As String, ParamArray parameters() As NpgsqlParameter) As DataSet
        Dim result As New DataSet
        Using connection As New NpgsqlConnection(Connectionstring), command As New NpgsqlCommand(sql, connection)
            command.Parameters.AddRange(parameters)
            Using adapter As New NpgsqlDataAdapter(command)
                adapter.Fill(result)
            End Using
        End Using
        Return result
    End Function
End Class
