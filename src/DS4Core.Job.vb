' Marks objects of the selected layer, traces their outline, checks them against the square work
' area, loads and saves jobs as XML, and edits the objects of the selected layer. Marking and file
' work run on background threads: the public entry point starts the thread, and the worker shows a
' wait with _Wait, does the work, ends the wait with _FinishWait and raises an event, while errors
' become a message box. All members share Layers and _LayerSelected, and the per-object accessors
' check indices through CheckIndexObj, which tests an index against the selected layer only. A
' marking run keeps a fixed order: mark and object macros, BeginJob, execution, EndJob, the
' closing macros in mirror order, then ClosePacchetto. The file written by JobToXML is the one
' _CaricaJob reads: a JOB element with version and layer count, then one Layer element per layer
' with its object count followed by the objects.
Imports System.IO
Imports System.Xml
Imports System.Threading
Imports DS4Core.DS4components
Partial Public NotInheritable Class DS4Core

#Region "Funzioni"

    ''' <summary>
    ''' Marks one object of the selected layer. The index arrives as Object and is converted to
    ''' Integer before the Try, so a value that cannot convert throws to the caller. An index
    ''' outside 0..ObjCount-1, or a layer with no object list, makes the call do nothing.
    ''' </summary>
    Private Sub _eseguiOBJ(IndiceObj As Object)
        Dim IndObj As Integer
        IndObj = IndiceObj
        If (Not IsNothing(Layers(_LayerSelected).Oggetti)) Then
            If IndObj > -1 And IndObj < Layers(_LayerSelected).ObjCount Then

                Try

                    ' The object macro and the BeginObject/EndObject events are nested inside the
                    ' mark macro and BeginJob/EndJob. The closing macros run in the mirror order
                    ' of the opening ones.
                    DS4Compiler.Execute(MacroPrimaMark, Me)
                    DS4Compiler.Execute(MacroPrimaObj, Me)
                    BeginJob()
                    ApplicationEvent(TipoMessaggio.BeginObject, IndObj)
                    Layers(_LayerSelected).Oggetti(IndObj).Execute()
                    ApplicationEvent(TipoMessaggio.EndObject, IndObj)
                    EndJob()
                    DS4Compiler.Execute(MacroDopoObj, Me)
                    DS4Compiler.Execute(MacroDopoMark, Me)
                    ClosePacchetto()

                Catch E As System.Threading.ThreadAbortException
                Catch E As Exception
                    ' A ThreadAbortException ends the run with no message. Any other error stops
                    ' the sequence at the failing step and shows a critical box.
                    MsgBox(E.Message, MsgBoxStyle.Critical, "Errore")
                Finally
                    ' Runs whether the sequence finished, failed or was aborted, so the packet is
                    ' closed in each case.
                    ClosePacchetto()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same macro frame as _eseguiOBJ, but the index only gates the run. Every object of the
    ''' selected layer is executed in list order inside a single BeginJob/EndJob pair, and no
    ''' BeginObject or EndObject event is raised.
    ''' </summary>
    Private Sub _eseguiOBJMOTF(IndiceObj As Object)
        Dim IndObj As Integer
        IndObj = IndiceObj
        If (Not IsNothing(Layers(_LayerSelected).Oggetti)) Then
            If IndObj > -1 And IndObj < Layers(_LayerSelected).ObjCount Then
                Try


                    DS4Compiler.Execute(MacroPrimaMark, Me)
                    DS4Compiler.Execute(MacroPrimaObj, Me)

                    ' The on-the-fly set-up is given direction, speed and field offset in Bits,
                    ' and is started on _TriggerDiStart before BeginJob. MOTFStop after EndJob
                    ' uses the same field offset and unit.
                    MOTFinit(direzioneMOTF, velocitaMOTF, ptOffsetField, globali.UnitaMisura.Bits)
                    MOTFStart(_TriggerDiStart)
                    BeginJob()
                    For i As Integer = 0 To Layers(_LayerSelected).Oggetti.Count - 1
                        Layers(_LayerSelected).Oggetti(i).Execute()
                    Next
                    EndJob()
                    MOTFStop(ptOffsetField, 3500, globali.UnitaMisura.Bits)
                    DS4Compiler.Execute(MacroDopoObj, Me)
                    DS4Compiler.Execute(MacroDopoMark, Me)
                    ClosePacchetto()

                Catch E As System.Threading.ThreadAbortException
                Catch E As Exception
                    MsgBox(E.Message, MsgBoxStyle.Critical, "Errore")
                Finally
                    ClosePacchetto()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Marca il solo Ingombro
    ''' </summary>
    Public Sub Ingombro()

        ' Three checks run in order. An invalid index returns without doing anything, an object
        ' outside the work area throws OggettoFuoriArea, and an interlocked laser throws
        ' LaserInInterlock. Only when all three pass is the wait shown and _Ingombro started on a
        ' background thread, so the call returns at once and the thread does not keep the process
        ' alive.
        If CheckIndexObj(ObjectSelected) Then
            If ObjInLimit(_LayerSelected, ObjectSelected) Then
                If Not IsInterlocked() Then
                    _Wait("Inizializzazione Marcatura")
                    thr_Esecuzione = New System.Threading.Thread(AddressOf _Ingombro)
                    thr_Esecuzione.IsBackground = True
                    thr_Esecuzione.Start()
                Else
                    Throw LaserInInterlock
                End If
            Else
                Throw OggettoFuoriArea
            End If

        End If
    End Sub
    ''' <summary>
    ''' Sends the outline of the selected object again and again; the Do loop has no exit condition.
    ''' The run ends through a ThreadAbortException, which is swallowed, or through an error, and in
    ''' both cases Finally closes the packet.
    ''' </summary>
    Private Sub _Ingombro()
        Try
            Dim percInviati As Double = 0
            Dim l_Inviato As Integer
            Dim l_DaInviare As Integer

            BeginJob()
            Do
                ' Refills while the circular buffer is under 10 percent full. Fill is the distance
                ' from i_Inviato forward to i_DaInviare over dimBufferCirc+1 slots. With
                ' dimBufferCirc 999, i_Inviato 200 and i_DaInviare 300, it is 100/1000 = 10
                ' percent. When wrapped, with i_Inviato 900 and i_DaInviare 50, it is
                ' ((999-900)+50)/1000 = 14.9 percent.
                While percInviati < 10
                    l_Inviato = i_Inviato
                    l_DaInviare = i_DaInviare
                    If l_DaInviare >= l_Inviato Then
                        percInviati = ((l_DaInviare - l_Inviato) / (dimBufferCirc + 1)) * 100
                    Else
                        percInviati = (((dimBufferCirc - l_Inviato) + l_DaInviare) / (dimBufferCirc + 1)) * 100
                    End If
                    GetObjSelected.Ingombro()
                End While
                ' Once the buffer is full enough, the fill is measured again and the thread sleeps
                ' 50 ms. The buffer then drains until it drops under 10 percent, and the inner
                ' loop refills it.
                l_Inviato = i_Inviato
                l_DaInviare = i_DaInviare
                If l_DaInviare >= l_Inviato Then
                    percInviati = ((l_DaInviare - l_Inviato) / (dimBufferCirc + 1)) * 100
                Else
                    percInviati = (((dimBufferCirc - l_Inviato) + l_DaInviare) / (dimBufferCirc + 1)) * 100
                End If
                Thread.Sleep(50)
            Loop
        Catch E As System.Threading.ThreadAbortException
        Catch E As Exception
            MsgBox(E.Message, MsgBoxStyle.Critical, "Errore")
        Finally
            ClosePacchetto()

        End Try
    End Sub
