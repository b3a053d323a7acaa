<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Start, usage, trace and the BCK run (-T1).</summary>
Public Class BckTests
    ''' <summary>
    ''' Both ids are 22 characters long, which the last test relies on: "-Oxyz" followed by Bck2
    ''' carries 25 characters, and only Bck2 may be processed.
    ''' </summary>
    Const Bck1 As String = "BCK0000000000000000001", Bck2 As String = "BCK0000000000000000002"

    <Fact>
    Public Sub UnknownSwitch_PrintsUsage_AndProcessesNothing()
        Using edoka As New Edoka
            edoka.AddDocument(Bck1, 7, Nothing, Nothing, "4711")
            Dim output = edoka.Run("-X", "-T1", "-D")
            Assert.StartsWith("Verwendung EDOKA_IL_Manuell", output)
            Assert.Contains("-T[1;2] 1=BCK, 2=Standard-Dokument", output)
            Assert.False(edoka.Exists(Bck1 & ".json"))
            Assert.Null(edoka.Journal(Bck1))
        End Using
    End Sub

    <Fact>
    Public Sub Error_IsPrinted_AndEndsTheRunWithExitCode1()
        Using edoka As New Edoka
            Dim config = IO.Path.Combine(Edoka.Bin, "EDOKA_IL_Manuell.exe.config")
            ' Rewrites the config the constructor wrote, so the connection names a database that
            ' does not exist and the run must fail on its first query.
            IO.File.WriteAllText(config, IO.File.ReadAllText(config).Replace("edoka_test", "edoka_fehlt"))
            Dim output = edoka.Run("-T1")
            Assert.StartsWith("Fehler: ", output)
            Assert.Contains("edoka_fehlt", output)
            ' The message must begin with "Fehler: ", name the missing database and end the
            ' process with exit code 1.
            Assert.Equal(1, edoka.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub Trace_IsTimestampedOnTheConsole_AndQuotedInTheFile_OnlyWithD()
        Using edoka As New Edoka
            Dim file = IO.Path.Combine(edoka.TempDir, "trace.txt")
            ' Without -D nothing is printed and no trace file is created, even though -F names
            ' one.
            Assert.Equal("", edoka.Run("-T1", "-F" & file))
            Assert.False(IO.File.Exists(file))
            ' Splitting on CR and LF with empty entries removed accepts either line ending.
            Dim lines = edoka.Run("-T1", "-D", "-F" & file).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' The timestamp uses dots in both parts: two-digit day and month, a four-digit year,
            ' then hours, minutes and seconds.
            Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d\.\d\d\.\d\d - Verarbeitungstyp: 1$", lines(0))
            Assert.EndsWith(" - BCK verarbeiten ende", lines.Last())
            ' The file holds the same lines as the console, timestamps included, each wrapped in
            ' double quotes.
            Assert.Equal(lines.Select(Function(line) """" & line & """"), IO.File.ReadAllLines(file))
        End Using
    End Sub

    <Fact>
    Public Sub Bck_WritesPlaceholderPdf_JsonRecord_AndOneJournalRow()
        Using edoka As New Edoka
            edoka.AddDocument(Bck1, 7, Nothing, Nothing, "4711")
            ' Bck2 is pending too, but -O limits both runs to Bck1.
            edoka.AddDocument(Bck2, 7, Nothing, Nothing, "4712")
            edoka.Sql("INSERT INTO dokument_attribut VALUES (@p0, 'Kunde', 'Muster'), (@p0, 'Filiale', 'Bern')", Bck1)
            edoka.Run("-T1", "-O" & Bck1, "-D")
            ' The second run for the same id must still leave one journal row, because the journal
            ' keeps a single row per document.
            edoka.Run("-T1", "-O" & Bck1, "-D")
            Assert.Equal(0, edoka.ExitCode)

            Dim pdf = IO.Path.Combine(edoka.TempDir, Bck1 & ".pdf")
            ' The placeholder PDF carries the document id and the barcode label number as text.
            Assert.Contains("Dokument-ID: " & Bck1 & " Barcode-Kleber: 4711", Edoka.PdfText(pdf))
            Dim record = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(edoka.TempDir, Bck1 & ".json")))
            ' dokumentTyp arrives as the string "7" because the query casts dokumenttypnr to
            ' varchar; dateiTyp of a barcode document is PDF.
            Assert.Equal({"7", "BP7", "P8", "2026-05-04", "PDF"}, {"dokumentTyp", "bpNummer", "personNummer", "dokumentDatum", "dateiTyp"}.Select(Function(name) CStr(record(name))))
            Assert.Equal("[{""fieldname"":""Kunde"",""fieldvalue"":""Muster""},{""fieldname"":""Filiale"",""fieldvalue"":""Bern""}]", record("attributes").ToString(Formatting.None))
            ' dokumentDatei is the Base64 of exactly the PDF written to TempDir.
            Assert.Equal(IO.File.ReadAllBytes(pdf), Convert.FromBase64String(CStr(record("dokumentDatei"))))
            ' Journal joins senderror and response with a space; with Demo 1 and no -S the flag is
            ' 0 and the response is DEMO: followed by the id.
            Assert.Equal("0 DEMO:" & Bck1, edoka.Journal(Bck1))
            Assert.Equal(1, CInt(edoka.Sql("SELECT count(*) FROM edoka_il_journal")))
        End Using
    End Sub

    <Fact>
    Public Sub Bck_WithoutO_DoesEveryPendingBarcodeDocument_AndOKeepsItsLast22Characters()
        Using edoka As New Edoka
            edoka.AddDocument(Bck1, 7, Nothing, Nothing, "4711")
            edoka.AddDocument(Bck2, 7, Nothing, Nothing, "4712")
            edoka.AddDocument("BCK0000000000000000003", 7, Nothing, Nothing, "4713")
            ' Status 9 takes this document out of the pending set.
            edoka.Sql("UPDATE dokument SET dokument_statusnr = 9 WHERE dokumentid = 'BCK0000000000000000003'")
            ' This one has a stored file, so it is not a barcode document and -T1 skips it.
            edoka.AddDocument("BCK0000000000000000004", 7, "scan.pdf", {1, 2}, "4714")

            edoka.Run("-T1", "-Oxyz" & Bck2)
            Assert.Equal({Bck2 & ".json"}, IO.Directory.GetFiles(edoka.TempDir, "*.json").Select(AddressOf IO.Path.GetFileName))
            edoka.Run("-T1")
            ' GetFiles gives no fixed order, so the names are sorted before comparing.
            Assert.Equal({Bck1 & ".json", Bck2 & ".json"}, IO.Directory.GetFiles(edoka.TempDir, "*.json").Select(AddressOf IO.Path.GetFileName).OrderBy(Function(name) name))
        End Using
    End Sub
End Class

''' <summary>The standard run (-T2): stored files converted to PDF or copied.</summary>
Public Class StandardTests
    Public Const Std1 As String = "STD0000000000000000001", Std2 As String = "STD0000000000000000002", Std3 As String = "STD0000000000000000003"
    ''' <summary>
    ''' Read once from the data folder next to the test binary and reused by the send tests.
    ''' </summary>
    Public Shared ReadOnly Brief As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(Edoka.Bin, "data", "brief.docx"))
    ''' <summary>
    ''' Only a PDF header and a word, not a real PDF; the test expects it to be copied byte for
    ''' byte, not converted.
    ''' </summary>
    Public Shared ReadOnly Scan As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 scan")

    <Fact>
    Public Sub Standard_ConvertsWordAndExcel_AndCopiesPdf()
        Using edoka As New Edoka
            ' The stored name has two dots, yet the output is named by the document id alone.
            edoka.AddDocument(Std1, 3, "brief.v2.docx", Brief)
            edoka.AddDocument(Std2, 3, "liste.xlsx", IO.File.ReadAllBytes(IO.Path.Combine(Edoka.Bin, "data", "liste.xlsx")))
            edoka.AddDocument(Std3, 3, "scan.pdf", Scan)
            edoka.Run("-T2", "-D")

            Assert.Contains("Vertrag Word Inhalt", Edoka.PdfText(IO.Path.Combine(edoka.TempDir, Std1 & ".pdf")))
            Assert.Contains("Tabelle Excel Inhalt", Edoka.PdfText(IO.Path.Combine(edoka.TempDir, Std2 & ".pdf")))
            Assert.Equal(Scan, IO.File.ReadAllBytes(IO.Path.Combine(edoka.TempDir, Std3 & ".pdf")))
            For Each id In {Std1, Std2, Std3}
                Assert.True(edoka.Exists(id & ".json"))
                Assert.Equal("0 DEMO:" & id, edoka.Journal(id))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Standard_AsOffice_CopiesOfficeFilesOfExactlyTheListedTypes()
        Using edoka As New Edoka
            ' "12, 5" splits into "12" and " 5", and get_params trims them, so type 12 is listed
            ' while type 1 is not.
            edoka.Configure("1", "12, 5")
            edoka.AddDocument(Std1, 12, "brief.docx", Brief)
            edoka.AddDocument(Std2, 1, "brief.docx", Brief)
            edoka.Run("-T2")

            ' A listed type keeps its Office file and its extension, with no PDF beside it.
            Assert.Equal(Brief, IO.File.ReadAllBytes(IO.Path.Combine(edoka.TempDir, Std1 & ".docx")))
            Assert.False(edoka.Exists(Std1 & ".pdf"))
            Assert.True(edoka.Exists(Std2 & ".pdf"))
            Assert.False(edoka.Exists(Std2 & ".docx"))
        End Using
    End Sub

    <Fact>
    Public Sub Standard_FileThatCannotBeConverted_LeavesNoPdfJsonOrJournalRow()
        Using edoka As New Edoka
            ' A zip header followed by junk looks like a .docx but cannot be converted.
            edoka.AddDocument(Std1, 3, "kaputt.docx", Text.Encoding.ASCII.GetBytes("PK" & Chr(3) & Chr(4) & "kaputt"))
            edoka.Run("-T2", "-O" & Std1)

            Assert.False(edoka.Exists(Std1 & ".pdf"))
            Assert.False(edoka.Exists(Std1 & ".json"))
            ' A failed conversion must stop that document before the record and the journal.
            Assert.Null(edoka.Journal(Std1))
        End Using
    End Sub
