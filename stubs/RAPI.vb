' STAND-IN: sostituisce la libreria OpenNETCF.Desktop.Communication (RAPI su ActiveSync, solo Windows)
' e il palmare stesso. La memoria del palmare e' una cartella di questo PC, indicata dalla variabile
' d'ambiente RAPI_DEVICE_FOLDER: se manca, o la cartella non esiste, nessun palmare e' collegato.
Imports System.IO

Public Class RAPI

    Private ReadOnly Property CartellaPalmare() As String
        Get
            Return Environment.GetEnvironmentVariable("RAPI_DEVICE_FOLDER")
        End Get
    End Property

    Public ReadOnly Property DevicePresent() As Boolean
        Get
            Return CartellaPalmare <> "" AndAlso Directory.Exists(CartellaPalmare)
        End Get
    End Property

    Public Sub Connect()
        If Not DevicePresent Then Throw New IOException("Nessun palmare collegato")
    End Sub

    ' un percorso del palmare (\My Documents\ordini.txt) diventa un percorso nella cartella del palmare
    Private Function PercorsoLocale(ByVal deviceFile As String) As String
        Dim relativo As String = deviceFile.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        Return Path.Combine(CartellaPalmare, relativo.TrimStart(Path.DirectorySeparatorChar))
    End Function

    Public Function DeviceFileExists(ByVal deviceFile As String) As Boolean
        Return File.Exists(PercorsoLocale(deviceFile))
    End Function

    Public Sub CopyFileFromDevice(ByVal desktopFile As String, ByVal deviceFile As String, ByVal overwrite As Boolean)
        File.Copy(PercorsoLocale(deviceFile), desktopFile, overwrite)
    End Sub

    Public Sub DeleteDeviceFile(ByVal deviceFile As String)
        File.Delete(PercorsoLocale(deviceFile))
    End Sub

    Public Sub CreateDeviceDirectory(ByVal deviceFolder As String)
        Directory.CreateDirectory(PercorsoLocale(deviceFolder))
    End Sub

    Public Sub CopyFileToDevice(ByVal desktopFile As String, ByVal deviceFile As String, ByVal overwrite As Boolean)
        File.Copy(desktopFile, PercorsoLocale(deviceFile), overwrite)
    End Sub

End Class
