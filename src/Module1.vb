' Runs as a console program that exports stored documents, chosen by command-line switches, to an
' HTTP entry point as JSON. Main parses the switches, loads settings through Parameters and hands
' one document ID to bck_verarbeiten or std_verarbeiten. Each loop does the same four steps per
' row: produce a file (a generated placeholder PDF, or the stored document exported to PDF through
' Word or Excel interop, or copied as is), encode it as Base64, wrap it with metadata as JSON,
' then transfer it and optionally advance the document's status. The steps pass data through
' module fields (OutputFile, Base64_File, JsonString, SendError), so they must run in that order.
' The Word and Excel instances are shared across all documents and are watched by timers that kill
' the Office processes when a conversion hangs.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Drawing
Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Graphics
Imports Syncfusion.Licensing
Imports Newtonsoft
Imports Newtonsoft.Json

Module Module1
    Private StopThread As Boolean = False
    Dim WithEvents BCK_Timer As New System.Timers.Timer
    Dim WithEvents Dokument_Timer As New System.Timers.Timer
    ''' <summary>
    ''' Watch_Directory is the folder Init_Filewatcher assigns to FileWatch, so it must be set
    ''' before that call.
    ''' </summary>
    Private Watch_Directory As String
    Private FileWatch As New FileSystemWatcher()

    ''' <summary>
    ''' Set by OnFileEvent on the first .IND or .XML file; once True, every later Created event
    ''' returns at once.
    ''' </summary>
    Private EventStopped As Boolean = False
    Dim db As New clsdb
    ''' <summary>
    ''' Base64 text of the current document's file; the loops fill it before calling
    ''' Create_OnBase_Datastream, which copies it into the JSON.
    ''' </summary>
    Dim Base64_File As String
    ''' <summary>
    ''' Cleared before each document and filled by Create_OnBase_Datastream; an empty value makes
    ''' the loops skip the transfer, and Transfer_Onbase posts and saves whatever it holds.
    ''' </summary>
    Dim JsonString As String
    Dim extension As String
    ''' <summary>
    ''' Path of the file produced for the current document, set by bck_verarbeiten and by
    ''' Convert_Doc.
    ''' </summary>
    Dim OutputFile As String
    ''' <summary>
    ''' Holds "0" or "1" after SendRequest; Transfer_Onbase stores it with the response and derives
    ''' its own result from it.
    ''' </summary>
    Dim SendError As String = ""

    ''' <summary>
    ''' Switch flags that all default to False: -S sets sendToOnBase, -D sets debug and -U sets
    ''' dbupdate.
    ''' </summary>
    Dim sendToOnBase As Boolean = False
    Dim debug As Boolean = False
    ''' <summary>
    ''' Word and Excel are started when the module is initialised, so both run even when only the
    ''' usage text is printed; it closes them again.
    ''' </summary>
    Dim w As New Microsoft.Office.Interop.Word.Application
    Dim x As New Microsoft.Office.Interop.Excel.Application
    Dim dbupdate As Boolean = False

    ''' <summary>
    ''' Filled by get_params in Main; the connection string, temp folders, entry point, Demo and
    ''' AsOffice are all read from it, so no processing may run before that call.
    ''' </summary>
    Dim Parameters As New clsParams

    ''' <summary>
    ''' Values taken from the -T, -O and -F switches.
    ''' </summary>
    Dim arg_verarbeitungstyp As String = ""
    Dim arg_dokumentid As String
    Dim arg_debugfilename As String = ""

    Sub Main()
        Dim args() As String
        Dim nargs As Integer
        Dim iargs As Integer
        Dim param As String
        Try

            args = Environment.GetCommandLineArgs()

            ' GetCommandLineArgs puts the program path at index 0, so parsing starts at index 1
            ' and runs to the last index.
            nargs = args.Length - 1

            iargs = 1

            While True
                If iargs > nargs Then
                    Exit While
                End If
                ' Only the first two characters, upper-cased, pick the switch, so "-t2" works like
                ' "-T2" and "-debug" counts as "-D".
                param = Microsoft.VisualBasic.Left(UCase(args(iargs)), 2)

                Select Case param
                    Case "-T"
                        ' Only the last character is kept: "-T2" gives "2", and "-T12" also gives
                        ' "2".
                        arg_verarbeitungstyp = Microsoft.VisualBasic.Right(args(iargs), 1)

                    Case "-O"
                        ' Right keeps the last 22 characters; if the argument is 22 characters or
                        ' shorter, the whole argument, "-O" included, becomes the ID.
                        arg_dokumentid = Microsoft.VisualBasic.Right(args(iargs), 22)

                    Case "-D"
                        debug = True

                    Case "-S"
                        sendToOnBase = True

                    Case "-U"
                        dbupdate = True

                    Case "-F"
                        ' Drops the two switch characters, e.g. "-Flog.txt" gives "log.txt".
                        arg_debugfilename = Microsoft.VisualBasic.Right(args(iargs), Microsoft.VisualBasic.Len(args(iargs)) - 2)

                    ' Any unknown argument prints the usage text and waits for Enter before
                    ' closing Office and returning, so no document is processed.
                    Case Else
                        Console.WriteLine("Verwendung EDOKA_IL_Manuell")
                        Console.WriteLine("EDOKA_IL_Manuell.exe ")
                        Console.WriteLine("-T[1;2] 1=BCK, 2=Standard-Dokument")
                        Console.WriteLine("-O[EDOKA-DokumentID]")
                        Console.WriteLine("-D Debug-Modus einschalten Standard=false")
                        Console.WriteLine("-S Daten an OnBase senden Standard=false")
                        Console.WriteLine("-U EDOKA-Update durchführen Standard=fasle")
                        Console.WriteLine("_F[Dateiname] Debug-Datei Standard=Keine")
                        Console.ReadLine()
                        w.Quit(False)
                        x.Quit()
                        Exit Sub

                End Select
                iargs = iargs + 1
            End While
            ' These lines show only with -D, because PDebug writes nothing otherwise; they come
            ' after parsing so the debug flag is already set.
            PDebug("Verarbeitungstyp: " & arg_verarbeitungstyp)
            PDebug("Dokumentid: " & arg_dokumentid)
            PDebug("Debug: " & debug.ToString)
            PDebug("Debug-Filename :" & arg_debugfilename)
            PDebug("Send to OnBase: " & sendToOnBase.ToString)
            PDebug("EDOKA-Update: " & dbupdate.ToString)

            PDebug("Start Parameter aus .config lesen")
            ' Must come before the connection string is assigned, since that value is read from
            ' the loaded settings.
            Parameters.get_params()
            db.Connectionstring = Parameters.Connectionstring_EDOKA
            PDebug("DB-Connectionstring gesetzt")
            PDebug("Entry-Point IL: " & Parameters.EntryPoint_IL)

            'License
            SyncfusionLicenseProvider.RegisterLicense("YOUR-SYNCFUSION-LICENSE-KEY")

            ' The one-character type is compared as text; only 1 and 2 lead to processing.
            If arg_verarbeitungstyp = "1" Then
                bck_verarbeiten(arg_dokumentid)
            End If
            'Standard-Dokumente
            If arg_verarbeitungstyp = "2" Then
                std_verarbeiten(arg_dokumentid)
            End If

            ' On a normal end Word is closed without saving, any open workbook is discarded
            ' unsaved, both applications quit and the references are released.
            w.Quit(False)
            If x.ActiveWorkbook IsNot Nothing Then x.ActiveWorkbook.Close(False)
            x.Quit()
            w.Quit()
            x = Nothing
            w = Nothing


        Catch ex As Exception
            ' An error ends the run: it is printed, the exit code is 1 and both Office instances are closed.
            Console.WriteLine("Fehler: " & ex.Message)
            Environment.ExitCode = 1
            Try
                w.Quit(False)
                x.Quit()
            Catch
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Prefixes the text with a timestamp such as "05.03.2024 14.07.09 - ". With -D it prints the
    ''' line and, when -F gave a name, appends it to that file through file number 1. VB's WriteLine
    ''' puts the text in quotes, and errors while writing the file are ignored.
    ''' </summary>
    Sub PDebug(istring As String)
        istring = Now.ToString("dd.MM.yyyy HH.mm.ss") & " - " & istring

        If debug = True Then
            Console.WriteLine(istring)
            If arg_debugfilename <> "" Then
                Try
                    FileOpen(1, arg_debugfilename, OpenMode.Append)
                    WriteLine(1, istring)
                    FileClose(1)
                Catch

                End Try

            End If
        End If

    End Sub
    ''' <summary>
    ''' Handles the rows the database returns as pending barcode documents for the ID. A failed step
    ''' skips the remaining steps for that row only. The status update runs only when the transfer
    ''' returned True, Parameters.Demo is "0" and -U was given.
    ''' </summary>
    Sub bck_verarbeiten(dokumentid As String)
        PDebug("BCK verarbeiten")
        Dim bck_dt As New DataTable
        bck_dt = db.Get_Pendente_BCK(dokumentid)

        For Each dr As DataRow In bck_dt.Rows
            ' Must match the path Create_BCK_Dummy saves to (TempDir\id.pdf), because the encoder
            ' reads this file.
            OutputFile = Parameters.TempDir + "\" + dr.Item("dokumentid") + ".pdf"
            PDebug("Generiertes PDF: " & OutputFile)
            If Create_BCK_Dummy(dr.Item("dokumentid"), dr.Item("barcodenr")) = True Then
                PDebug("Base-64 Convert")
                Base64_File = ConvertFileToBase64(OutputFile)
                JsonString = ""
                PDebug("Create OnBase-Daten")
                Create_OnBase_Datastream(dr.Item("dokumentid"))

                PDebug(JsonString)
                If JsonString <> "" Then
                    If Transfer_Onbase(dr.Item("dokumentid")) = True Then
                        If Parameters.Demo = "0" Then
                            If dbupdate = True Then
                                PDebug("Update EDOKA-Datenbank")

                                ' update_status picks the next status number and writes its
                                ' history entry; the same number is then stored on the document.
                                Dim dokument_statusnr As Integer = update_status(dr.Item("dokumentid"))
                                db.update_dokument(dokument_statusnr, dr.Item("dokumentid"))
                            End If
                        End If
                    End If
                End If
            End If
        Next
        PDebug("BCK verarbeiten ende")
    End Sub
    ''' <summary>
    ''' Handles the archive rows returned for the ID. Convert_Doc yields the file to send, or an
    ''' empty result when conversion failed, which skips that row. Later steps and the update
    ''' conditions match the barcode loop.
    ''' </summary>
    Sub std_verarbeiten(dokumentid As String)
        PDebug("Standard verarbeiten")

        Dim archiv_dt As New DataTable
        Dim outputfilename As String
        archiv_dt = db.Get_Archivdokumente(dokumentid)
        For Each dr As DataRow In archiv_dt.Rows
            outputfilename = Convert_Doc(dr.Item("dokumentid"))
            If outputfilename <> "" Then
                PDebug("Base-64 Convert")
                Base64_File = ConvertFileToBase64(outputfilename)
                JsonString = ""
                PDebug("Create OnBase-Daten")
                Create_OnBase_Datastream(dr.Item("dokumentid"))

                If JsonString <> "" Then
                    PDebug(JsonString)
                    If Transfer_Onbase(dr.Item("dokumentid")) = True Then
                        If Parameters.Demo = 0 Then
                            If dbupdate = True Then
                                PDebug("Update EDOKA-Datenbank")

                                Dim dokument_statusnr As Integer = update_status(dr.Item("dokumentid"))
                                db.update_dokument(dokument_statusnr, dr.Item("dokumentid"))
                            End If
                        End If

                    End If
                End If
            End If
        Next
        PDebug("Standard verarbeiten ende")
    End Sub

    ''' <summary>
    ''' Draws three 20-point Helvetica lines at heights 0, 50 and 75 on a single page: a
    ''' not-yet-scanned notice, the ID and the barcode label number. It saves the page as
    ''' TempDir\id.pdf. Any exception returns False, so the caller skips that row.
    ''' </summary>
    Function Create_BCK_Dummy(Dokumentid As String, barcodenr As String) As Boolean
        Try
            Dim pdfDocument As PdfDocument = New PdfDocument()
            Dim page As PdfPage = pdfDocument.Pages.Add()
            Dim graphics As PdfGraphics = page.Graphics
            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Helvetica, 20)
            graphics.DrawString("EDOKA-Barcode-Dokument - noch nicht eingescannt", font, PdfBrushes.Black, New PointF(0, 0))
            graphics.DrawString("Dokument-ID: " & Dokumentid, font, PdfBrushes.Black, New PointF(0, 50))
            graphics.DrawString("Barcode-Kleber: " & barcodenr, font, PdfBrushes.Black, New PointF(0, 75))
            pdfDocument.Save(Parameters.TempDir & "\" & Dokumentid & ".pdf")
            pdfDocument.Close(True)
            PDebug("Dummy-PDF erfolgreich erstellt: " & Parameters.TempDir & "\" & Dokumentid & ".pdf")
            Return True
        Catch
            PDebug("Dummy-PDF konnte nicht erstellt werden")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Picks the next status from the document's status rows, which are checked in order. A row
    ''' with status_bezeichnungnr 3 selects the first row with 4 or 5; a row with 11 selects the
    ''' first row with 6. If a 3 has no 4 or 5 partner, the scan moves on to later rows. The chosen
    ''' row's dokument_statusnr goes into the history and is returned. Example: rows (3, nr 10), (5,
    ''' nr 12) give history 12 and return 12. With no matching pair nothing is assigned and the
    ''' result is 0.
    ''' </summary>
    Function update_status(dokumentid As String) As Integer
        Dim status_dt As New DataTable
        PDebug("Update EDOKA-Status")
        status_dt = db.Get_Status(dokumentid)
        For i = 0 To status_dt.Rows.Count - 1
            If status_dt.Rows(i).Item("status_bezeichnungnr") = 3 Then
                For j = 0 To status_dt.Rows.Count - 1
                    If status_dt.Rows(j).Item("status_bezeichnungnr") = 4 Or status_dt.Rows(j).Item("status_bezeichnungnr") = 5 Then
                        db.insert_history_status(status_dt.Rows(j).Item("dokument_statusnr"), dokumentid)
                        update_status = status_dt.Rows(j).Item("dokument_statusnr")
                        Exit Function
                    End If
                Next
            End If
            If status_dt.Rows(i).Item("status_bezeichnungnr") = 11 Then
                For j = 0 To status_dt.Rows.Count - 1
                    If status_dt.Rows(j).Item("status_bezeichnungnr") = 6 Then
                        db.insert_history_status(status_dt.Rows(j).Item("dokument_statusnr"), dokumentid)
                        update_status = status_dt.Rows(j).Item("dokument_statusnr")
                        Exit Function
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the JSON for one document. The first row of table 0 supplies the header fields, the
    ''' Base64 text comes from Base64_File and dateiTyp is fixed to "PDF". Every row of table 1
    ''' becomes one name/value attribute, in row order. The result is serialised with indentation
    ''' into JsonString.
    ''' </summary>
    Private Sub Create_OnBase_Datastream(dokumentid As String)


        Dim OnBaseDaten As New DataSet
        OnBaseDaten = db.Get_OnBase_Datastream(dokumentid)

        Dim OBDokument As New OnBaseDokument
        ' Table 0 must have a row; if it is empty this throws, nothing here catches it, and Main's
        ' handler ends the whole run with exit code 1.
        OBDokument.dokumentTyp = OnBaseDaten.Tables(0).Rows(0).Item("Dokumenttyp")
        OBDokument.bpNummer = OnBaseDaten.Tables(0).Rows(0).Item("BPNummer")
        OBDokument.personNummer = OnBaseDaten.Tables(0).Rows(0).Item("PersonNummer")
        OBDokument.dokumentDatei = Base64_File
        OBDokument.dokumentDatum = OnBaseDaten.Tables(0).Rows(0).Item("Dokumentdatum")
        OBDokument.dateiTyp = "PDF"

        Dim field As attribute
        Dim attributelist As New List(Of attribute)

        For Each dr As DataRow In OnBaseDaten.Tables(1).Rows
            field = New attribute With {
        .fieldname = dr.Item("fieldname"),
        .fieldvalue = dr.Item("fieldvalue")
    }
            attributelist.Add(field)

        Next
        OBDokument.attributes = attributelist

        JsonString = JsonConvert.SerializeObject(OBDokument, Formatting.Indented)

    End Sub
    ''' <summary>
    ''' Returns the whole file as Base64, where every 3 bytes become 4 characters (a 10-byte file
    ''' gives 16 characters with padding). A missing file gives an empty string.
    ''' </summary>
    Function ConvertFileToBase64(fileName As String) As String
        Dim retVal As String = ""
        If My.Computer.FileSystem.FileExists(fileName) Then
            Using fs As New FileStream(fileName, FileMode.Open)
                Dim binaryReader As New BinaryReader(fs)
                Dim byteArray As Byte() = binaryReader.ReadBytes(fs.Length)
                retVal = Convert.ToBase64String(byteArray)
                fs.Close()
            End Using
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' With -S, posts the JSON as UTF-8 to EntryPoint_IL, saves it as TempDir\id.json and records
    ''' the journal status through a second database object. The result then follows SendError.
    ''' Without -S, only the JSON file and a "DEMO:" status are written, and control falls through
    ''' to the end of the function, which returns False. So the callers never update statuses unless
    ''' -S is given. Any exception also returns False.
    ''' </summary>
    Function Transfer_Onbase(dokumentid As String) As Boolean
        Dim ResponseBody As String
        Dim ildb As clsdb

        Dim uri As System.Uri
        Dim bytes() As Byte

        Try
            PDebug("Transfer OnBase")
            If sendToOnBase = True Then
                PDebug("OnBase")
                uri = New System.Uri(Parameters.EntryPoint_IL)
                bytes = System.Text.Encoding.UTF8.GetBytes(JsonString)


                ResponseBody = SendRequest(uri, bytes, "application/json", "POST")

                PDebug("IL-Response")
                PDebug(ResponseBody)

                ildb = New clsdb
                ildb.Connectionstring = Parameters.Connectionstring_EDOKA


                PDebug("JSON-Datei: " & Parameters.TempDir & "\" & dokumentid & ".json")
                IO.File.WriteAllText(Parameters.TempDir & "\" & dokumentid & ".json", JsonString)

                ildb.Update_EDOKA_IL_Status(dokumentid, "DEMO:" & dokumentid, "0")
                PDebug("Status in EDOKA-Journal nachführen")

                ' SendError was set by SendRequest just above; "1" means the request threw, and in
                ' that case ResponseBody holds the exception message, which is what gets stored.
                ildb.Update_EDOKA_IL_Status(dokumentid, ResponseBody, SendError)
                If SendError = "1" Then
                    Return False
                Else
                    Return True
                End If
            Else
                PDebug("Kein OnBase-Transfer")
                PDebug("JSON-Datei: " & Parameters.TempDir & "\" & dokumentid & ".json")
                IO.File.WriteAllText(Parameters.TempDir & "\" & dokumentid & ".json", JsonString)

                db.Update_EDOKA_IL_Status(dokumentid, "DEMO:" & dokumentid, "0")
            End If

            PDebug("Ende Transfer OnBase")


        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends the bytes as the request body with the given content type and method and returns the
    ''' response text, setting SendError to "0". Any exception sets SendError to "1" and returns the
    ''' exception's message instead; that includes an HTTP error status, which GetResponse raises as
    ''' a WebException.
    ''' </summary>
    Private Function SendRequest(uri As System.Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim responseTxt As String = ""
        ' Create the request object
        Dim req As WebRequest = WebRequest.Create(uri)

        ' Set the Method, ContentType and ContentLength properties of the WebRequest.
        req.ContentLength = jsonDataBytes.Length
        req.ContentType = contentType
        req.Method = method

        Try
            ' Write the request body, if necessary.
            Using stream As IO.Stream = req.GetRequestStream()
                stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                stream.Close()

                ' Send the request and wait for a response.
                Using reader As IO.Stream = req.GetResponse().GetResponseStream()
                    ' Read the response.
                    Using sr As New StreamReader(reader)
                        responseTxt = sr.ReadToEnd
                    End Using
                End Using
            End Using
            SendError = "0"
            Return responseTxt
        Catch ex As Exception
            SendError = "1"
            Return ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Watches only the top level of Watch_Directory, for every file name. An unset or invalid path
    ''' throws inside Try and gives False. Start_Watching needs the path set here before it can
    ''' enable events.
    ''' </summary>
    Private Function Init_Filewatcher() As Boolean
        Try
            FileWatch.Path = Watch_Directory
            FileWatch.IncludeSubdirectories = False
            FileWatch.Filter = "*.*"
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each call adds the handlers again, so calling it twice would run each handler twice per
    ''' event.
    ''' </summary>
    Private Function Start_Watching() As Boolean
        Try
            AddHandler FileWatch.Created, AddressOf OnFileEvent
            AddHandler FileWatch.Renamed, AddressOf OnFileEventRename
            FileWatch.EnableRaisingEvents = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The first created file whose name ends in .IND or .XML, in any case, sets EventStopped;
    ''' raising is switched off around that step and switched back on, so the watcher stays active.
    ''' </summary>
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)
        'Test ob Event-Processing noch läuft
        If EventStopped = True Then
            Exit Sub
        End If

        If UCase(Microsoft.VisualBasic.Right(e.FullPath, 4)) = ".IND" Or UCase(Microsoft.VisualBasic.Right(e.FullPath, 4)) = ".XML" Then
            FileWatch.EnableRaisingEvents = False
            EventStopped = True
            FileWatch.EnableRaisingEvents = True
        End If

    End Sub
    Private Sub OnFileEventRename(ByVal source As Object, ByVal e As RenamedEventArgs)

    End Sub
    ''' <summary>
    ''' Writes the stored document to TempDirOffice as id.extension, then produces the file to send
    ''' in TempDir. Word and Excel types are exported to PDF unless their dokumenttypnr is listed in
    ''' AsOffice; listed types and all other extensions are copied unchanged. A failed export
    ''' returns "". An exception is logged and returns Nothing, which the caller's &lt;&gt; "" test
    ''' treats like an empty string.
    ''' </summary>
    Function Convert_Doc(dokumentid As String) As String
        ' Das Dokument als File abspeichern
        Dim dokumentfile As String
        Try
            PDebug("Start Convert Doc")
            Dim dt As New DataTable

            dt = db.Get_Dokument(dokumentid)
            PDebug("Dok Read OK")
            ' The extension comes from the stored file name, not from the file's content.
            extension = GetDocType(dt.Rows(0).Item("dokumentname"))
            PDebug(extension)
            dokumentfile = Parameters.TempDirOffice & "\" & dokumentid & "." & extension
            ' Prüfen ob Datei schon existiert. Wenn Ja löschen
            If File.Exists(dokumentfile) = True Then
                File.Delete(dokumentfile)
                System.Threading.Thread.Sleep(500)
            End If
            db.Get_From_DB(dokumentid, dokumentfile)
            OutputFile = ""
            ' Word und Excel Dokumente konvertieren
            Select Case UCase(extension)
                Case "DOC", "DOCX", "DOCM", "DOT", "DOTX", "DOTM"
                    OutputFile = Parameters.TempDir & "\" & dokumentid & ".pdf"
                    ' In AsOffice steht welche Dokument-Typen nicht konvertiert werden müssen
                    If Parameters.AsOffice.IndexOf(dt.Rows(0).Item("dokumenttypnr")) > -1 Then
                        OutputFile = Parameters.TempDir & "\" & dokumentid & "." & extension
                        FileCopy(dokumentfile, OutputFile)
                        PDebug("Datei kopieren: " & dokumentfile & " nach " & OutputFile)
                        Return OutputFile
                    Else
                        PDebug("Word-Dokument konvertieren: " & dokumentfile & " nach " & OutputFile)
                        If Convert_Word(dokumentfile, OutputFile) = True Then
                            Return OutputFile
                        Else
                            Return ""
                        End If
                    End If
                'Excel-Dokumente konvertieren
                Case "XLS", "XLSX", "XLSM", "XLT", "XLTX", "XLTM"
                    OutputFile = Parameters.TempDir & "\" & dokumentid & ".pdf"
                    ' In AsOffice steht welche Dokument-Typen nicht konvertiert werden müssen
                    If Parameters.AsOffice.IndexOf(dt.Rows(0).Item("dokumenttypnr")) > -1 Then
                        OutputFile = Parameters.TempDir & "\" & dokumentid & "." & extension
                        FileCopy(dokumentfile, OutputFile)
                        PDebug("Datei kopieren: " & dokumentfile & " nach " & OutputFile)
                        Return OutputFile
                    Else
                        PDebug("Excel-Dokument konvertieren: " & dokumentfile & " nach " & OutputFile)
                        If Convert_Excel(dokumentfile, OutputFile) = True Then
                            Return OutputFile
                        Else
                            Return ""
                        End If
                    End If

                ' These types and every unlisted extension are copied with their own extension, so
                ' the file sent is not always a PDF.
                Case "PDF", "JPG", "TIF"
                    OutputFile = Parameters.TempDir & "\" & dokumentid & "." & extension
                    FileCopy(dokumentfile, OutputFile)
                    PDebug("Datei kopieren: " & dokumentfile & " nach " & OutputFile)
                    Return OutputFile
                Case Else
                    OutputFile = Parameters.TempDir & "\" & dokumentid & "." & extension
                    FileCopy(dokumentfile, OutputFile)
                    PDebug("Datei kopieren: " & dokumentfile & " nach " & OutputFile)
                    Return OutputFile
            End Select
        Catch ex As Exception
            PDebug(ex.Message)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Watchdogs armed around each conversion: when one fires, its handler kills the Office
    ''' processes, so a hung interop call can fail into the conversion's catch path.
    ''' </summary>
    Private WithEvents WordTimer As New System.Timers.Timer
    Private WithEvents ExcelTimer As New System.Timers.Timer
    ''' <summary>
    ''' Ends every process named winword, including ones this program did not start, then disables
    ''' the timer so it acts only once per arming.
    ''' </summary>
    Public Sub WordTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles WordTimer.Elapsed
        Dim processes() As Process
        processes = System.Diagnostics.Process.GetProcessesByName("winword")
        For Each wordprocess As Process In processes
            wordprocess.Kill()
        Next


        WordTimer.Enabled = False
    End Sub
    ''' <summary>
    ''' Ends every process named excel in the same way and disables the timer.
    ''' </summary>
    Public Sub ExcelTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ExcelTimer.Elapsed
        Dim processes() As Process
        processes = System.Diagnostics.Process.GetProcessesByName("excel")
        For Each excelprocess As Process In processes
            excelprocess.Kill()
        Next
        ExcelTimer.Enabled = False
    End Sub
    ''' <summary>
    ''' Arms the Word watchdog, opens the file, exports the active document to outputfile as PDF and
    ''' closes it without saving. On any error it returns False after replacing the Word instance.
    ''' </summary>
    Function Convert_Word(filename As String, outputfile As String) As Boolean
        ' 20000 ms, i.e. 20 seconds; the timer is stopped again when the conversion ends.
        WordTimer.Interval = 20000
        WordTimer.Enabled = True

        Try
            ' Open documents are closed without saving so that ActiveDocument below is the one
            ' just opened.
            If w.Documents.Count > 0 Then
                For i = 1 To w.Documents.Count
                    w.Documents(i).Close(False)
                Next
            End If

            ' Opening makes this file the active document, which the export line relies on.
            w.Documents.Open(filename)
            w.ActiveDocument.ExportAsFixedFormat(outputfile, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
            w.ActiveDocument.Close(False)
            Return True

        Catch ex As Exception
            Try
                ' After a failure the Word instance is quit and replaced, so the next document starts
                ' with a new application.
                w.Quit(False)
                w = Nothing
            Catch
            End Try

            Try
                w = New Microsoft.Office.Interop.Word.Application
            Catch
            End Try
            Return False
        Finally
            ' Runs on both paths, so the watchdog never fires after a conversion has finished in
            ' time.
            WordTimer.Enabled = False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as Convert_Word with the Excel instance and its own watchdog,
    ''' exporting the active workbook as a standard-quality PDF.
    ''' </summary>
    Function Convert_Excel(filename As String, outputfile As String) As Boolean
        ' 20000 ms, i.e. 20 seconds; the timer is stopped again when the conversion ends.
        ExcelTimer.Interval = 20000
        ExcelTimer.Enabled = True

        Try
            If x.Workbooks.Count > 0 Then
                For i = 1 To x.Workbooks.Count
                    x.Workbooks(i).Close(False)
                Next
            End If

            x.Workbooks.Open(filename)
            x.ActiveWorkbook.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, outputfile, Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityStandard)
            x.ActiveWorkbook.Close(False)
            Return True

        Catch ex As Exception
            Try
                ' After a failure the Excel instance is quit and replaced, so the next document starts
                ' with a new application.
                x.Quit()
                x = Nothing
            Catch
            End Try

            Try
                x = New Microsoft.Office.Interop.Excel.Application
            Catch
            End Try
            Return False
        Finally
            ExcelTimer.Enabled = False
        End Try
    End Function
    ''' <summary>
    ''' Splits on every dot and returns the last piece: "brief.final.docx" gives "docx", a name
    ''' without a dot returns the whole name, and a name ending in a dot returns an empty string.
    ''' </summary>
    Public Function GetDocType(Filename As String) As String

        Dim temp() As String = Split(Filename, ".")
        Return temp(UBound(temp))
    End Function
End Module