End Class

''' <summary>The send to the OnBase IL stand-in (-S) and the EDOKA update (-U).</summary>
Public Class SendTests
    ''' <summary>
    ''' The shared ids match the rows that AddDocument writes, so each test starts from an emptied
    ''' database.
    ''' </summary>
    Const Bck1 As String = "BCK0000000000000000001", Std1 = StandardTests.Std1, Std2 = StandardTests.Std2, Std3 = StandardTests.Std3

    ''' <summary>
    ''' 0 means the document is still pending, since only dokument_statusnr 0 is picked up.
    ''' </summary>
    Private Shared Function StatusNr(edoka As Edoka, id As String) As Integer
        Return edoka.Sql("SELECT dokument_statusnr FROM dokument WHERE dokumentid = @p0", id)
    End Function

    <Fact>
    Public Sub Send_TheIlKeepsDocumentAndRecord_AndTheJournalItsAnswer()
        Using edoka As New Edoka
            edoka.StartIL()
            edoka.AddDocument(Bck1, 7, Nothing, Nothing, "4711")
            edoka.AddDocument(Std1, 3, "scan.pdf", StandardTests.Scan)
            ' With -S the send happens even under Demo 1, and the journal then holds the answer of
            ' the IL.
            edoka.Run("-T1", "-S", "-D")
            edoka.Run("-T2", "-S", "-D")

            For Each id In {Bck1, Std1}
                Dim journal = edoka.Journal(id)
                Assert.StartsWith("0 {", journal)
                ' Substring(2) drops the error flag and the space in front of the JSON answer.
                Dim answer = JObject.Parse(journal.Substring(2))
                Dim stored = IO.Path.Combine(edoka.TempDir, "onbase", CStr(answer("dokumentNummer")))
                Assert.Equal(IO.File.ReadAllText(IO.Path.Combine(edoka.TempDir, id & ".json")), IO.File.ReadAllText(stored & ".json"))
                Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(edoka.TempDir, id & ".pdf")), IO.File.ReadAllBytes(stored & ".pdf"))
                ' Without -U the document stays pending.
                Assert.Equal(0, StatusNr(edoka, id))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Send_Failing_JournalsErrorFlagAndMessage_AndUpdatesNothing()
        Using edoka As New Edoka
            edoka.Configure("0", "")
            edoka.AddDocument(Std1, 3, "scan.pdf", StandardTests.Scan)
            edoka.AddDocument(Std2, 3, "leer.pdf", {})
            edoka.AddStatus(Std1, 3, 4)
            edoka.AddStatus(Std2, 3, 4)
            ' The IL is not started yet, so the send of Std1 cannot connect.
            edoka.Run("-T2", "-S", "-U", "-O" & Std1)
            edoka.StartIL()
            edoka.Run("-T2", "-S", "-U", "-O" & Std2)

            Assert.Matches("^1 .*ConnectFailure", edoka.Journal(Std1))
            Assert.Matches("^1 .*\(400\) Bad Request", edoka.Journal(Std2))
            ' The record is written before the send, so it remains after a failed one.
            Assert.True(edoka.Exists(Std2 & ".json"))
            Assert.Equal(0, CInt(edoka.Sql("SELECT count(*) FROM dokument_status_history")))
            ' Despite -U and Demo 0 a failed send writes no history and changes no status.
            Assert.Equal(0, StatusNr(edoka, Std1) + StatusNr(edoka, Std2))
        End Using
    End Sub

    <Fact>
    Public Sub Update_TakesTheFirstStatusPair_AndLeavesADocumentWithoutAPairPending()
        Using edoka As New Edoka
            edoka.Configure("0", "")
            edoka.StartIL()
            For Each id In {Std1, Std2, Std3}
                edoka.AddDocument(id, 3, "scan.pdf", StandardTests.Scan)
            Next
            ' AddStatus returns the generated dokument_statusnr of each row in the order given.
            Dim status1 = edoka.AddStatus(Std1, 1, 3, 5, 4)
            Dim status2 = edoka.AddStatus(Std2, 6, 11)
            edoka.AddStatus(Std3, 3, 6)
            edoka.Run("-T2", "-S", "-U")

            ' For 1, 3, 5, 4 the row with 5, followed by 4, is taken, and for 6, 11 the row with
            ' 6; 3 followed by 6 for Std3 counts as no pair.
            Assert.Equal(status1(2), StatusNr(edoka, Std1))
            Assert.Equal(status2(0), StatusNr(edoka, Std2))
            Assert.Equal(0, StatusNr(edoka, Std3))
            ' HAVING count(*) = 2 demands exactly one history row per document, and the sum checks
            ' that they hold the chosen numbers.
            Assert.Equal(status1(2) + status2(0), CInt(edoka.Sql("SELECT sum(dokument_statusnr) FROM dokument_status_history WHERE dokumentid IN (@p0, @p1) HAVING count(*) = 2", Std1, Std2)))
            Assert.Null(edoka.Sql("SELECT 1 FROM dokument_status_history WHERE dokumentid = @p0", Std3))
            ' A run without -O lists the pending documents under -D, so only Std3 may still
            ' appear.
            Dim again = edoka.Run("-T2", "-D")
            Assert.Contains(Std3, again)
            Assert.DoesNotContain(Std1, again)
            Assert.DoesNotContain(Std2, again)
        End Using
    End Sub

    <Fact>
    Public Sub Update_NeedsDemo0AndU()
        Using edoka As New Edoka
            edoka.StartIL()
            edoka.AddDocument(Std1, 3, "scan.pdf", StandardTests.Scan)
            edoka.AddStatus(Std1, 3, 4)
            ' Under Demo 1, -U alone does not update.
            edoka.Run("-T2", "-S", "-U")
            edoka.Configure("0", "")
            ' Under Demo 0 without -U the send still succeeds but nothing is updated.
            edoka.Run("-T2", "-S")

            Assert.StartsWith("0 {", edoka.Journal(Std1))
            Assert.Equal(0, StatusNr(edoka, Std1))
            Assert.Equal(0, CInt(edoka.Sql("SELECT count(*) FROM dokument_status_history")))
        End Using
    End Sub
End Class
