' Declares the recoocra.dll recognition API: status codes, engine parameter ids, a rectangle
' layout and the session functions. OCRA_Init hands back a session handle, which OCRA_Read, the
' result queries and OCRA_SetParameter take, and OCRA_Done releases it; each function returns an
' Integer status where OCRA_OK means success.
Namespace OCRADemo
Public Class OCRADemo

    ''' <summary>
    ''' The marshalled layout follows declaration order, so reordering these fields changes which
    ''' coordinate each written value lands in.
    ''' </summary>
    Public Structure Rect
        Public Top As Integer
        Public Left As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Zero is success and each failure is a distinct negative value; Form1 shows the raw number
    ''' when a read fails.
    ''' </summary>
    Public Const OCRA_OK = 0
    Public Const OCRA_NOMEM = -1
    Public Const OCRA_NORESOURCE = -2
    Public Const OCRA_INVALIDHANDLE = -3
    Public Const OCRA_INVALIDDIB = -4
    Public Const OCRA_INVALIDLINE = -5
    Public Const OCRA_INVALIDPARAMETER = -6

    ' OCRA engine parameters
    Public Const OCRAPARAM_RECOGNIZESPACE = 1
    ''' <summary>
    ''' Ids passed as ParameterID to OCRA_SetParameter, which takes each setting's value as an
    ''' Integer.
    ''' </summary>
    Public Const OCRAPARAM_SPACEWIDTH = 2
    Public Const OCRAPARAM_CHARMINW = 3
    Public Const OCRAPARAM_CHARMINH = 4
    Public Const OCRAPARAM_CHARMAXW = 5
    Public Const OCRAPARAM_CHARMAXH = 6
    Public Const OCRAPARAM_NOISESIZE = 7
    Public Const OCRAPARAM_MINUSMINW = 8
    Public Const OCRAPARAM_MINUSMINH = 9
    Public Const OCRAPARAM_MINUSMAXW = 10
    Public Const OCRAPARAM_MINUSMAXH = 11
    Public Const OCRAPARAM_TECHNOLOGY = 12
    Public Const OCRAPARAM_MAXRETRIES = 13

    ''' <summary>
    ''' A Declare without a character set marshals Name and Key as ANSI strings; the new session
    ''' handle is written back through SessionHandle.
    ''' </summary>
    Declare Function OCRA_Init Lib "recoocra.dll" Alias "OCRA_Init" (ByVal Name As String, _
                                                                     ByVal Key As String, _
                                                                     ByRef SessionHandle As Integer) As Integer

    Declare Function OCRA_Done Lib "recoocra.dll" Alias "OCRA_Done" (ByVal Session As Integer) As Integer

    ''' <summary>
    ''' DIB is a global memory handle carried as a 32-bit Integer; SingleLine is a byte flag, and
    ''' Form1 passes 0.
    ''' </summary>
    Declare Function OCRA_Read Lib "recoocra.dll" (ByVal Session As Integer, _
                                                                  ByVal DIB As Integer, _
                                                                  ByVal SingleLine As Byte) As Integer

    Declare Function OCRA_ResultLinesCount Lib "recoocra.dll" (ByVal Session As Integer, _
                                                               ByRef Count As Integer) As Integer

    Declare Function OCRA_ResultLineLength Lib "recoocra.dll" (ByVal Session As Integer, _
                                                               ByVal LineIndex As Integer, _
                                                               ByRef Count As Integer) As Integer

    ''' <summary>
    ''' A StringBuilder is marshalled as a writable buffer, so its capacity has to cover the line;
    ''' Form1 allocates 65536 characters.
    ''' </summary>
    Declare Function OCRA_ResultLineChars Lib "recoocra.dll" (ByVal Session As Integer, _
                                                               ByVal LineIndex As Integer, _
                                                               ByVal Buffer As System.Text.StringBuilder) As Integer

    ''' <summary>
    ''' ByRef Single here and ByRef Rect below take the first element of a caller's array so the
    ''' call can write consecutive entries; Form1 reads CharCount entries from conf, so the array
    ''' must be at least that long.
    ''' </summary>
    Declare Function OCRA_ResultLineConfidences Lib "recoocra.dll" (ByVal Session As Integer, _
                                                               ByVal LineIndex As Integer, _
                                                               ByRef Buffer As Single) As Integer

    Declare Function OCRA_ResultLineRects Lib "recoocra.dll" (ByVal Session As Integer, _
                                                               ByVal LineIndex As Integer, _
                                                               ByRef Buffer As Rect) As Integer


    Declare Function OCRA_SetParameter Lib "recoocra.dll" (ByVal Session As Integer, _
                                        ByVal ParameterID As Integer, _
                                        ByVal ParameterValue As Integer) As Integer


End Class
End Namespace
