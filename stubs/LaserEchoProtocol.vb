' Stand-in for the remote command protocol's codes (LaserEchoProtocol), whose library is not
' here. The numbers are this stand-in's own; the README sets out the protocol.
Namespace LaserEchoProtocol
    Public Enum CmdCode
        CreazioneNuovoJOB = 1
        CaricamentoJOB = 2
        AddLayer = 3
        Esecuzione = 4
        Reset = 5
        Echo = 6
    End Enum
End Namespace