#End Region

#Region "Gestione JOB"

    ''' <summary>
    ''' The work area is a square centred on the origin with half side DimensioneAreaLavoroXY/2.
    ''' With 100 mm, every corner must have X and Y between -50 and 50, so a corner at X 50.1 gives
    ''' False. Negative indices give False; an index past the end is not checked here and fails on
    ''' the list access.
    ''' </summary>
    Private Function ObjInLimit(i_layer As Integer, i_obj As Integer) As Boolean
        If i_layer > -1 And i_obj > -1 Then

            ObjInLimit = True
            Dim pt As DS4pointDouble()
            Dim MezzoCampo As Double = DimensioneAreaLavoroXY / 2

            pt = Layers(i_layer).Oggetti(i_obj).Angoli(globali.UnitaMisura.Millimetri, True)
            For i As Integer = 0 To pt.Length - 1
                'Controllo se l'oggetto rientra nella dimensione dell'area di lavoro X
                If pt(i).X < -MezzoCampo Or pt(i).X > MezzoCampo Then ObjInLimit = False : Exit Function
                If pt(i).Y < -MezzoCampo Or pt(i).Y > MezzoCampo Then ObjInLimit = False : Exit Function
            Next

            ' Raster objects also need their acceleration corners inside the area. A failure here
            ' leaves the loop with Exit For, and the function then returns False.
            If Layers(i_layer).Oggetti(i_obj).Tipo = TipoOggetto.Raster Then
                pt = CType(Layers(i_layer).Oggetti(i_obj), DS4Raster).AngoliAccelerazione(globali.UnitaMisura.Millimetri, True)
                For i As Integer = 0 To pt.Length - 1
                    'Controllo se l'oggetto rientra nella dimensione dell'area di lavoro X
                    If pt(i).X < -MezzoCampo Or pt(i).X > MezzoCampo Then ObjInLimit = False : Exit For
                    If pt(i).Y < -MezzoCampo Or pt(i).Y > MezzoCampo Then ObjInLimit = False : Exit For
                Next


            End If

        Else
            ObjInLimit = False
        End If
    End Function
    ''' <summary>
    ''' Stops at the first object outside the area; a layer with no objects counts as inside.
    ''' </summary>
    Private Function LayerInLimit(i_layer As Integer) As Boolean
        LayerInLimit = True
        For i_obj As Integer = 0 To Layers(i_layer).Oggetti.Count - 1
            If Not ObjInLimit(i_layer, i_obj) Then LayerInLimit = False : Exit Function
        Next

    End Function
    ''' <summary>
    ''' Stops at the first layer outside the area; with no layers the job counts as inside.
    ''' </summary>
    Private Function JobInLimit() As Boolean
        JobInLimit = True
        For i_layer As Integer = 0 To Layers.Count - 1
            If Not LayerInLimit(i_layer) Then JobInLimit = False : Exit Function
        Next

    End Function


