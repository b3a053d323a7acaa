''' <summary>
''' Runs the built program under Mono as the README starts it, against the test database (edoka_test, emptied
''' first), with a .config of its own: temp folders of the test, Demo "1", EntryPoint_IL on a free loopback port.
''' </summary>
Public Class Edoka
    Implements IDisposable

    Public Const Connection As String = "Host=127.0.0.1;Username=edoka;Password=edoka;Database=edoka_test"
    Public Shared ReadOnly Bin As String = IO.Path.GetDirectoryName(New Uri(GetType(Edoka).Assembly.CodeBase).LocalPath)
    Public ReadOnly TempDir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Public ReadOnly EntryPoint As String
    Private IL As Process
    Public ExitCode As Integer

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(TempDir, "office"))
        Dim port As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        port.Start()
        EntryPoint = "http://127.0.0.1:" & CType(port.LocalEndpoint, Net.IPEndPoint).Port & "/il/"
        port.Stop()
        Sql("TRUNCATE dokument, dokument_attribut, dokument_status, dokument_status_history, edoka_il_journal")
        Configure("1", "")
    End Sub

    Public Sub Configure(demo As String, asOffice As String)
        Dim config = <configuration><appSettings>
                         <add key="Connectionstring_EDOKA" value=<%= Connection %>/>
                         <add key="EntryPoint_IL" value=<%= EntryPoint %>/>
                         <add key="TempDir" value=<%= TempDir %>/>
                         <add key="TempDirOffice" value=<%= IO.Path.Combine(TempDir, "office") %>/>
                         <add key="Demo" value=<%= demo %>/>
                         <add key="AsOffice" value=<%= asOffice %>/>
                     </appSettings></configuration>
        config.Save(IO.Path.Combine(Bin, "EDOKA_IL_Manuell.exe.config"))
    End Sub

    ''' <summary>Runs the program with these switches and its standard input closed; returns what it printed and keeps its ExitCode.</summary>
    Public Function Run(ParamArray switches() As String) As String
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(Bin, "EDOKA_IL_Manuell.exe") & """ " & String.Join(" ", switches)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            program.StandardInput.Close()
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            ExitCode = program.ExitCode
            Return output
        End Using
    End Function

    ''' <summary>Starts the OnBase IL stand-in at EntryPoint_IL; it keeps what it takes in TempDir/onbase.</summary>
    Public Sub StartIL()
        IL = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(Bin, "OnBaseIL.exe") & """ " & EntryPoint & " """ & IO.Path.Combine(TempDir, "onbase") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        IL.StandardOutput.ReadLine()
    End Sub

    Public Function Sql(command As String, ParamArray values() As Object) As Object
        Using db As New NpgsqlConnection(Connection), sqlCommand As New NpgsqlCommand(command, db)
            For i = 0 To values.Length - 1
                sqlCommand.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            db.Open()
            Return sqlCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A document with a stored file, or, with a barcode and no file, a barcode document.</summary>
    Public Sub AddDocument(id As String, typ As Integer, name As String, content As Byte(), Optional barcode As String = Nothing)
        Sql("INSERT INTO dokument (dokumentid, dokumenttypnr, dokumentname, dokument, barcodenr, bpnummer, personnummer, dokumentdatum) " &
            "VALUES (@p0, @p1, @p2, @p3, @p4, 'BP7', 'P8', '2026-05-04')", id, typ, name, content, barcode)
    End Sub

    ''' <summary>Status rows of the document in this order; returns their dokument_statusnr.</summary>
    Public Function AddStatus(id As String, ParamArray bezeichnungen() As Integer) As Integer()
        Return bezeichnungen.Select(Function(nr) CInt(Sql("INSERT INTO dokument_status (dokumentid, status_bezeichnungnr) VALUES (@p0, @p1) RETURNING dokument_statusnr", id, nr))).ToArray()
    End Function

    Public Function Journal(id As String) As String
        Return Sql("SELECT senderror || ' ' || response FROM edoka_il_journal WHERE dokumentid = @p0", id)
    End Function

    Public Function Exists(file As String) As Boolean
        Return IO.File.Exists(IO.Path.Combine(TempDir, file))
    End Function

    Public Shared Function PdfText(file As String) As String
        Using pdf = UglyToad.PdfPig.PdfDocument.Open(file)
            Return String.Join(" ", pdf.GetPages().SelectMany(Function(page) page.GetWords()).Select(Function(word) word.Text))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If IL IsNot Nothing Then IL.Kill()
        IO.Directory.Delete(TempDir, True)
    End Sub
End Class
