Imports System.IO
Imports Xunit

' Ogni test avvia TrasmettiRicevi.exe sotto mono da una cartella sua, con un file di impostazioni
' scritto dal test e il palmare (stand-in RAPI) in una sottocartella; poi legge file e log.
Public Class ProgrammaTest
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh folder under the
    ''' temp directory.
    ''' </summary>
    Private ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "TrasmettiRicevi-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Palmare As String = Path.Combine(Cartella, "palmare")
    Private ReadOnly PC As String = Path.Combine(Cartella, "pc")
    ''' <summary>
    ''' The program writes its log beside the copied executable, so it is read from Cartella.
    ''' </summary>
    Private ReadOnly FileLog As String = Path.Combine(Cartella, "TrasmettiRicevi.log")

    ''' <summary>
    ''' The order is the column order that every row passed to Voci must follow: device folder,
    ''' device file, PC folder, PC file, overwrite flag, delete flag.
    ''' </summary>
    Private Shared ReadOnly NomiRicezione() As String = {"CartellaDaPalmareSuTerm", "FileDaPalmareSuTerm", "CartellaDaPalmareSuPC", "FileDaPalmareSuPC", "SovrascriviFileDaPalmareSuPC", "CancellaFileDaPalmareSuTerm"}
    Private Shared ReadOnly NomiTrasmissione() As String = {"CartellaPerPalmareSuTerm", "FilePerPalmareSuTerm", "CartellaPerPalmareSuPC", "FilePerPalmareSuPC", "SovrascriviFilePerPalmareSuTerm", "CancellaFilePerPalmareSuPC"}

    Public Sub New()
        Directory.CreateDirectory(Palmare)
        Directory.CreateDirectory(PC)
        ' Copies the executable, its companion files whose names start with "TrasmettiRicevi.exe",
        ' and every dll, so the program runs isolated in Cartella.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If f.EndsWith(".dll") OrElse Path.GetFileName(f).StartsWith("TrasmettiRicevi.exe") Then
                File.Copy(f, Path.Combine(Cartella, Path.GetFileName(f)))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the whole folder recursively, including device and PC files, after each test.
        Directory.Delete(Cartella, True)
    End Sub

    ' una riga Nome=voce1;voce2;... per ogni nome: ogni voce ha un valore per nome, nello stesso ordine
    Private Shared Function Voci(ByVal nomi() As String, ByVal ParamArray elenco()() As String) As IEnumerable(Of String)
        ' Transposes rows into ini lines, for example names {"A","B"} with rows
        ' {"1","2"},{"3","4"} give "A=1;3" and "B=2;4"; a row shorter than nomi throws when the
        ' result is enumerated.
        Return nomi.Select(Function(n, i) n & "=" & String.Join(";", elenco.Select(Function(v) v(i))))
    End Function

    ' avvia il programma, aspetta che si chiuda da solo e restituisce i messaggi del log senza data e ora
    Private Function Esegui(ByVal conPalmare As Boolean, ByVal impostazioni As IEnumerable(Of String)) As String()
        File.WriteAllLines(Path.Combine(Cartella, "TrasmettiRicevi.ini"), impostazioni)
        Dim info As New ProcessStartInfo("mono", "TrasmettiRicevi.exe")
        info.WorkingDirectory = Cartella
        info.UseShellExecute = False
        ' The inherited variable is removed first, so a value in the runner's environment cannot
        ' make a device appear when conPalmare is False.
        info.EnvironmentVariables.Remove("RAPI_DEVICE_FOLDER")
        If conPalmare Then info.EnvironmentVariables("RAPI_DEVICE_FOLDER") = Palmare
        Using p As Process = Process.Start(info)
            ' A program left waiting on its form would never exit; after 60 seconds it is killed
            ' and the test fails.
            If Not p.WaitForExit(60000) Then
                p.Kill()
                Throw New TimeoutException("il programma non si e' chiuso da solo")
            End If
        End Using
        ' Skips 24 characters: the 19-character "dd/MM/yyyy HH:mm:ss" stamp plus the 5-character "
        ' --> " separator.
        Return File.ReadAllLines(FileLog).Select(Function(r) r.Substring(24)).ToArray()
    End Function

    Private Sub Scrivi(ByVal percorso As String, ByVal testo As String)
        ' Creates missing parent folders, for example palmare/Dati, before writing.
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        File.WriteAllText(percorso, testo)
    End Sub

    <Fact>
    Public Sub Avvio_CancellaIlVecchioLogEScriveLaConnessione()
        File.WriteAllText(FileLog, "vecchia riga" & vbCrLf)
        Dim log() As String = Esegui(True, {"ChiusuraAutomatica=SI"})
        ' The exact two-line match proves the old line was discarded when the program started.
        Assert.Equal({"Connessione Terminale ...", "Terminale Connesso"}, log)
    End Sub

    <Fact>
    Public Sub Ricezione_CopiaOgniVoceNellaCartellaDelPC()
        Scrivi(Path.Combine(Palmare, "Dati", "a.txt"), "A")
        Scrivi(Path.Combine(Palmare, "b.txt"), "B")
        Dim ricevuti As String = Path.Combine(PC, "ricevuti")
        ' ricevuti does not exist beforehand, so the copies depend on the program creating the
        ' destination folder; only the first row asks to delete the device file.
        Esegui(True, {"ChiusuraAutomatica=SI"}.Concat(Voci(NomiRicezione,
            {"\Dati", "a.txt", ricevuti, "a1.txt", "NO", "SI"},
            {"\", "b.txt", ricevuti, "b1.txt", "NO", "NO"})))
        Assert.Equal("A", File.ReadAllText(Path.Combine(ricevuti, "a1.txt")))
        Assert.Equal("B", File.ReadAllText(Path.Combine(ricevuti, "b1.txt")))
        Assert.False(File.Exists(Path.Combine(Palmare, "Dati", "a.txt")))
        Assert.True(File.Exists(Path.Combine(Palmare, "b.txt")))
    End Sub

    <Fact>
    Public Sub Ricezione_SovrascritturaFileMancantiEVociVuote()
        Scrivi(Path.Combine(Palmare, "a.txt"), "nuovo A")
        Scrivi(Path.Combine(Palmare, "b.txt"), "nuovo B")
        Scrivi(Path.Combine(Palmare, "d.txt"), "nuovo D")
        Scrivi(Path.Combine(PC, "a.txt"), "vecchio A")
        Scrivi(Path.Combine(PC, "b.txt"), "vecchio B")
        ' Rows: a is overwritten with " si ", b is copied without overwrite onto an existing file,
        ' the third has an empty file name, c is missing on the device, and d has nothing to
        ' overwrite and is kept on the device.
        Dim log() As String = Esegui(True, {"ChiusuraAutomatica=SI"}.Concat(Voci(NomiRicezione,
            {"\", "a.txt", PC, "a.txt", " si ", "NO"},
            {"\", "b.txt", PC, "b.txt", "NO", "SI"},
            {"\", "", PC, "vuoto.txt", "SI", "SI"},
            {"\", "c.txt", PC, "c.txt", "SI", "SI"},
            {"\", "d.txt", PC, "d.txt", "SI", "NO"})))
        Assert.Equal("nuovo A", File.ReadAllText(Path.Combine(PC, "a.txt")))
        ' senza sovrascrittura la copia fallisce e il file resta anche sul palmare
        Assert.Equal("vecchio B", File.ReadAllText(Path.Combine(PC, "b.txt")))
        Assert.True(File.Exists(Path.Combine(Palmare, "b.txt")))
        ' Only b fails, because its copy without overwrite hits an existing PC file, so its delete
        ' flag is not applied.
        Assert.Single(log, Function(r) r.StartsWith("Errore nella Ricezione: "))
        ' The two successes are a and d; b failed, the empty entry is skipped, and c is absent.
        Assert.Equal(2, log.Count(Function(r) r = "File Importato Correttamente"))
        Assert.Contains(log, Function(r) r.StartsWith("Nessuna File da Ricevere presente sul Terminale (") AndAlso r.Contains("c.txt"))
        ' la voce vuota e' saltata e la voce dopo di lei usa ancora le sue impostazioni
        Assert.False(File.Exists(Path.Combine(PC, "vuoto.txt")))
        Assert.Equal("nuovo D", File.ReadAllText(Path.Combine(PC, "d.txt")))
        Assert.True(File.Exists(Path.Combine(Palmare, "d.txt")))
    End Sub

    <Fact>
    Public Sub Trasmissione_CopiaSulPalmareDopoLaRicezione()
        Scrivi(Path.Combine(Palmare, "r.txt"), "R")
        Scrivi(Path.Combine(PC, "t.txt"), "T")
        Dim log() As String = Esegui(True, {"ChiusuraAutomatica=SI"}.Concat(Voci(NomiRicezione,
            {"\", "r.txt", PC, "r.txt", "NO", "NO"})).Concat(Voci(NomiTrasmissione,
            {"\Nuova\Cartella", "t1.txt", PC, "t.txt", "NO", "SI"})))
        Assert.Equal("T", File.ReadAllText(Path.Combine(Palmare, "Nuova", "Cartella", "t1.txt")))
        Assert.False(File.Exists(Path.Combine(PC, "t.txt")))
        ' Receiving must be logged before transmitting.
        Assert.True(Array.FindIndex(log, Function(r) r.StartsWith("Importazione File da Palmare")) <
                    Array.FindIndex(log, Function(r) r.StartsWith("Trasmissione File da PC")))
    End Sub

    <Fact>
    Public Sub Trasmissione_SovrascritturaEFileMancanti()
        Scrivi(Path.Combine(PC, "a.txt"), "nuovo A")
        Scrivi(Path.Combine(PC, "b.txt"), "nuovo B")
        Scrivi(Path.Combine(Palmare, "a.txt"), "vecchio A")
        Scrivi(Path.Combine(Palmare, "b.txt"), "vecchio B")
        ' a overwrites and keeps the PC copy, b fails without overwrite so the PC copy survives
        ' despite its delete flag, and c is missing.
        Dim log() As String = Esegui(True, {"ChiusuraAutomatica=SI"}.Concat(Voci(NomiTrasmissione,
            {"\", "a.txt", PC, "a.txt", "SI", "NO"},
            {"\", "b.txt", PC, "b.txt", "NO", "SI"},
            {"\", "c.txt", PC, "c.txt", "SI", "SI"})))
        Assert.Equal("nuovo A", File.ReadAllText(Path.Combine(Palmare, "a.txt")))
        Assert.True(File.Exists(Path.Combine(PC, "a.txt")))
        Assert.Equal("vecchio B", File.ReadAllText(Path.Combine(Palmare, "b.txt")))
        Assert.True(File.Exists(Path.Combine(PC, "b.txt")))
        Assert.Single(log, Function(r) r.StartsWith("Errore nella Trasmissione: "))
        Assert.Equal(1, log.Count(Function(r) r = "File Trasmesso Correttamente"))
        Assert.Contains(log, Function(r) r.StartsWith("Nessuna File da Trasmettere presente sul PC (") AndAlso r.Contains("c.txt"))
    End Sub

    <Fact>
    Public Sub Impostazioni_ListeIncongruentiNonTrasferisconoNulla()
        Scrivi(Path.Combine(Palmare, "a.txt"), "A")
        ' In receiving, one list has 2 entries, another has 1, and the rest have 0; in
        ' transmitting, one list has 1 entry and the rest have 0, so both checks fail and no
        ' connection is expected.
        Dim log() As String = Esegui(True, {"ChiusuraAutomatica=SI", "FileDaPalmareSuTerm=a.txt;b.txt", "CartellaDaPalmareSuTerm=\",
                                            "FilePerPalmareSuPC=a.txt"})
        Assert.Equal(2, log.Count(Function(r) r.Contains("con ERRORI")))
        Assert.Contains(log, Function(r) r.EndsWith("con ERRORI. In Ricezione il numero dei parametri per singola voce è incongruente!!"))
        Assert.Contains(log, Function(r) r.EndsWith("con ERRORI. In Trasmissione il numero dei parametri per singola voce è incongruente!!"))
        Assert.DoesNotContain("Terminale Connesso", log)
    End Sub

    <Fact>
    Public Sub Impostazioni_SoloLaTrasmissioneErrataChiudeIlProgrammaNascosto()
        ' Receiving lists all have one entry, while transmission has only one list with two
        ' entries, so only transmission is reported; with the form hidden, the program must still
        ' exit before the timeout.
        Dim log() As String = Esegui(True, {"AppareForm=NO", "ChiusuraAutomatica=NO"}.Concat(Voci(NomiRicezione,
            {"\", "a.txt", PC, "a.txt", "NO", "NO"})).Concat({"FilePerPalmareSuPC=a.txt;b.txt"}))
        Assert.Equal(1, log.Count(Function(r) r.Contains("con ERRORI")))
        Assert.Contains(log, Function(r) r.Contains("con ERRORI. In Trasmissione"))
    End Sub

    <Fact>
    Public Sub SenzaPalmare_DopoAttendiConnessioneTentativiNonConnesso()
        ' Six attempts at 500 ms each make about 3 seconds.
        Esegui(False, {"ChiusuraAutomatica=SI", "AttendiConnessione=6"})
        Dim righe() As String = File.ReadAllLines(FileLog)
        Assert.Equal("Terminale NON CONNESSO", righe.Last().Substring(24))
        ' 6 tentativi falliti, uno ogni 500 ms: circa 3 secondi
        Dim attesa As TimeSpan = Date.ParseExact(righe.Last().Substring(0, 19), "dd/MM/yyyy HH:mm:ss", Nothing) -
                                 Date.ParseExact(righe.First().Substring(0, 19), "dd/MM/yyyy HH:mm:ss", Nothing)
        ' The 2 to 6 range allows for whole-second timestamps and start-up time.
        Assert.InRange(attesa.TotalSeconds, 2, 6)
    End Sub

    <Fact>
    Public Sub Nascosto_TrasferisceESiChiudeDaSolo()
        Scrivi(Path.Combine(Palmare, "a.txt"), "A")
        Esegui(True, {"AppareForm=NO", "ChiusuraAutomatica=NO"}.Concat(Voci(NomiRicezione,
            {"\", "a.txt", PC, "a.txt", "NO", "NO"})))
        Assert.Equal("A", File.ReadAllText(Path.Combine(PC, "a.txt")))
    End Sub

    <Fact>
    Public Sub Log_OgniRigaHaDataEOra()
        ' With no device and a single attempt, the log holds only the connection line and the
        ' failure line.
        Esegui(False, {"AppareForm=NO", "AttendiConnessione=1"})
        Dim righe() As String = File.ReadAllLines(FileLog)
        Assert.Equal(2, righe.Length)
        ' Each raw line must begin with the date-time stamp and " --> " separator that Esegui
        ' strips.
        Assert.All(righe, Sub(r) Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d --> ", r))
        Assert.Equal(Date.Now.ToString("dd/MM/yyyy"), righe(0).Substring(0, 10))
    End Sub

End Class