#Region "Creazione/Salvataggio/Recupero"

    ''' <summary>
    ''' Disposes the current objects, then replaces Layers with a list holding one layer numbered 1.
    ''' It selects that layer and refreshes the layer and object lists before raising NewJOB. Layers
    ''' must already exist, because _CancellaJob walks it.
    ''' </summary>
    Public Sub NuovoJob()
        _CancellaJob()
        Layers = New List(Of DS4Layer)
        Layers.Add(New DS4Layer(1))
        _LayerSelected = 0
        AggiornaListaLayer()
        AggiornaOggettiLayer()
        RaiseEvent NewJOB()

    End Sub
    ''' <summary>
    ''' Carica un job dal file
    ''' </summary>
    ''' <param name="Path">Percorso del file da caricare</param>
    ''' <remarks>Solleva:
    '''           JOB caricato
    '''</remarks>
    Public Sub CaricaJob(Path As String, Attendi As Boolean)
        ' Loads on a background thread. With Attendi, the caller polls IsAlive every 1100 ms, so
        ' it can return up to about 1.1 s after the load ends. Without Attendi it returns at once,
        ' and a successful load raises CaricatoJOB.
        Dim thr_loadXML As New Threading.Thread(AddressOf _CaricaJob)
        thr_loadXML.IsBackground = True
        thr_loadXML.Start(Path)
        If Attendi Then
            While thr_loadXML.IsAlive
                Threading.Thread.Sleep(1100)
            End While
        End If

    End Sub
    Private Sub _CaricaJob(Path As Object)
        Try
            _Wait("Caricamento job in corso...")
            Dim percorso As String
            Dim xmlr As System.Xml.XmlReader
            Dim lettura As String
            Dim i, j As Integer
            ' The old objects are disposed before reading, so a failure below leaves no previous
            ' job to go back to; the Catch builds a new empty job instead.
            _CancellaJob()
            percorso = CType(Path, String)
            Layers = New List(Of DS4Layer)
            xmlr = System.Xml.XmlReader.Create(percorso)
            Try
            While xmlr.Read()
                Select Case xmlr.NodeType

                    Case XmlNodeType.Element
                        Select Case xmlr.Name
                            ' JOB must come first. Its Versione must match _VersionJobFile
                            ' exactly, or VersioneJobFileNonCorretta is thrown. It creates
                            ' NumeroLayers empty layers, numbered from 1, that the later Layer
                            ' elements fill.
                            Case "JOB"
                                lettura = xmlr.GetAttribute("Versione")
                                If lettura <> _VersionJobFile Then Throw VersioneJobFileNonCorretta

                                For i = 0 To CInt(xmlr.GetAttribute("NumeroLayers")) - 1
                                    Layers.Add(New DS4Layer(i + 1))
                                Next
                            Case "Layer"
                                ' Numero is 1-based, so Numero 2 fills Layers(1). A number above
                                ' NumeroLayers fails with an index error and sends the load to the
                                ' Catch.
                                _LayerSelected = CInt(xmlr.GetAttribute("Numero")) - 1
                                Layers(_LayerSelected).Nome = xmlr.GetAttribute("Nome")
                                ' Moves one node forward for each declared object and builds the
                                ' object from the reader according to its Tipo attribute. An
                                ' unknown Tipo adds nothing but still uses up one of the
                                ' NumeroOggetti steps.
                                For j = 0 To CInt(xmlr.GetAttribute("NumeroOggetti")) - 1
                                    xmlr.Read()
                                    lettura = xmlr.GetAttribute("Tipo")
                                    Select Case lettura
                                        Case "Raster"
                                            Layers(_LayerSelected).Oggetti.Add(New DS4Raster(Me, xmlr.GetAttribute("Nome"), xmlr))
                                        Case "Vettoriale"
                                            Layers(_LayerSelected).Oggetti.Add(New DS4Vector(Me, xmlr.GetAttribute("Nome"), xmlr))

                                    End Select
                                Next
                        End Select
                End Select
            End While
            Finally
            xmlr.Close()
            End Try
            ' During reading, _LayerSelected followed the last Layer element, so it is reset to
            ' the first layer before the lists are refreshed and CaricatoJOB is raised.
            _LayerSelected = 0
            AggiornaListaLayer()
            AggiornaOggettiLayer()
            _FinishWait()
            RefreshGraphics()
            RaiseEvent CaricatoJOB(percorso)
        Catch ex As Exception
            ' Any failure, including a wrong version or a bad number, resets to an empty one-layer
            ' job, ends the wait and shows the message.
            NuovoJob()
            _FinishWait()
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Sub SalvaJob(path As String, Attendi As Boolean)
        ' Saves on a background thread; with Attendi, the caller polls every 10 ms until the
        ' thread ends.
        Dim thr_saveJob = New System.Threading.Thread(AddressOf _salvaJob)
        thr_saveJob.IsBackground = True
        thr_saveJob.Start(path)
        If Attendi Then
            While thr_saveJob.IsAlive
                Threading.Thread.Sleep(10)
            End While
        End If

    End Sub
    Private Sub _salvaJob(path As Object)
        Try
            _Wait("Salvataggio Job in corso")
            ' A successful write ends the wait, redraws and raises SalvatoJOB with the path.
            JobToXML(path)
            _FinishWait()
            RefreshGraphics()
            RaiseEvent SalvatoJOB(CStr(path))
        Catch ex As Exception
            ' A failed save, such as a path without ".job", ends the wait and shows the error.
            _FinishWait()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the job file and, beside it, a Layers\&lt;name&gt; folder with one .lay file per
    ''' layer. The folder and the old file are deleted first, and errors such as a missing folder
    ''' are ignored, so the folder holds only the current layers.
    ''' </summary>
    Public Sub JobToXML(ByVal path As Object)
        Dim percorso, no_ext, no_name As String
        Dim i, j As Integer
        Dim xmlw As XmlWriter

        percorso = CType(path, String)

        'Estrazione nome file senza path e estensione
        no_ext = percorso
        ' Strips everything up to each backslash, so "C:\lavori\pezzo.job" becomes "pezzo.job".
        While no_ext.Contains("\")
            no_ext = no_ext.Remove(0, no_ext.IndexOf("\") + 1)
        End While
        ' Removes the first ".job", matched with its case, giving "pezzo"; a path without ".job"
        ' makes Remove get -1 and throw. The folder is then found by cutting the backslash and
        ' "pezzo.job": the last match starts at 10, so 10 characters from 9 go, leaving
        ' "C:\lavori". A path with no folder gives a start of -1 and throws.
        no_ext = no_ext.Remove(no_ext.IndexOf(".job"), 4)

        'Estrazione path senza filename ed estensione
        no_name = percorso.Remove(percorso.LastIndexOf(no_ext & ".job") - 1, no_ext.Length + 5)

        Try
            My.Computer.FileSystem.DeleteDirectory(no_name & "\Layers\" & no_ext, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception

        End Try
        Try
            My.Computer.FileSystem.DeleteFile(percorso)
        Catch ex As Exception

        End Try


        ' Recreated empty so the .lay files written at the end have a place.
        My.Computer.FileSystem.CreateDirectory(no_name & "\Layers\" & no_ext)

        xmlw = Xml.XmlWriter.Create(percorso)

        'apertura documento
        xmlw.WriteStartDocument()
        'lavoro xml
        xmlw.WriteStartElement("JOB")
        ' _CaricaJob reads Versione and NumeroLayers back: it refuses another version and creates
        ' this many layers before any Layer element arrives.
        xmlw.WriteAttributeString("Versione", _VersionJobFile)
        xmlw.WriteAttributeString("NumeroLayers", Layers.Count.ToString)
        For i = 0 To Layers.Count - 1
            xmlw.WriteStartElement("Layer")
            xmlw.WriteAttributeString("Nome", Layers(i).Nome)
            ' Numero is written 1-based. NumeroOggetti must equal the number of object elements
            ' that follow, since the reader reads exactly that many.
            xmlw.WriteAttributeString("Numero", (i + 1).ToString)
            xmlw.WriteAttributeString("NumeroOggetti", Layers(i).Oggetti.Count.ToString)
            For j = 0 To Layers(i).Oggetti.Count - 1
                Layers(i).Oggetti(j).ToXML(xmlw)
            Next
            xmlw.WriteEndElement()
        Next
        xmlw.WriteEndElement()
        'chiusura documento
        xmlw.WriteEndDocument()
        'scrittura del testo nel documento
        xmlw.Close()

        For i = 0 To Layers.Count - 1
            ' Each file is named <name>_<layer name>.lay, so two layers with the same Nome map to
            ' one file and the later layer replaces the earlier one.
            _SaveLayerSuFile(i, no_name & "\Layers\" & no_ext & "\" & no_ext & "_" & Layers(i).Nome & ".lay")
        Next

    End Sub

    ''' <summary>
    ''' Disposes every object and sets each object and layer entry to Nothing, but leaves the list
    ''' length unchanged; the callers here replace Layers right after. Layers must not be Nothing,
    ''' since its Count is read.
    ''' </summary>
    Private Sub _CancellaJob()
        For i_layer As Integer = 0 To Layers.Count - 1
            For i_obj As Integer = 0 To Layers(i_layer).Oggetti.Count - 1
                Layers(i_layer).Oggetti(i_obj).Dispose()
                Layers(i_layer).Oggetti(i_obj) = Nothing
            Next
            Layers(i_layer) = Nothing
        Next
    End Sub
