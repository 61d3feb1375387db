' Saves and restores the controller's settings in Config\Config.xml under the application's
' directory. SaveConfig writes a root Config element carrying the file version. Under it come
' sections for connection, streaming, focal calibration, graphics, laser timing, I/O mapping and
' machine start, each value turned to text with ToString. LoadConfig walks the same file with a
' forward-only XmlReader and rejects it when the version attribute differs from
' _VersioneConfigFile. It hands each section to a nested loop that reads child text back into the
' matching property or field, through implicit conversion, Enum.Parse or ColoreDaNome. The element
' names in both methods must stay in step, since a child the loader does not recognise is passed
' over.
Imports System.Io.Ports
Imports System.Xml
Imports System.Drawing
Imports DS4Core.DS4components
Partial Public NotInheritable Class DS4Core

#Region "File configurazione"


    ''' <summary>
    ''' Salva la configurazione corrente in XML
    ''' </summary>
    Public Sub SaveConfig()
        'Definizioni
        Dim xmlconf As XmlWriter = XmlWriter.Create(My.Application.Info.DirectoryPath & "\Config\Config.xml")
        ' The writer comes from XmlWriter.Create with default settings. Each save therefore
        ' creates or overwrites the whole file, writes it without indentation, and needs the
        ' Config folder to exist already.
        xmlconf.WriteStartDocument()
        xmlconf.WriteStartElement("Config")
        ' LoadConfig compares this attribute with _VersioneConfigFile before it assigns anything
        ' else. A file saved here loads as long as that value is unchanged, while a file written
        ' under any other value is refused as a whole.
        xmlconf.WriteAttributeString("Versione", _VersioneConfigFile)

        'Scrittura configurazione Network
        xmlconf.WriteStartElement("Connessione")
        ' An empty or Nothing address produces a self-closing element, which LoadConfig's
        ' Connessione branch detects with IsEmptyElement.
        xmlconf.WriteElementString("IPLocale", LocalIP)
        xmlconf.WriteElementString("IPScheda", BoardIP)
        ' BoardPort goes out as text and is turned back by implicit conversion when the Porta
        ' element is read.
        xmlconf.WriteElementString("Porta", BoardPort.ToString)
        xmlconf.WriteEndElement() 'Connessione

        'Scrittura configurazione streaming
        xmlconf.WriteStartElement("Streaming")
        ' Buffer size and command count are stored as text; LoadConfig assigns them back to
        ' dimBufferCirc and nComandi by implicit conversion, with no range check.
        xmlconf.WriteElementString("DimensioneBuffer", dimBufferCirc.ToString)
        xmlconf.WriteElementString("NumeroComandi", nComandi.ToString)
        xmlconf.WriteEndElement() 'Stream

        'Scrittura Focale
        xmlconf.WriteStartElement("Focale")
        ' Numbers go through ToString with the current culture and come back through VB's implicit
        ' conversion, which also uses the current culture. A fractional value is written with a
        ' decimal comma under such a culture and reads back as the same number when loaded under
        ' the same culture settings.
        xmlconf.WriteElementString("Kmm2BitXY", Kmm2BitXY.ToString)
        xmlconf.WriteElementString("DimensioneAreaLavoroXY", DimensioneAreaLavoroXY.ToString)
        xmlconf.WriteElementString("Kmm2BitZ", Kmm2BitZ.ToString)
        ' The Inverti and Guadagno values are stored per axis as separate elements. LoadConfig
        ' matches them one by one by name, so their order in the file does not matter.
        xmlconf.WriteElementString("InvertiX", InvertiX.ToString)
        xmlconf.WriteElementString("InvertiY", InvertiY.ToString)
        xmlconf.WriteElementString("InvertiZ", InvertiZ.ToString)
        xmlconf.WriteElementString("GuadagnoX", GuadagnoX.ToString)
        xmlconf.WriteElementString("GuadagnoY", GuadagnoY.ToString)
        xmlconf.WriteElementString("GuadagnoZ", GuadagnoZ.ToString)
        xmlconf.WriteElementString("Rotazione", Rotazione.ToString)
        xmlconf.WriteEndElement() 'focale

        'Scrittura Grafica
        xmlconf.WriteStartElement("Grafica")
        ' Name holds the colour's name, or for a colour without one its ARGB value in hex digits;
        ' ColoreDaNome turns either back into the colour on load. A name it does not know gives a
        ' colour with all four components zero.
        xmlconf.WriteElementString("ColoreAssi", ColoreAssi.Name)
        xmlconf.WriteElementString("ColoreBboxObjSel", ColoreBboxObjSel.Name)
        xmlconf.WriteElementString("ColoreBboxObj", ColoreBboxObj.Name)
        xmlconf.WriteElementString("ColoreObjAngoli", ColoreObjAngoli.Name)
        ' Kmm2Pix is written from its field _Kmm2Pix but restored through the Kmm2Pix property,
        ' while Kzoom and PassoAssi are both written and restored through their fields.
        xmlconf.WriteElementString("Kmm2Pix", _Kmm2Pix.ToString)
        xmlconf.WriteElementString("Kzoom", _Kzoom.ToString)
        xmlconf.WriteElementString("PassoAssi", _PassoAssi.ToString)
        xmlconf.WriteEndElement() 'Grafica

        'Scrittura laser
        xmlconf.WriteStartElement("Laser")
        xmlconf.WriteElementString("DefaultLaserTick", DefaultLaserTick.ToString)
        ' Only the delay at argument 1000 of DefaultLaserOnDelay and DefaultLaserOffDelay is
        ' stored, and LoadConfig assigns it back to that same argument; no other argument is
        ' written.
        xmlconf.WriteElementString("LaserOnDelay1000", Me.DefaultLaserOnDelay(1000).ToString)
        xmlconf.WriteElementString("DefaultlaserOnPendenza", DefaultLaserOnPendenza.ToString)
        xmlconf.WriteElementString("LaserOffDelay1000", Me.DefaultLaserOffDelay(1000).ToString)
        xmlconf.WriteElementString("DefaultlaserOffPendenza", DefaultLaserOffPendenza.ToString)
        xmlconf.WriteElementString("DefaultFPKposition", DefaultFPKposition.ToString)
        xmlconf.WriteElementString("DefaultFPKDuration", DefaultFPKDuration.ToString)
        xmlconf.WriteElementString("DefaultLaserEnableDelay", DefaultLaserEnableDelay.ToString)
        xmlconf.WriteElementString("DefaultLaserEnableTimeout", DefaultLaserEnableTimeout.ToString)
        xmlconf.WriteElementString("DefaultLaserModDelay", DefaultLaserModDelay.ToString)
        xmlconf.WriteElementString("DefaultJDelay", DefaultJDelay.ToString)
        xmlconf.WriteElementString("DefaultMDelay", DefaultMDelay.ToString)
        xmlconf.WriteElementString("DefaultPolygonDelay", DefaultPolygonDelay.ToString)
        xmlconf.WriteElementString("DefaultVariPolygonDelay", DefaultVariPolygonDelay.ToString)
        xmlconf.WriteElementString("DefaultPotenza", DefaultPotenza.ToString)
        xmlconf.WriteElementString("DefaultPeriodo", DefaultPeriodo.ToString)
        xmlconf.WriteElementString("DutyPreionizzazione", DutyPreionizzazione.ToString)
        xmlconf.WriteElementString("PeriodoPreionizzazione", PeriodoPreionizzazione.ToString)
        xmlconf.WriteElementString("PeriodoMinimo", PeriodoMinimo.ToString)
        xmlconf.WriteElementString("PeriodoMassimo", PeriodoMassimo.ToString)
        xmlconf.WriteElementString("DutyMassimo", DutyMassimo.ToString)
        ' The element name PipelineDelay differs from the property DefaultPipelineDelay.
        ' LoadConfig's Laser branch matches this element name, so renaming one side alone stops
        ' the value from loading.
        xmlconf.WriteElementString("PipelineDelay", DefaultPipelineDelay.ToString)
        'Velocita jump
        xmlconf.WriteStartElement("DefaultVelocitaJump")
        ' Each speed is written as its own element holding StepSize and StepTime; on load a fresh
        ' DS4Velocita is created for it before these two children are read.
        xmlconf.WriteElementString("StepSize", DefaultVelocitaJump.StepSize.ToString)
        xmlconf.WriteElementString("StepTime", DefaultVelocitaJump.StepTime.ToString)
        xmlconf.WriteEndElement()
        ' Velocita' mark
        xmlconf.WriteStartElement("DefaultVelocitaMark")
        xmlconf.WriteElementString("StepSize", DefaultVelocitaMark.StepSize.ToString)
        xmlconf.WriteElementString("StepTime", DefaultVelocitaMark.StepTime.ToString)
        xmlconf.WriteEndElement()
        'Velocita Ingombro
        xmlconf.WriteStartElement("DefaultVelocitaIngombro")
        xmlconf.WriteElementString("StepSize", DefaultVelocitaIngombro.StepSize.ToString)
        xmlconf.WriteElementString("StepTime", DefaultVelocitaIngombro.StepTime.ToString)
        xmlconf.WriteEndElement()
        'Configurazione raster
        xmlconf.WriteStartElement("DefaultRaster")
        ' Here too the element names are not the property names; the loader maps
        ' PixelAccelerazione and RitardoRitornoAcapo to DefaultPixelAcc and
        ' DefaultRitardoRitornoAcapo.
        xmlconf.WriteElementString("PixelAccelerazione", DefaultPixelAcc.ToString)
        xmlconf.WriteElementString("RitardoRitornoAcapo", DefaultRitardoRitornoAcapo.ToString)
        xmlconf.WriteEndElement()
        'Interlock
        xmlconf.WriteElementString("InterlockConfig", InterlockConfig.ToString)
        'Fine scrittura configurazione laser
        xmlconf.WriteEndElement() 'laser

        'Scrittura informazioni IO mapping
        xmlconf.WriteStartElement("IOMapping")

        ' Eight input entries, indices 0 to 7, are written, so _Input must have at least eight
        ' slots. The Numero attribute carries the index that LoadConfig uses to pick the slot. The
        ' enum values go out as their names, or as numbers when a value has no name, and
        ' Enum.Parse accepts both.
        For i As Integer = 0 To 7
            xmlconf.WriteStartElement("Input")
            xmlconf.WriteAttributeString("Numero", i.ToString)
            xmlconf.WriteElementString("EC1000Signal", _Input(i).EC1000Signal.ToString)
            xmlconf.WriteElementString("Funzione", _Input(i).Funzione.ToString)
            xmlconf.WriteEndElement() 'IN-i
        Next

        ' Four output entries, indices 0 to 3, follow the same layout as the inputs, so _Output
        ' must have at least four slots.
        For i As Integer = 0 To 3
            xmlconf.WriteStartElement("Output")
            xmlconf.WriteAttributeString("Numero", i.ToString)
            xmlconf.WriteElementString("EC1000Signal", _Output(i).EC1000Signal.ToString)
            xmlconf.WriteElementString("Funzione", _Output(i).Funzione.ToString)
            xmlconf.WriteEndElement() 'OUT-i
        Next

        xmlconf.WriteEndElement() 'ioMapping

        'Scrittura configurazione macchina
        xmlconf.WriteStartElement("ConfigurazioneMacchina")
        ' TriggerDiStart and ModalitaStart are stored under the tags TriggerStart and
        ' ModalitaStart and parsed back with the TipoSegnale and ModoStart enums.
        xmlconf.WriteElementString("TriggerStart", TriggerDiStart.ToString)
        xmlconf.WriteElementString("ModalitaStart", ModalitaStart.ToString)
        xmlconf.WriteEndElement() 'machineconfig
        'Fine
        xmlconf.WriteEndDocument()
        ' Close flushes the writer's buffered output, including the closing tags from
        ' WriteEndDocument, and releases the file so LoadConfig can open it.
        xmlconf.Close()
    End Sub
    ''' <summary>
    ''' Carica le configurazioni da xml
    ''' </summary>
    Private Sub LoadConfig()
        ' The reader is created before the Try, so a failure to create it leaves nothing to close
        ' and no setting touched. Its default settings keep whitespace nodes, which every loop
        ' below steps over by testing for Element.
        Dim xmlconf As XmlReader = XmlReader.Create(My.Application.Info.DirectoryPath & "\Config\Config.xml")
        Dim sVersione As String

        ' PortNo holds the Numero attribute of the Input or Output element being read and is
        ' reused for each one.
        Dim PortNo As Integer
        Try
        ' Each Read moves one node forward through the file. Every section branch consumes its own
        ' children up to its end tag, so back here the next Read lands after that section. A text
        ' that cannot be converted throws out of the loop, leaving the sections already read
        ' applied and the rest unchanged.
        Do While xmlconf.Read()

            Select Case xmlconf.NodeType
                Case XmlNodeType.Element
                    Select Case xmlconf.Name
                        ' Config is the root, so its start tag is the first element met. The
                        ' version is checked before any setting is assigned, and a mismatch leaves
                        ' every setting as it was.
                        Case "Config"
                            sVersione = xmlconf.Item("Versione")
                            If sVersione <> _VersioneConfigFile Then

                                xmlconf.Close()
                                Throw VersioneConfigFileNonCorretta
                            End If
                        Case "Connessione"
                            ' Entered with the cursor on the Connessione start tag, this loop
                            ' reads child by child and stops only on the section's own end tag;
                            ' the other section branches follow the same pattern.
                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Connessione")
                                xmlconf.Read()
                                ' Whitespace between tags arrives as separate nodes and is skipped
                                ' here, as are end tags.
                                If xmlconf.NodeType = XmlNodeType.Element AndAlso Not xmlconf.IsEmptyElement Then
                                    Select Case xmlconf.Name
                                        Case "IPLocale"

                                            xmlconf.Read()
                                            ' After the Read the cursor sits on the child's text
                                            ' node, whose Value is the stored string.
                                            LocalIP = xmlconf.Value
                                        Case "IPScheda"
                                            xmlconf.Read()
                                            BoardIP = xmlconf.Value
                                        Case "Porta"
                                            xmlconf.Read()
                                            BoardPort = xmlconf.Value
                                    End Select

                                    ' This Read leaves the cursor on the child's end tag, so the
                                    ' While test meets a different name and only the section's own
                                    ' end tag ends the loop. The two Reads expect start tag, text and
                                    ' end tag in that order, so an empty child, such as an unset
                                    ' address, is passed over and its setting kept.
                                    xmlconf.Read()
                                End If

                            End While

                        Case "Streaming"

                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Streaming")
                                xmlconf.Read()
                                ' Unlike Connessione, this and the remaining sections do not test
                                ' IsEmptyElement, so each of their children is expected to hold a
                                ' text value, as SaveConfig writes them.
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name
                                        Case "DimensioneBuffer"
                                            xmlconf.Read()
                                            dimBufferCirc = xmlconf.Value
                                        Case "NumeroComandi"
                                            xmlconf.Read()
                                            nComandi = xmlconf.Value
                                    End Select

                                    xmlconf.Read()
                                End If

                            End While

                        Case "Focale"

                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Focale")
                                xmlconf.Read()
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name
                                        Case "Kmm2BitXY"
                                            xmlconf.Read()
                                            Kmm2BitXY = xmlconf.Value
                                        Case "DimensioneAreaLavoroXY"
                                            xmlconf.Read()
                                            DimensioneAreaLavoroXY = xmlconf.Value
                                        Case "Kmm2BitZ"
                                            xmlconf.Read()
                                            Kmm2BitZ = xmlconf.Value
                                        Case "InvertiX"
                                            xmlconf.Read()
                                            InvertiX = xmlconf.Value
                                        Case "InvertiY"
                                            xmlconf.Read()
                                            InvertiY = xmlconf.Value
                                        Case "InvertiZ"
                                            xmlconf.Read()
                                            InvertiZ = xmlconf.Value
                                        Case "GuadagnoX"
                                            xmlconf.Read()
                                            GuadagnoX = xmlconf.Value
                                        Case "GuadagnoY"
                                            xmlconf.Read()
                                            GuadagnoY = xmlconf.Value
                                        Case "GuadagnoZ"
                                            xmlconf.Read()
                                            GuadagnoZ = xmlconf.Value
                                        Case "Rotazione"
                                            xmlconf.Read()
                                            Rotazione = xmlconf.Value

                                    End Select

                                    xmlconf.Read()
                                End If

                            End While
                        Case "Grafica"

                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Grafica")
                                xmlconf.Read()
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name
                                        Case "ColoreAssi"
                                            xmlconf.Read()
                                            ' Colour names saved from Color.Name go back through
                                            ' ColoreDaNome, which accepts both a known colour name
                                            ' and a hex ARGB string.
                                            ColoreAssi = ColoreDaNome(xmlconf.Value)
                                        Case "ColoreBboxObjSel"
                                            xmlconf.Read()
                                            ColoreBboxObjSel = ColoreDaNome(xmlconf.Value)
                                        Case "ColoreBboxObj"
                                            xmlconf.Read()
                                            ColoreBboxObj = ColoreDaNome(xmlconf.Value)
                                        Case "ColoreObjAngoli"
                                            xmlconf.Read()
                                            ColoreObjAngoli = ColoreDaNome(xmlconf.Value)
                                        Case "Kmm2Pix"
                                            xmlconf.Read()
                                            Kmm2Pix = xmlconf.Value
                                        Case "Kzoom"
                                            xmlconf.Read()
                                            _Kzoom = xmlconf.Value
                                        Case "PassoAssi"
                                            xmlconf.Read()
                                            _PassoAssi = xmlconf.Value

                                    End Select

                                    xmlconf.Read()
                                End If

                            End While

                        Case "Laser"

                            ' Unlike the other sections, the Laser loop has no Read after its
                            ' Select. After a leaf value the cursor stays on the text node, and
                            ' the next pass moves it onto the child's end tag, which does not stop
                            ' the loop because its name is not Laser. After a nested speed or
                            ' raster element, the inner loop leaves the cursor on that element's
                            ' end tag, which this test likewise passes over.
                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Laser")
                                xmlconf.Read()
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name

                                        Case "DefaultLaserTick"
                                            xmlconf.Read()
                                            DefaultLaserTick = xmlconf.Value
                                        Case "LaserOnDelay1000"
                                            xmlconf.Read()
                                            Me.DefaultLaserOnDelay(1000) = xmlconf.Value
                                        Case "DefaultlaserOnPendenza"
                                            xmlconf.Read()
                                            DefaultLaserOnPendenza = xmlconf.Value
                                        Case "LaserOffDelay1000"
                                            xmlconf.Read()
                                            Me.DefaultLaserOffDelay(1000) = xmlconf.Value
                                        Case "DefaultlaserOffPendenza"
                                            xmlconf.Read()
                                            DefaultLaserOffPendenza = xmlconf.Value
                                        Case "DefaultFPKposition"
                                            xmlconf.Read()
                                            DefaultFPKposition = xmlconf.Value
                                        Case "DefaultFPKDuration"
                                            xmlconf.Read()
                                            DefaultFPKDuration = xmlconf.Value

                                        Case "DefaultLaserEnableDelay"
                                            xmlconf.Read()
                                            DefaultLaserEnableDelay = xmlconf.Value
                                        Case "DefaultLaserEnableTimeout"
                                            xmlconf.Read()
                                            DefaultLaserEnableTimeout = xmlconf.Value
                                        Case "DefaultLaserModDelay"
                                            xmlconf.Read()
                                            DefaultLaserModDelay = xmlconf.Value
                                        Case "DefaultJDelay"
                                            xmlconf.Read()
                                            DefaultJDelay = xmlconf.Value
                                        Case "DefaultMDelay"
                                            xmlconf.Read()
                                            DefaultMDelay = xmlconf.Value
                                        Case "DefaultPolygonDelay"
                                            xmlconf.Read()
                                            DefaultPolygonDelay = xmlconf.Value

                                        Case "DefaultVariPolygonDelay"
                                            xmlconf.Read()
                                            DefaultVariPolygonDelay = xmlconf.Value
                                        Case "DefaultPotenza"
                                            xmlconf.Read()
                                            DefaultPotenza = xmlconf.Value
                                        Case "DefaultPeriodo"
                                            xmlconf.Read()
                                            DefaultPeriodo = xmlconf.Value
                                        Case "DefaultPotenza"
                                            xmlconf.Read()
                                            DefaultPotenza = xmlconf.Value
                                        Case "DutyPreionizzazione"
                                            xmlconf.Read()
                                            DutyPreionizzazione = xmlconf.Value
                                        Case "PeriodoPreionizzazione"
                                            xmlconf.Read()
                                            PeriodoPreionizzazione = xmlconf.Value
                                        Case "PeriodoMinimo"
                                            xmlconf.Read()
                                            PeriodoMinimo = xmlconf.Value
                                        Case "PeriodoMassimo"
                                            xmlconf.Read()
                                            PeriodoMassimo = xmlconf.Value
                                        Case "DutyMassimo"
                                            xmlconf.Read()
                                            DutyMassimo = xmlconf.Value
                                        Case "PipelineDelay"
                                            xmlconf.Read()
                                            DefaultPipelineDelay = xmlconf.Value
                                        Case "DefaultVelocitaJump"
                                            ' _DefVelocitaJump is replaced by a new
                                            ' DS4Velocita(10, 10) before the children are read,
                                            ' and StepTime and StepSize are then set through
                                            ' DefaultVelocitaJump. A child missing from the file
                                            ' leaves whatever that property holds for it.
                                            _DefVelocitaJump = New DS4Velocita(10, 10)
                                            ' Entered on the DefaultVelocitaJump start tag, the
                                            ' inner loop ends on its end tag, and the two children
                                            ' may appear in either order.
                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "DefaultVelocitaJump")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "StepTime"
                                                            xmlconf.Read()
                                                            DefaultVelocitaJump.StepTime = xmlconf.Value
                                                        Case "StepSize"
                                                            xmlconf.Read()
                                                            DefaultVelocitaJump.StepSize = xmlconf.Value
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While
                                        Case "DefaultVelocitaMark"
                                            ' Same pattern as the jump speed, with a new
                                            ' DS4Velocita(10, 10) in _DefVelocitaMark.
                                            _DefVelocitaMark = New DS4Velocita(10, 10)
                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "DefaultVelocitaMark")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "StepTime"
                                                            xmlconf.Read()
                                                            DefaultVelocitaMark.StepTime = xmlconf.Value
                                                        Case "StepSize"
                                                            xmlconf.Read()
                                                            DefaultVelocitaMark.StepSize = xmlconf.Value
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While

                                        Case "DefaultVelocitaIngombro"
                                            ' Same pattern again for the speed held in
                                            ' _DefVelocitaIngombro.
                                            _DefVelocitaIngombro = New DS4Velocita(10, 10)
                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "DefaultVelocitaIngombro")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "StepTime"
                                                            xmlconf.Read()
                                                            DefaultVelocitaIngombro.StepTime = xmlconf.Value
                                                        Case "StepSize"
                                                            xmlconf.Read()
                                                            DefaultVelocitaIngombro.StepSize = xmlconf.Value
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While
                                        ' No new object is created for the raster section; its two
                                        ' values are assigned straight to DefaultPixelAcc and
                                        ' DefaultRitardoRitornoAcapo.
                                        Case "DefaultRaster"
                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "DefaultRaster")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "PixelAccelerazione"
                                                            xmlconf.Read()
                                                            DefaultPixelAcc = xmlconf.Value
                                                        Case "RitardoRitornoAcapo"
                                                            xmlconf.Read()
                                                            DefaultRitardoRitornoAcapo = xmlconf.Value
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While

                                        ' InterlockConfig is a plain leaf inside Laser, read like
                                        ' the delays above.
                                        Case "InterlockConfig"

                                            xmlconf.Read()
                                            InterlockConfig = xmlconf.Value

                                    End Select
                                End If

                            End While
                        ' Only elements named Input and Output are acted on in this section;
                        ' anything else inside it is passed over.
                        Case "IOMapping"

                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "IOMapping")
                                xmlconf.Read()
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name
                                        Case "Input"
                                            ' Numero has to be read while the cursor is still on
                                            ' the Input start tag, because the following Reads
                                            ' move off the element and its attributes. Its text is
                                            ' converted to an integer index, and a number outside
                                            ' _Input's bounds throws.
                                            PortNo = xmlconf.Item("Numero")
                                            ' The slot gets a new DS4InputSignal, so nothing of
                                            ' the earlier entry at that index is carried over.
                                            _Input(PortNo) = New DS4InputSignal

                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Input")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "EC1000Signal"
                                                            xmlconf.Read()
                                                            ' Enum.Parse matches the saved name
                                                            ' case-sensitively, also accepts a numeric string,
                                                            ' and throws for a name the enum does not define.
                                                            ' Its Object result is converted to the field's type
                                                            ' implicitly.
                                                            _Input(PortNo).EC1000Signal = [Enum].Parse(GetType(DS4EC1000InputSignal), xmlconf.Value)
                                                        Case "Funzione"
                                                            xmlconf.Read()
                                                            _Input(PortNo).Funzione = [Enum].Parse(GetType(SegnaliInput), xmlconf.Value)
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While

                                        Case "Output"
                                            ' Outputs follow the input layout: the Numero index
                                            ' picks a slot in _Output, which is replaced by a new
                                            ' DS4OutputSignal before its two enum values are
                                            ' parsed.
                                            PortNo = xmlconf.Item("Numero")
                                            _Output(PortNo) = New DS4OutputSignal
                                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "Output")
                                                xmlconf.Read()
                                                If xmlconf.NodeType = XmlNodeType.Element Then
                                                    Select Case xmlconf.Name

                                                        Case "EC1000Signal"
                                                            xmlconf.Read()
                                                            _Output(PortNo).EC1000Signal = [Enum].Parse(GetType(DS4EC1000OutputSignal), xmlconf.Value)
                                                        Case "Funzione"
                                                            xmlconf.Read()
                                                            _Output(PortNo).Funzione = [Enum].Parse(GetType(SegnaliOutput), xmlconf.Value)
                                                    End Select
                                                    xmlconf.Read()
                                                End If

                                            End While
                                    End Select
                                End If


                            End While

                        Case "ConfigurazioneMacchina"

                            ' The machine start settings are parsed by name back into the
                            ' TipoSegnale and ModoStart enums, under the same Enum.Parse rules as
                            ' the I/O mapping.
                            While Not (xmlconf.NodeType = XmlNodeType.EndElement And xmlconf.Name = "ConfigurazioneMacchina")
                                xmlconf.Read()
                                If xmlconf.NodeType = XmlNodeType.Element Then
                                    Select Case xmlconf.Name
                                        Case "TriggerStart"
                                            xmlconf.Read()
                                            TriggerDiStart = [Enum].Parse(GetType(TipoSegnale), xmlconf.Value)
                                        Case "ModalitaStart"
                                            xmlconf.Read()
                                            ModalitaStart = [Enum].Parse(GetType(ModoStart), xmlconf.Value)
                                    End Select
                                    xmlconf.Read()
                                End If

                            End While
                    End Select
            End Select

        Loop

        ' The reader is closed whether the whole file was read or a value failed. The version check
        ' also closes it itself before throwing.
        Finally
        xmlconf.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Turns a string saved from Color.Name back into a Color. For example, a colour built from
    ''' ARGB FF102030 has the Name ff102030, which is not a known colour name. It parses as
    ''' hexadecimal to the Integer &amp;HFF102030, and FromArgb gives alpha 255, red 16, green 32,
    ''' blue 48.
    ''' </summary>
    Private Function ColoreDaNome(ByVal Nome As String) As Color
        Dim argb As Integer
        ' Known names are tried first, so Red stays the named colour, and only a string that is
        ' not a known name is tried as hex. An unknown name made only of hex digits, such as abc,
        ' is therefore read as the number &HABC, giving alpha 0, red 0, green 10, blue 188.
        If Not Color.FromName(Nome).IsKnownColor AndAlso Integer.TryParse(Nome, Globalization.NumberStyles.HexNumber, Nothing, argb) Then
            Return Color.FromArgb(argb)
        End If
        ' Reached for known names and for strings that are neither a known name nor valid
        ' hexadecimal.
        Return Color.FromName(Nome)
    End Function

#End Region


#Region "Laser da UC" 'Parametri laser non ancora stabiliti

    ''' <summary>
    ''' Stores any value as given, without comparing it with PeriodoMassimo; SaveConfig writes it
    ''' under Laser and LoadConfig assigns it back through this setter.
    ''' </summary>
    Public Property PeriodoMinimo() As Double 'uS
        Get
            Return _PeriodoMinimo
        End Get
        Set(ByVal value As Double)
            _PeriodoMinimo = value
        End Set
    End Property

    ''' <summary>
    ''' The same pass-through for the upper bound in _PeriodoMassimo, also saved and restored in the
    ''' Laser section.
    ''' </summary>
    Public Property PeriodoMassimo() As Double 'uS
        Get
            Return _PeriodoMassimo
        End Get
        Set(ByVal value As Double)
            _PeriodoMassimo = value
        End Set
    End Property

#End Region

End Class
