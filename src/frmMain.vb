' Runs an unattended file exchange with a handheld terminal over RAPI and logs each step to a list
' box and an append-only text file. On load, the settings are read, the visibility mode is
' applied, and TimerConn starts polling for the device. When a tick finds the device connected,
' each configured file is first pulled from the terminal to the PC, then each configured PC file
' is pushed to the terminal. The form may then close itself. Both directions are driven by
' parallel arrays from ModuleUtil that share an index, and ControllaImpostazioni checks their
' lengths on every tick before anything is copied.
Imports OpenNETCF.Desktop.Communication
Imports System.Threading
Imports System.IO
Imports TrasmettiRicevi.ModuleUtil

Public Class frmMain
    Private mRapi As RAPI
    ''' <summary>
    ''' Set True once the transfer starts and never reset, so the receive/transmit pass runs at most
    ''' once per program run.
    ''' </summary>
    Private StoTrasferendo As Boolean = False

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' leggo i parametri di configurazione
        LeggiParametri()
        ' In hidden mode, opacity 0 keeps the form invisible while it is shown at startup;
        ' TimerHide later calls Hide, which also takes it out of view for good.
        If Not AppareForm Then
            Me.Opacity = 0
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If
        ' Faccio partire il Timer per tenere ancora un po' nascosta la maschera
        ' va eseguito a prescindere
        Me.TimerHide.Enabled = True

        ' cancello il file di Log precedente
        Try
            ' The old log is deleted so each run's file holds only that run; any failure, such as
            ' the file being locked, is ignored and new lines are then appended to the old
            ' content.
            File.Delete(Path.Combine(Application.StartupPath, FileLog))
        Catch ex As Exception

        End Try

        ' The RAPI object is created here and reused by every later check, copy and delete, so it
        ' must exist before TimerConn first ticks.
        mRapi = New RAPI
        StoTrasferendo = False
        ScriviLog("Connessione Terminale ...")
        ' Faccio partire il Timer per la ricezione
        Me.TimerConn.Enabled = True
    End Sub

    Private Function VerificaConnessione() As Boolean
        ' Connect is attempted only when a device is reported present; a Connect exception becomes
        ' False, so the timer treats it as one more failed attempt rather than crashing.
        If mRapi.DevicePresent Then
            Try
                mRapi.Connect()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function

    Private Sub ScriviLog(ByVal msg As String)
        Me.lstLog.Items.Add(msg)
        ' Refresh forces a repaint because the whole transfer runs synchronously inside a timer
        ' tick, so messages would otherwise not appear until the pass ends; selecting the last
        ' item scrolls it into view.
        Me.lstLog.Refresh()
        Me.lstLog.SelectedIndex = Me.lstLog.Items.Count - 1
        ScriviFileLog(msg)

    End Sub

    Private Sub ScriviFileLog(ByVal mess As String)
        ' scrive nel file di log
        Dim SW As New StreamWriter(Path.Combine(Application.StartupPath, FileLog), True)
        SW.WriteLine(Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & "--> " & mess)
        SW.Close()
        SW.Dispose()
    End Sub

    Private Sub TimerConn_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConn.Tick
        ' controllo i parametri
        If Not ControllaImpostazioni() Then
            ' With inconsistent settings the timer stops for good, so nothing is ever copied, and
            ' the form is left open only when it is visible and automatic closing is off.
            Me.TimerConn.Enabled = False
            ' chiude il programma se in modalita' nascosta
            If Not AppareForm Then Me.Close()
            ' chiude il programma se indicato
            If ChiusuraAutomatica Then Me.Close()

        Else
            If VerificaConnessione() Then
                ' connessione eseguita
                Me.TimerConn.Enabled = False
                If Not StoTrasferendo Then
                    StoTrasferendo = True
                    ScriviLog("Terminale Connesso")
                    Dim i As Integer
                    Dim SovrascriviRicezione As Boolean
                    Dim CancellaRicezione As Boolean
                    'ricevo i file
                    For i = 0 To FileDaPalmareSuTerm.Length - 1
                        ' A blank file name in the receive list skips that index, which lets an
                        ' entry be left empty while the other arrays keep their alignment.
                        If FileDaPalmareSuTerm(i).Trim <> "" Then
                            'setto il parametro  di sovrascrittura del file
                            SovrascriviRicezione = False
                            ' Only "SI" after trimming, in any case, enables the flag: " si "
                            ' gives True, while "S", "YES" or an empty string give False.
                            If SovrascriviFileDaPalmareSuPC(i).Trim.ToUpper = "SI" Then SovrascriviRicezione = True
                            CancellaRicezione = False
                            If CancellaFileDaPalmareSuTerm(i).Trim.ToUpper = "SI" Then CancellaRicezione = True
                            Ricevi(CartellaDaPalmareSuTerm(i), FileDaPalmareSuTerm(i), CartellaDaPalmareSuPC(i), FileDaPalmareSuPC(i), SovrascriviRicezione, CancellaRicezione)
                        End If
                    Next
                    'trasmetto i file 
                    Dim SovrascriviTrasmissione As Boolean
                    Dim CancellaTrasmissione As Boolean
                    ' Transmission starts only after every receive entry has been handled; each
                    ' entry's errors are caught inside Ricevi/Trasmetti, so one failing file does
                    ' not stop the rest.
                    For i = 0 To FilePerPalmareSuPC.Length - 1
                        If FilePerPalmareSuPC(i).Trim <> "" Then
                            SovrascriviTrasmissione = False
                            If SovrascriviFilePerPalmareSuTerm(i).Trim.ToUpper = "SI" Then SovrascriviTrasmissione = True
                            CancellaTrasmissione = False
                            If CancellaFilePerPalmareSuPC(i).Trim.ToUpper = "SI" Then CancellaTrasmissione = True
                            Trasmetti(CartellaPerPalmareSuTerm(i), FilePerPalmareSuTerm(i), CartellaPerPalmareSuPC(i), FilePerPalmareSuPC(i), SovrascriviTrasmissione, CancellaTrasmissione)
                        End If
                    Next
                    ' chiude il programma se in modalita' nascosta
                    If Not AppareForm Then Me.Close()
                    ' chiude il programma se indicato
                    If ChiusuraAutomatica Then Me.Close()

                End If
            Else
                ' AttendiConnessione works as a countdown of remaining attempts, one per tick:
                ' with a value of 3, the third failed tick brings it to 0 and ends the wait.
                AttendiConnessione = AttendiConnessione - 1
            End If

            ' This check runs on every tick with valid settings, including one that has just
            ' connected.
            If AttendiConnessione <= 0 Then
                Me.TimerConn.Enabled = False
                Me.ScriviLog("Terminale NON CONNESSO")
                ' chiude il programma se in modalita' nascosta
                If Not AppareForm Then Me.Close()
                ' chiude il programma se indicato
                If ChiusuraAutomatica Then Me.Close()

            End If
        End If

    End Sub

    Private Sub TimerHide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerHide.Tick
        ' Timer per mantenere ancora un po' invisibile la maschera nell'avvio nascosto
        Me.TimerHide.Enabled = False
        ' nasconde la maschera se in modalita' nascosta
        If Not AppareForm Then
            Me.Hide()
        End If
    End Sub

    Private Sub Ricevi(ByVal CartellaDaPalmareSuTerm As String, ByVal FileDaPalmareSuTerm As String, ByVal CartellaDaPalmareSuPC As String, ByVal FileDaPalmareSuPC As String, ByVal SovrascriviFileDaPalmareSuPC As Boolean, ByVal CancellaFileDaPalmareSuTerm As Boolean)
        ' The folder and file name are joined with Path.Combine, so a file name that is itself an
        ' absolute path replaces the folder.
        Dim mobileFile As String = Path.Combine(CartellaDaPalmareSuTerm, FileDaPalmareSuTerm)
        Dim desktopFile As String = Path.Combine(CartellaDaPalmareSuPC, FileDaPalmareSuPC)

        If mRapi.DeviceFileExists(mobileFile) Then

            ScriviLog("Importazione File da Palmare: " & mobileFile)
            Try
                'devo fare il Copy e poi il Delete 
                ScriviLog("Nome File sul PC: " & desktopFile)
                ' The PC folder is created if missing, including intermediate folders, so the copy
                ' does not fail on a new destination path.
                If Not Directory.Exists(CartellaDaPalmareSuPC) Then
                    Directory.CreateDirectory(CartellaDaPalmareSuPC)
                End If
                ' When the overwrite flag is False and the PC file already exists, the copy throws
                ' and the outer Catch logs the error; the device file is then not deleted.
                mRapi.CopyFileFromDevice(desktopFile, mobileFile, SovrascriviFileDaPalmareSuPC)
                'Cancello il file
                If CancellaFileDaPalmareSuTerm Then
                    Try
                        mRapi.DeleteDeviceFile(mobileFile)
                    Catch ex As Exception
                        ScriviLog("Errore nella cancellazione del file remoto: " & ex.Message)
                    End Try
                End If
                ' This success message is logged even when the delete above failed, because that
                ' failure is caught and only logged.
                ScriviLog("File Importato Correttamente")
            Catch ex As Exception
                ScriviLog("Errore nella Ricezione: " & ex.Message)
            End Try
        Else
            ScriviLog("Nessuna File da Ricevere presente sul Terminale (" & mobileFile & ")")
        End If

    End Sub

    Private Sub Trasmetti(ByVal CartellaPerPalmareSuTerm As String, ByVal FilePerPalmareSuTerm As String, ByVal CartellaPerPalmareSuPC As String, ByVal FilePerPalmareSuPC As String, ByVal SovrascriviFilePerPalmareSuTerm As Boolean, ByVal CancellaFilePerPalmareSuPC As Boolean)
        Dim mobileFile As String = Path.Combine(CartellaPerPalmareSuTerm, FilePerPalmareSuTerm)
        Dim desktopFile As String = Path.Combine(CartellaPerPalmareSuPC, FilePerPalmareSuPC)

        If File.Exists(desktopFile) Then

            ScriviLog("Trasmissione File da PC: " & desktopFile)
            Try
                'devo fare il Copy e poi il Delete 
                ScriviLog("Nome File sul Palmare: " & mobileFile)
                'creo un nuovo direttorio sul terminale se esiste gia' non faccio niente
                Try
                    ' Every exception here is swallowed, not just "already exists"; if the folder
                    ' truly could not be created, the copy below fails and its error is the one
                    ' logged.
                    mRapi.CreateDeviceDirectory(CartellaPerPalmareSuTerm)
                Catch ex As Exception
                    ' la cartella e' gia' presente sul terminale
                End Try

                ' The overwrite flag decides what happens when the terminal already has a file
                ' with that name; if the copy throws, the PC file is kept.
                mRapi.CopyFileToDevice(desktopFile, mobileFile, SovrascriviFilePerPalmareSuTerm)
                'Cancello il file
                If CancellaFilePerPalmareSuPC Then
                    Try
                        ' The PC original is deleted only after the copy to the terminal has
                        ' returned normally.
                        File.Delete(desktopFile)
                    Catch ex As Exception
                        ScriviLog("Errore nella cancellazione del file sul PC: " & ex.Message)
                    End Try
                End If
                ScriviLog("File Trasmesso Correttamente")
            Catch ex As Exception
                ScriviLog("Errore nella Trasmissione: " & ex.Message)
            End Try
        Else
            ScriviLog("Nessuna File da Trasmettere presente sul PC (" & desktopFile & ")")
        End If

    End Sub

    Private Function ControllaImpostazioni() As Boolean
        Dim esito As Boolean = True
        ' Every receive array must have as many items as FileDaPalmareSuTerm: for example, three
        ' file names but two PC folders fails the check, since the loop indexes all arrays with
        ' the same i.
        If FileDaPalmareSuTerm.Length <> CartellaDaPalmareSuTerm.Length _
        Or FileDaPalmareSuTerm.Length <> CartellaDaPalmareSuPC.Length _
        Or FileDaPalmareSuTerm.Length <> FileDaPalmareSuPC.Length _
        Or FileDaPalmareSuTerm.Length <> SovrascriviFileDaPalmareSuPC.Length _
        Or FileDaPalmareSuTerm.Length <> CancellaFileDaPalmareSuTerm.Length _
        Then
            ScriviLog("File impostazioni: " & Path.Combine(Application.StartupPath, FileParametri) & " - con ERRORI. In Ricezione il numero dei parametri per singola voce è incongruente!!")
            esito = False
        End If

        ' Both directions are checked independently, so one tick can log both error messages
        ' before returning False.
        If FilePerPalmareSuPC.Length <> CartellaPerPalmareSuTerm.Length _
        Or FilePerPalmareSuPC.Length <> FilePerPalmareSuTerm.Length _
        Or FilePerPalmareSuPC.Length <> CartellaPerPalmareSuPC.Length _
        Or FilePerPalmareSuPC.Length <> SovrascriviFilePerPalmareSuTerm.Length _
        Or FilePerPalmareSuPC.Length <> CancellaFilePerPalmareSuPC.Length _
        Then
            ScriviLog("File impostazioni: " & Path.Combine(Application.StartupPath, FileParametri) & " - con ERRORI. In Trasmissione il numero dei parametri per singola voce è incongruente!!")
            esito = False
        End If
        Return esito
    End Function

End Class