#End Region

#Region "Layer"
    ''' <summary>
    ''' Appends the objects of a layer file to layer Indice, which is 1-based, and selects that
    ''' layer. When Indice is beyond the current count, AddLayer is first called for each position
    ''' from Layers.Count to Indice-1. Objects already in the layer are kept, and the file's Numero
    ''' is ignored.
    ''' </summary>
    Private Sub _addLayerDaFile(Indice As Integer, Path As Object)
        _Wait("Caricamento Layer in corso...")
        Dim percorso As String
        Dim xmlr As Xml.XmlReader
        Dim i As Integer
        Dim lettura As String
        Dim j As Integer
        percorso = CType(Path, String)
        If Indice > Layers.Count Then
            For i = Layers.Count To Indice - 1
                AddLayer(i)
            Next
        End If
        _LayerSelected = Indice - 1
        xmlr = Xml.XmlReader.Create(percorso)
        Try
        While xmlr.Read()
            Select Case xmlr.NodeType

                Case XmlNodeType.Element
                    Select Case xmlr.Name
                        Case "JOB"
                            lettura = xmlr.GetAttribute("Versione")
                            ' Same version rule as a whole job file: a mismatch throws, and
                            ' Finally still closes the reader and refreshes the lists.
                            If lettura <> _VersionJobFile Then Throw VersioneJobFileNonCorretta
                        Case "Layer"
                            ' As in _CaricaJob, reads one node forward per declared object and
                            ' builds it by Tipo; unknown types add nothing.
                            For j = 0 To CInt(xmlr.GetAttribute("NumeroOggetti")) - 1
                                xmlr.Read()
                                lettura = xmlr.GetAttribute("Tipo")
                                Select Case lettura
                                    Case "Raster"
                                        Layers(_LayerSelected).Oggetti.Add(New DS4Raster(Me, xmlr.GetAttribute("Nome"), xmlr))
                                    Case "Vettoriale"
                                        Layers(_LayerSelected).Oggetti.Add(New DS4Vector(Me, xmlr.GetAttribute("Nome"), xmlr))
                                End Select

                            Next

                    End Select
            End Select
        End While
        Finally
        ' Also after a failure, such as a file of another version, the reader is closed, the
        ' objects already read are listed and the wait ends.
        xmlr.Close()
        AggiornaListaLayer()
        AggiornaOggettiLayer()
        _FinishWait()
        RefreshGraphics()
        End Try
    End Sub
    ''' <summary>
    ''' Writes a layer file in the shape the loaders read: a JOB element with only Versione, holding
    ''' one Layer with Numero and NumeroOggetti but no Nome. An existing file is deleted first, and
    ''' a failed delete is ignored.
    ''' </summary>
    Private Sub _SaveLayerSuFile(IndiceLayer As Integer, Path As String)
        Dim xmlw As XmlWriter
        Dim j As Integer

        Try
            My.Computer.FileSystem.DeleteFile(Path)
        Catch ex As Exception

        End Try


        xmlw = Xml.XmlWriter.Create(Path)

        'apertura documento
        xmlw.WriteStartDocument()
        'lavoro xml
        xmlw.WriteStartElement("JOB")
        xmlw.WriteAttributeString("Versione", _VersionJobFile)
        xmlw.WriteStartElement("Layer")
        xmlw.WriteAttributeString("Numero", (IndiceLayer + 1).ToString)
        xmlw.WriteAttributeString("NumeroOggetti", Layers(IndiceLayer).Oggetti.Count.ToString)
        For j = 0 To Layers(IndiceLayer).Oggetti.Count - 1
            Layers(IndiceLayer).Oggetti(j).ToXML(xmlw)
        Next
        ' Closes Layer and then JOB; Close flushes the writer to the file.
        xmlw.WriteEndElement()
        xmlw.WriteEndElement()
        'scrittura del testo nel documento
        xmlw.Close()


    End Sub
#End Region

#Region "Gestione Oggetti"

    ''' <summary>
    ''' Without an explicit Tipo, the type comes from the lower-cased extension. ".plt" makes a
    ''' vector, ".bmp", ".jpg", ".tiff", ".tif" and ".png" make a standard raster, and any other
    ''' extension adds nothing. The object is named with the file name, extension included, and goes
    ''' into the selected layer.
    ''' </summary>
    Public Sub NuovoOggetto(ByVal PathFile As String, Optional ByVal Tipo As TipoOggetto = TipoOggetto.Nessuno)

        Dim nome As String
        Dim estensione As String
        nome = Path.GetFileName(PathFile)
        estensione = Path.GetExtension(PathFile)

        If Tipo = TipoOggetto.Nessuno Then
            Select Case estensione.ToLower
                Case ".plt"
                    Layers(_LayerSelected).Oggetti.Add(New DS4Vector(Me, nome, PathFile))
                Case ".bmp", ".jpg", ".tiff", ".tif", ".png"
                    Layers(_LayerSelected).Oggetti.Add(New DS4Raster(Me, nome, PathFile, DS4Raster.DS4TipoRaster.Standard))
            End Select
        Else
            ' An explicit Tipo overrides the extension. BigRaster builds a raster with
            ' LoadOnStream, and Testo adds nothing.
            Select Case Tipo
                Case TipoOggetto.Raster
                    Layers(_LayerSelected).Oggetti.Add(New DS4Raster(Me, nome, PathFile, DS4Raster.DS4TipoRaster.Standard))
                Case TipoOggetto.BigRaster
                    Layers(_LayerSelected).Oggetti.Add(New DS4Raster(Me, nome, PathFile, DS4Raster.DS4TipoRaster.LoadOnStream))
                Case TipoOggetto.Testo

                Case TipoOggetto.Vettoriale
                    Layers(_LayerSelected).Oggetti.Add(New DS4Vector(Me, nome, PathFile))
            End Select
        End If

        RefreshGraphics()
        AggiornaOggettiLayer()
    End Sub
    ''' <summary>
    ''' The object is disposed before it leaves the list. Selection then moves to the first object,
    ''' or to -1 when the layer is now empty, whichever object was removed, and the ObjectSelected
    ''' setter redraws and raises ModificatoObjSel.
    ''' </summary>
    Public Sub EliminaObj(indiceObj As Integer)
        If CheckIndexObj(indiceObj) Then
            Layers(_LayerSelected).Oggetti(indiceObj).Dispose()
            Layers(_LayerSelected).Oggetti.RemoveAt(indiceObj)

            If Layers(_LayerSelected).ObjCount > 0 Then
                ObjectSelected = 0
            Else
                ObjectSelected = -1

            End If

            AggiornaOggettiLayer()
        End If
    End Sub


    ''' <summary>
    ''' Builds an n x 2 array of name and icon for the selected layer and raises
    ''' ModificataListaOggetti; an empty layer gives an array with no rows.
    ''' </summary>
    Private Sub AggiornaOggettiLayer()
        Dim oggetti(,) As Object
        ReDim oggetti(Layers(_LayerSelected).Oggetti.Count - 1, 1)
        For i As Integer = 0 To Layers(_LayerSelected).Oggetti.Count - 1
            oggetti(i, 0) = Layers(_LayerSelected).Oggetti(i).Nome
            oggetti(i, 1) = Layers(_LayerSelected).Oggetti(i).Icona
        Next
        RaiseEvent ModificataListaOggetti(oggetti)
        RefreshGraphics()
    End Sub
    ''' <summary>
    ''' Moves the object relative to its current centre, in the given unit: X 10 with x_shift 2.5
    ''' becomes 12.5. An invalid index does nothing. On success both position events are raised,
    ''' even when one shift is zero.
    ''' </summary>
    Public Sub ShiftObj(ByVal indiceObj As Integer, ByVal x_shift As Double, ByVal y_shift As Double, unita As globali.UnitaMisura)

        Dim x_cur, y_cur As Double
        If CheckIndexObj(indiceObj) Then
            x_cur = Layers(_LayerSelected).Oggetti(indiceObj).X(unita, globali.TipoCentro.CentroOggetto)
            y_cur = Layers(_LayerSelected).Oggetti(indiceObj).Y(unita, globali.TipoCentro.CentroOggetto)
            x_cur += x_shift
            y_cur += y_shift
            Layers(_LayerSelected).Oggetti(indiceObj).X(unita, globali.TipoCentro.CentroOggetto) = x_cur
            Layers(_LayerSelected).Oggetti(indiceObj).Y(unita, globali.TipoCentro.CentroOggetto) = y_cur

            RaiseEvent ModificataPosizioneX(indiceObj)
            RaiseEvent ModificataPosizioneY(indiceObj)
            RefreshGraphics()
        End If


    End Sub
    ''' <summary>
    ''' Adds to the current rotation with no wrap in this code, so 350 plus 20 passes 370 to
    ''' Rotazione.
    ''' </summary>
    Public Sub ShiftObjRot(ByVal indiceObj As Integer, ByVal Rotazione As Double)

        Dim rot As Double

        If CheckIndexObj(indiceObj) Then

            rot = Layers(_LayerSelected).Oggetti(indiceObj).Rotazione
            rot += Rotazione
            Layers(_LayerSelected).Oggetti(indiceObj).Rotazione = rot
            RaiseEvent ModificataRotazione(indiceObj)
            RefreshGraphics()
        End If


    End Sub
    Public ReadOnly Property GetObjSelected As DS4obj
        Get
            ' Returns Nothing when there are no layers, when the selected layer has no object list
            ' or when the selection is -1; otherwise it returns the layer's own selected object.
            If Not IsNothing(Layers) Then
                If Not IsNothing(Layers(_LayerSelected).Oggetti) Then


                    If ObjectSelected > -1 Then
                        Return Layers(_LayerSelected).GetObjSelected
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property
    Public Property ObjectSelected() As Integer
        Get

            ' With no layers the getter returns 0, not -1, so 0 does not prove an object exists.
            ' The setter stores the value without a range check, redraws and raises
            ' ModificatoObjSel with the value read back from the layer.
            If Layers.Count > 0 Then
                Return Layers(_LayerSelected).ObjectSelected
            End If
            Return 0
        End Get

        Set(Value As Integer)
            Layers(_LayerSelected).ObjectSelected = Value
            RefreshGraphics()
            RaiseEvent ModificatoObjSel(Layers(_LayerSelected).ObjectSelected)
        End Set
    End Property
    ''' <summary>
    ''' Checks against the selected layer's ObjCount only. Each per-object member below uses it, so
    ''' an index meant for another layer is judged by the selected one.
    ''' </summary>
    Private Function CheckIndexObj(indiceObj As Integer) As Boolean
        If indiceObj > -1 And indiceObj < Layers(_LayerSelected).ObjCount Then Return True
        Return False
    End Function
    Public Property NomeObj(indiceObj As Integer) As String
        Get
            ' An invalid index reads as an empty string, and a write to it is ignored.
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Nome
            End If
            Return ""
        End Get
        Set(value As String)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Nome = value
                RefreshGraphics()
            End If
        End Set
    End Property
    Public Property PosizioneX(indiceObj As Integer, unita As globali.UnitaMisura, Optional tipo As globali.TipoCentro = globali.TipoCentro.CentroOggetto) As Double
        Get

            ' With an invalid index, the getter ends without Return and yields 0, and the setter
            ' ignores the value. Both use the centre type given, which defaults to the object
            ' centre.
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).X(unita, tipo)
            End If
        End Get
        Set(value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).X(unita, tipo) = value
                RaiseEvent ModificataPosizioneX(indiceObj)
                RefreshGraphics()
            End If
        End Set
    End Property
    Public Property PosizioneY(indiceObj As Integer, unita As globali.UnitaMisura, Optional tipo As globali.TipoCentro = globali.TipoCentro.CentroOggetto) As Double
        Get
            ' Same rule as PosizioneX: an invalid index reads as 0 and writes to it are ignored,
            ' while a valid write raises ModificataPosizioneY.
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Y(unita, tipo)
            End If
        End Get
        Set(value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Y(unita, tipo) = value
                RaiseEvent ModificataPosizioneY(indiceObj)
                RefreshGraphics()
            End If
        End Set
    End Property
    Public Property PosizioneZ(indiceObj As Integer, unita As globali.UnitaMisura, Optional tipo As globali.TipoCentro = globali.TipoCentro.CentroOggetto) As Double
        Get
            ' Same rule for Z: an invalid index reads as 0, and a valid write raises
            ' ModificataPosizioneZ and redraws.
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Z(unita, tipo)
            End If
        End Get
        Set(value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Z(unita, tipo) = value
                RaiseEvent ModificataPosizioneZ(indiceObj)
                RefreshGraphics()
            End If
        End Set
    End Property

#End Region

#End Region

End Class
