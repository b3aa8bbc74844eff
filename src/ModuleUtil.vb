Imports System.IO

Module ModuleUtil
    ' file delle impostazioni e file di log, accanto al programma
    Public Const FileParametri As String = "TrasmettiRicevi.ini"
    Public Const FileLog As String = "TrasmettiRicevi.log"

    ''' <summary>
    ''' Set to True only when the trimmed, upper-cased value is exactly "SI", so " si " counts as
    ''' yes, but any other text such as "yes" turns the default True into False.
    ''' </summary>
    Public AppareForm As Boolean = True
    Public ChiusuraAutomatica As Boolean = False
    ' tentativi di connessione, uno ogni 500 ms: 20 sono circa 10 secondi
    Public AttendiConnessione As Integer = 20

    ' file da ricevere dal palmare, una voce per indice
    Public FileDaPalmareSuTerm() As String = {}
    ''' <summary>
    ''' Each array is replaced as a whole by one ini line, and entry i of every array in the group
    ''' describes the same file; the tests expect lists of different lengths to be reported as an
    ''' error.
    ''' </summary>
    Public CartellaDaPalmareSuTerm() As String = {}
    Public CartellaDaPalmareSuPC() As String = {}
    Public FileDaPalmareSuPC() As String = {}
    Public SovrascriviFileDaPalmareSuPC() As String = {}
    Public CancellaFileDaPalmareSuTerm() As String = {}

    ' file da trasmettere al palmare, una voce per indice
    Public FilePerPalmareSuPC() As String = {}
    Public CartellaPerPalmareSuTerm() As String = {}
    Public FilePerPalmareSuTerm() As String = {}
    Public CartellaPerPalmareSuPC() As String = {}
    Public SovrascriviFilePerPalmareSuTerm() As String = {}
    Public CancellaFilePerPalmareSuPC() As String = {}

    ''' <summary>
    ''' Reads the ini file beside the program once and overwrites only the module variables whose
    ''' names appear in it.
    ''' </summary>
    Public Sub LeggiParametri()
        ' legge le righe Nome=Valore; le liste hanno le voci separate da ";"
        ' un nome assente lascia il valore predefinito
        Dim NomeFile As String = Path.Combine(Application.StartupPath, FileParametri)
        ' Without the file every setting keeps its default, and all list arrays stay empty (length
        ' 0).
        If Not File.Exists(NomeFile) Then Exit Sub

        For Each Riga As String In File.ReadAllLines(NomeFile)
            ' IndexOf finds the first "=", so any further "=" stays part of the value.
            Dim pos As Integer = Riga.IndexOf("="c)
            ' A line with no "=" (pos = -1) or starting with "=" (pos = 0, empty name) is ignored.
            If pos > 0 Then
                Dim Valore As String = Riga.Substring(pos + 1)
                ' Split keeps empty entries: "a.txt;;b.txt" gives three entries, and an empty
                ' value gives one empty entry rather than an empty array.
                Dim Voci() As String = Valore.Split(";"c)
                ' Only the name is trimmed, and matching is case-sensitive; unknown names are
                ' skipped, and when a name repeats, its last line wins.
                Select Case Riga.Substring(0, pos).Trim
                    Case "AppareForm" : AppareForm = (Valore.Trim.ToUpper = "SI")
                    Case "ChiusuraAutomatica" : ChiusuraAutomatica = (Valore.Trim.ToUpper = "SI")
                    ' CInt throws on non-numeric text, and nothing here catches it;
                    ' "AttendiConnessione=6" means 6 attempts.
                    Case "AttendiConnessione" : AttendiConnessione = CInt(Valore.Trim)
                    Case "FileDaPalmareSuTerm" : FileDaPalmareSuTerm = Voci
                    Case "CartellaDaPalmareSuTerm" : CartellaDaPalmareSuTerm = Voci
                    Case "CartellaDaPalmareSuPC" : CartellaDaPalmareSuPC = Voci
                    Case "FileDaPalmareSuPC" : FileDaPalmareSuPC = Voci
                    Case "SovrascriviFileDaPalmareSuPC" : SovrascriviFileDaPalmareSuPC = Voci
                    Case "CancellaFileDaPalmareSuTerm" : CancellaFileDaPalmareSuTerm = Voci
                    Case "FilePerPalmareSuPC" : FilePerPalmareSuPC = Voci
                    Case "CartellaPerPalmareSuTerm" : CartellaPerPalmareSuTerm = Voci
                    Case "FilePerPalmareSuTerm" : FilePerPalmareSuTerm = Voci
                    Case "CartellaPerPalmareSuPC" : CartellaPerPalmareSuPC = Voci
                    Case "SovrascriviFilePerPalmareSuTerm" : SovrascriviFilePerPalmareSuTerm = Voci
                    Case "CancellaFilePerPalmareSuPC" : CancellaFilePerPalmareSuPC = Voci
                End Select
            End If
        Next
    End Sub

End Module
