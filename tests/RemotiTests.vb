Imports System.IO
Imports System.Net.Sockets
Imports System.Text

' Remote commands, as a client on 127.0.0.1:50001 sends them.
<Collection("Core")>
Public Class RemotiTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    ''' <summary>
    ''' Opens a new connection for each command, sends it as ASCII, and collects the reply. Reading
    ''' stops once the text ends with ",@" or the server closes.
    ''' </summary>
    Private Shared Function Invia(ByVal comando As String) As String
        Using client As New TcpClient("127.0.0.1", 50001)
            Dim stream As NetworkStream = client.GetStream()
            Dim dati() As Byte = Encoding.ASCII.GetBytes(comando)
            stream.Write(dati, 0, dati.Length)
            Dim risposta As New StringBuilder
            Dim buffer(1023) As Byte
            ' TCP may split one reply over several reads, so chunks are appended until the
            ' terminator arrives.
            While Not risposta.ToString.EndsWith(",@")
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit While
                risposta.Append(Encoding.ASCII.GetString(buffer, 0, n))
            End While
            Return risposta.ToString
        End Using
    End Function

    <Fact>
    Public Sub EchoNuovoJobEComandoSconosciuto()
        ' The reply repeats the first two fields of the request.
        Assert.Equal("1,6,@", Invia("1,6,@"))
        B.NuovoJobConDisegno()
        ' Command 2 clears the job: index 0 then has no name.
        Assert.Equal("2,1,@", Invia("2,1,@"))
        Assert.Equal("", B.Laser.NomeObj(0))
        ' An unknown command code still echoes both fields, with an error text added before the
        ' "@".
        Assert.Equal("3,99,Comando non trovato,@", Invia("3,99,@"))
    End Sub

    <Fact>
    Public Sub CaricaJobEAggiungiLayerDaFile()
        B.NuovoJobConDisegno()
        B.Laser.NuovoOggetto(B.Immagine("remoto.png", 10, 4))
        B.Laser.NomeLayerSelected = "Remoto"
        Dim job As String = B.Percorso("Remoti\remoto.job")
        B.Laser.SalvaJob(job, True)
        B.Laser.NuovoJob()

        ' The fields are the request number, the command 2 and the job path; the job comes back
        ' with its layer name.
        Assert.Equal("4,2,@", Invia("4,2," & job & ",@"))
        Assert.Equal("Remoto", B.Laser.NomeLayerSelected)
        Assert.Equal("rettangolo.plt", B.Laser.NomeObj(0))

        ' The layer file, with forward slashes: its objects go to a new layer 2, and the answer
        ' is their estimated marking time, the raster's.
        B.Laser.NuovoJob()
        ' The layer file sits beside the saved job, in Layers\<job name>, named job_layer.lay.
        Dim lay As String = Path.Combine(B.Cartella, "Remoti", "Layers", "remoto", "remoto_Remoto.lay")
        ' The third field, 2, is the target layer; the assert below reads it back as index 1.
        Dim risposta As String = Invia("5,3,2," & lay & ",@")
        Assert.Equal(1, B.Laser.LayerSelected)
        Assert.Equal("rettangolo.plt", B.Laser.NomeObj(0))
        Assert.Equal("remoto.png", B.Laser.NomeObj(1))
        B.Laser.ObjectSelected = 1
        Dim tm As Double = B.Laser.GetObjSelected.TM()
        Assert.True(tm > 0)
        ' The time in the reply is formatted with the same default ToString used here.
        Assert.Equal("5,3," & tm.ToString & ",@", risposta)

        ' A layer file of another version is refused, and its wait ends.
        Dim vecchio As String = Path.Combine(B.Cartella, "vecchio.lay")
        File.WriteAllText(vecchio, "<?xml version=""1.0""?><JOB Versione=""0.9""><Layer NumeroOggetti=""0"" /></JOB>")
        Dim fine As Integer = 0
        Dim h As Global.DS4Core.DS4Core.FinishWaitEventHandler = Sub() fine += 1
        AddHandler B.Laser.FinishWait, h
        Try
            Assert.StartsWith("8,3,La versione di questo Job", Invia("8,3,2," & vecchio & ",@"))
            ' FinishWait is raised once even when the file is refused.
            Assert.Equal(1, fine)
        Finally
            RemoveHandler B.Laser.FinishWait, h
        End Try
    End Sub

    <Fact>
    Public Sub EsecuzioneEReset()
        B.NuovoJobConDisegno()
        Dim abort As Boolean = False
        AddHandler B.Laser.AbortIntervenuto, Sub() abort = True
        ' Segno marks the current packet count, so Pacchetti(dal) holds only the packets that
        ' follow.
        Dim dal As Integer = B.Segno()
        Assert.Equal("6,4,@", Invia("6,4,@"))
        ' Command 4 starts execution; the wait ends once the board receives the job start.
        Banco.Attendi(Function() B.Pacchetti(dal).Contains("<WaitForIO>0,2,0,0</WaitForIO><BeginJob/>"))
        Assert.Equal("7,5,@", Invia("7,5,@"))
        ' Command 5 stops it, which raises AbortIntervenuto.
        Banco.Attendi(Function() abort)
    End Sub
End Class
