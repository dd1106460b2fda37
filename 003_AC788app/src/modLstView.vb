Option Strict Off
Option Explicit On

''' <summary>
''' STANDARD is 0 and NOACTIVE is 1 implicitly. The explicit values continue that sequence from
''' 2.
''' </summary>
Public Enum LSTITEM
    STANDARD
    NOACTIVE
    STANDARD_RADIO = 2 'for Radio button List
    NOACTIVE_RADIO = 3
    STANDARD_SUPPLEMENTARE = 4
    NOACTIVE_SUPPLEMENTARE = 5
    MAGNIFY = 6
    CHANGEDES1 = 7
End Enum

''' <summary>
''' One row of a list control. The magnify flag and itemtype describe how the row is drawn.
''' </summary>
Public Structure UDT_LSTCOLITEM 'Tipo per definire informazioni sugli item (ListBox Control)
    Dim des As String
    Dim dat As String
    Dim app As String
    ''' <summary>
    ''' Long here is 64-bit.
    ''' </summary>
    Dim intdat As Long
    Dim itemtype As LSTITEM
    Dim magnify As Boolean
    Dim des1 As String  'Utile per gestire secondo campo in Richtextbox
    Dim dat1 As String
    Dim dat2 As String
    Dim des2 As String
    Dim iitemModify As Boolean
    Dim itypeModify As Boolean
    Dim imagnifyModify As Boolean
    Dim itagd As Integer    'Id Numerico del menu per semplificare il cambio del valore dell'etichetta nella Voce di menu (tagd = Self.FrameMenu(longIndex))
End Structure
