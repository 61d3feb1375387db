Imports System.IO
Imports System.Threading

' The test bench: one core on one PictureBox, shared by every test (the core's remote command
' server holds its port), connected to the board stand-in, with the console captured to read the
' packets the board receives.
Public Class Banco
    Public ReadOnly Vista As New VistaDiProva
    Public ReadOnly Laser As Global.DS4Core.DS4Core
    Public ReadOnly Connessioni As New List(Of Boolean)
    Private ReadOnly _uscita As New StringWriter
    Public ReadOnly Cartella As String = Path.GetDirectoryName(GetType(Banco).Assembly.Location)

    Public Sub New()
        Vista.Size = New Size(600, 600)
        Console.SetOut(TextWriter.Synchronized(_uscita))
        Laser = New Global.DS4Core.DS4Core(Vista)
        AddHandler Laser.ConnectionEvent, Sub(stato) Connessioni.Add(stato)
        Laser.Connetti()
        Dim utente As New Thread(AddressOf ChiudiMessaggi) With {.IsBackground = True}
        utente.Start()
        Attendi(Function() Pacchetti(0).Contains("</Data>"))
    End Sub

    ' The core shows its errors in message boxes: this answers them as a user would, with OK,
    ' and keeps their text.
    Public ReadOnly Messaggi As New List(Of String)

    Private Sub ChiudiMessaggi()
        Do
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.GetType.Name = "MessageBoxForm" AndAlso f.Visible Then
                    Dim testo As Object = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                    SyncLock Messaggi
                        Messaggi.Add(CStr(testo))
                    End SyncLock
                    f.Invoke(Sub() f.Close())
                End If
            Next
            Thread.Sleep(50)
        Loop
    End Sub

    ' Waits until the board has taken every packet queued so far.
    Public Sub Quiete()
        Dim prima As Integer
        Do
            prima = Segno()
            Thread.Sleep(150)
        Loop Until Segno() = prima
    End Sub

    Public Function Segno() As Integer
        Return _uscita.GetStringBuilder.Length
    End Function

    ' What the board received since the mark.
    Public Function Pacchetti(ByVal dal As Integer) As String
        SyncLock _uscita
            Return _uscita.GetStringBuilder.ToString(dal, _uscita.GetStringBuilder.Length - dal)
        End SyncLock
    End Function

    Public Shared Sub Attendi(ByVal condizione As Func(Of Boolean), Optional ByVal secondi As Integer = 10)
        Dim fine As Date = Now.AddSeconds(secondi)
        While Not condizione()
            If Now > fine Then Throw New TimeoutException("Condizione non raggiunta")
            Thread.Sleep(10)
        End While
    End Sub

    Public Function Dato(ByVal nome As String) As String
        Return Path.Combine(Cartella, "Dati", nome)
    End Function

    ' Starts a job and waits until the board has reported Busy and then Free; returns what the
    ' board received meanwhile.
    Public Function Marca(ByVal avvio As Action) As String
        Dim stati As New List(Of Boolean)
        Dim h As Global.DS4Core.DS4Core.CambiatoStatoBusyEventHandler = Sub(s)
                                                                           SyncLock stati
                                                                               stati.Add(s)
                                                                           End SyncLock
                                                                       End Sub
        AddHandler Laser.CambiatoStatoBusy, h
        Dim dal As Integer = Segno()
        Try
            avvio()
            Attendi(Function()
                        SyncLock stati
                            Return stati.Contains(True) AndAlso Not stati.Last
                        End SyncLock
                    End Function)
        Finally
            RemoveHandler Laser.CambiatoStatoBusy, h
        End Try
        Return Pacchetti(dal)
    End Function

    ' A path under the test folder, written with backslashes as the core writes them.
    Public Function Percorso(ByVal relativo As String) As String
        Return Cartella.Replace("/", "\") & "\" & relativo
    End Function

    ' A grey-ramp picture saved as a file of the given format.
    Public Function Immagine(ByVal nome As String, ByVal larghezza As Integer, ByVal altezza As Integer, Optional ByVal formato As Imaging.ImageFormat = Nothing) As String
        Dim file As String = Path.Combine(Cartella, nome)
        Using bmp As New Bitmap(larghezza, altezza)
            For x As Integer = 0 To larghezza - 1
                For y As Integer = 0 To altezza - 1
                    Dim g As Integer = (x * 255) \ Math.Max(1, larghezza - 1)
                    bmp.SetPixel(x, y, Color.FromArgb(g, g, g))
                Next
            Next
            bmp.Save(file, If(formato, Imaging.ImageFormat.Png))
        End Using
        Return file
    End Function

    ' An 8-bit BMP whose bytes are grey levels: pixel (x, y) holds 10 * x + y.
    Public Function Bmp8bit(ByVal nome As String, ByVal larghezza As Integer, ByVal altezza As Integer, Optional ByVal pixelMetro As Integer = 3780) As String
        Dim riga As Integer = ((larghezza + 3) \ 4) * 4
        Dim dati As New List(Of Byte)
        Dim Aggiungi = Sub(valore As Integer, n As Integer) dati.AddRange(BitConverter.GetBytes(valore).Take(n))
        Aggiungi(&H4D42, 2) : Aggiungi(1078 + riga * altezza, 4) : Aggiungi(0, 4) : Aggiungi(1078, 4)
        Aggiungi(40, 4) : Aggiungi(larghezza, 4) : Aggiungi(altezza, 4) : Aggiungi(1, 2) : Aggiungi(8, 2)
        Aggiungi(0, 4) : Aggiungi(riga * altezza, 4) : Aggiungi(pixelMetro, 4) : Aggiungi(pixelMetro, 4) : Aggiungi(256, 4) : Aggiungi(0, 4)
        For i As Integer = 0 To 255
            dati.AddRange({CByte(i), CByte(i), CByte(i), CByte(0)})
        Next
        For y As Integer = altezza - 1 To 0 Step -1
            For x As Integer = 0 To riga - 1
                dati.Add(CByte(If(x < larghezza, 10 * x + y, 0)))
            Next
        Next
        Dim file As String = Path.Combine(Cartella, nome)
        IO.File.WriteAllBytes(file, dati.ToArray)
        Return file
    End Function

    ' Starts every test on a new job with one drawing in the middle of the field.
    Public Sub NuovoJobConDisegno()
        Laser.NuovoJob()
        Laser.NuovoOggetto(Dato("rettangolo.plt"))
        Laser.ObjectSelected = 0
    End Sub
End Class

Public Class VistaDiProva
    Inherits PictureBox

    Public Sub Mouse(ByVal tipo As String, ByVal tasto As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        Dim e As New MouseEventArgs(tasto, 1, x, y, 0)
        Select Case tipo
            Case "Down" : OnMouseDown(e)
            Case "Move" : OnMouseMove(e)
            Case "Up" : OnMouseUp(e)
        End Select
    End Sub

    Public Function Immagine() As Bitmap
        Dim bmp As New Bitmap(Width, Height)
        DrawToBitmap(bmp, New Rectangle(0, 0, Width, Height))
        Return bmp
    End Function
End Class

<CollectionDefinition("Core")>
Public Class CollezioneCore
    Implements ICollectionFixture(Of Banco)
End Class
