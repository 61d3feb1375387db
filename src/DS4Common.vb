' Declares three shared public enumerations: result codes, quarter-turn values and object kinds.
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Values skip numbers such as 6, 7 and 18, so a converted integer may match no member.
''' </summary>
Public Enum APIresponse
    Success = 0
    Error_AccessDenied = 1
    Error_Communications = 2
    Error_NotConnected = 3
    Error_IllegalClientId = 4
    Error_InvalidPersistState = 5
    Error_ServerNameNotFound = 8
    Error_InvalidParameter = 9
    Error_Network = 10
    Error_DataNotFound = 11
    Error_PathNotFound = 12
    Error_Access = 13
    Error_LocalAccess = 14
    Error_DataUnknown = 15
    Error_EventHandling = 16
    Error_NotAvailable = 17
    Error_Aborting = 19
    Error_Aborted = 20
    Error_Exception = 23
    Error_Timeout = 24
    Error_NoData = 25
    Error_DataExists = 26
    Error_RemoteAccess = 28
    Error_StateError = 29
    Error_BufferFull = 31
End Enum

''' <summary>
''' Each value equals the number in its member's name, so an Integer cast yields that number
''' directly.
''' </summary>
Public Enum MOTFdirezione
    _0 = 0
    _90 = 90
    _180 = 180
    _270 = 270
End Enum


''' <summary>
''' Nessuno is zero, so it is the default of an unassigned field of this type.
''' </summary>
Public Enum TipoOggetto
    Nessuno = 0
    Vettoriale = 1
    Raster = 2
    Testo = 3
    BigRaster = 4
End Enum
