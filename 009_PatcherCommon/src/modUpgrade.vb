Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Public Module modUpgrade

    Private Const SOFTWARE_DALNELIO_KEY = "SOFTWARE\DALNELIO"
    Private Const K3000_PRODUCT_KEY = "1398"

    Private Const PROD_DEMO As Short = 1
    Private Const PROD_READ As Short = 2
    Private Const PROD_COLOR As Short = 3
    Private Const PROD_NET As Short = 4
    Private Const PROD_WEB As Short = 5
    Private Const PROD_USB As Short = 6
    Private Const PROD_V14FLEX As Short = 7

    Private Const DEMO_POSITIVE As Integer = 13579135
    Private Const DEMO_NEGATIVE As Integer = 24680246
    Private Const READ_POSITIVE As Integer = 12457801
    Private Const READ_NEGATIVE As Integer = 23568912
    Private Const COLOR_POSITIVE As Integer = 34561234
    Private Const COLOR_NEGATIVE As Integer = 45672345
    Private Const NET_POSITIVE As Integer = 80246802
    Private Const NET_NEGATIVE As Integer = 91357913
    Private Const WEB_POSITIVE As Integer = 42082086
    Private Const WEB_NEGATIVE As Integer = 53193197
    Private Const USB_POSITIVE As Integer = 26048260
    Private Const USB_NEGATIVE As Integer = 15937159
    Private Const V14FLEX_POSITIVE As Integer = 14703692
    Private Const V14FLEX_NEGATIVE As Integer = 96307418

    Private Const DEMO_KEY As String = "EnvironUse"
    Private Const READ_KEY As String = "EnvironLog"
    Private Const COLOR_KEY As String = "EnvironMap"
    Private Const NET_CLIENT_KEY As String = "EnvironNode"
    Private Const WEB_KEY As String = "EnvironSet"
    Private Const USB_KEY As String = "EnvironKey"
    Private Const V14FLEX_KEY As String = "EnvironVBLM"
    Private Const hklm As String = "HKEY_LOCAL_MACHINE"

    Private Sub StampNonDemo()
        On Error Resume Next

        Dim keyPath As String = hklm & "\" & SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY

        Registry.SetValue(keyPath, "dv", 672744326, RegistryValueKind.DWord)

    End Sub

    Private Sub AllowModernUI()
        On Error Resume Next

        Dim keyPath As String = hklm & "\SOFTWARE\DALNELIO\Welnemex 3000\Installed"

        Registry.SetValue(keyPath, "NewUiIsAvailable", 1, RegistryValueKind.DWord)
    End Sub

    '------------------------------------------------------------------------------
    'Name: EncryptValue
    '------------------------------------------------------------------------------
    'Description: Given an interger value xor the date.
    'Inputs: Interger
    'Outputs: Interger
    '------------------------------------------------------------------------------
    Public Function EncryptValue(ByVal nValue As Integer) As Integer
        On Error Resume Next

        Dim vRetVal As Integer
        Dim sVer As String
        Const VER_KEY As String = "InstallDateTime"

        sVer = GetRegistrySettingQuiet("Software\DALNELIO", VER_KEY, "1225453015")
        Dim nInstDate, nYr, nMn, nTime, nHr, nMin, nSec As String
        nInstDate = Piece(sVer, " ", 1)
        nYr = Piece(nInstDate, "/", 1)
        nMn = Piece(nInstDate, "/", 2)
        nTime = Piece(sVer, " ", 2)
        nHr = Piece(nTime, ":", 1)
        nMin = Piece(nTime, ":", 2)
        nSec = Piece(nTime, ":", 3)
        sVer = nYr & nMn & nSec & nMin & nHr

        vRetVal = CInt(sVer) Xor nValue
        Return vRetVal
    End Function

    '------------------------------------------------------------------------------
    'Name: Piece
    '------------------------------------------------------------------------------
    'Description: Returns a given element of a string separated by some delineator.
    'Inputs: String To Search, Delineator, Piece Num to find
    'Outputs: String
    '------------------------------------------------------------------------------
    Public Function Piece(ByVal ParseString As String, ByRef PieceDelimeter As String, ByRef PieceNum As Integer) As String
        'Retrieves an element from a string separated by some delineator, similar to PICKS
        'MVBASIC function! All parameters are required. Note that the PieceNum parameter
        'is 1-based, i.e. use 1 to get the first element.
        On Error GoTo OnError

        Dim nDelimPosA As Integer = 0, nDelimPosB As Integer = 0, nFirstDelim As Integer = 0
        'nDelimPosA and B store the starting position of the first and second
        'delimiters to be examined to see if the pieceNumth element is located
        'between them. FirstDelim denotes one less than the highest piece number
        'discovered so far. Note that initializing to zero does not denote no
        'first delimiter because the string could begin with a delimiter!
        Dim i As Integer, nFoundDelims As Integer = 0, sRetVal As String = ""
        'k stores the number of delimiters found while searching for an element
        'in the string.

        ' First pass looks for Pieces
        For i = 1 To PieceNum
            nDelimPosB = InStr(nDelimPosA + 1, ParseString, PieceDelimeter)
            If i = PieceNum Then
                nFirstDelim = nDelimPosB
                Exit For        'We found all of the delimeters needed
            Else
                nFoundDelims += 1
                nDelimPosA = nDelimPosB
                If nDelimPosA < 1 Then Exit For 'The string ran out before we found
                ' the delimiter, so the piece is not here.
            End If
        Next i

        If nDelimPosA < 1 And nFirstDelim < 1 Then
            If PieceNum = 1 Then
                Piece = ParseString
            Else
                Piece = ""
            End If
            Exit Function
        End If

        ' Second pass, check for Subpieces
        If nDelimPosA < 1 And nFirstDelim >= 1 Then
            sRetVal = Left(ParseString, nFirstDelim - 1)
        ElseIf nDelimPosA >= 1 And nFirstDelim < 1 Then
            If PieceNum > nFoundDelims + 1 Then  'Out of bounds!
                Piece = ""
                Exit Function
            Else
                'Return the rest of the string.
                sRetVal = Right(ParseString, Len(ParseString) - nDelimPosA)
            End If
        ElseIf nDelimPosA >= 1 And nFirstDelim >= 1 Then
            sRetVal = Mid(ParseString, nDelimPosA + 1, nFirstDelim - nDelimPosA - 1)
        End If
        Piece = sRetVal
        Exit Function

OnError:
        Resume Next
    End Function

    '------------------------------------------------------------------------------
    'Name: RegistrySaysDemoVersion
    '------------------------------------------------------------------------------
    'Description: Determines if the Demo version of FS needs to be run.
    'Inputs: None
    'Outputs: Bool
    '------------------------------------------------------------------------------
    Public Function RegistrySaysDemoVersion() As Boolean
        On Error Resume Next
        Dim bRetVal As Boolean
        bRetVal = True

        ' Non-demo if key equals D_N
        If GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, DEMO_KEY, EncryptValue(DEMO_POSITIVE)) = EncryptValue(DEMO_NEGATIVE) Then
            bRetVal = False
        End If
        Return bRetVal
    End Function

    '------------------------------------------------------------------------------
    'Name: RegistrySaysNetworkClient
    '------------------------------------------------------------------------------
    'Description: A Boolean function that returns True if the Network Client key is set.
    'Inputs: None
    'Outputs: Bool
    '------------------------------------------------------------------------------
    Public Function RegistrySaysNetworkClient() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, NET_CLIENT_KEY, EncryptValue(NET_NEGATIVE)) = EncryptValue(NET_POSITIVE))
    End Function

    Public Function RegistrySaysWebClient() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, WEB_KEY, EncryptValue(WEB_NEGATIVE)) = EncryptValue(WEB_POSITIVE))
    End Function

    Public Function RegistrySaysUSBClient() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, USB_KEY, EncryptValue(USB_NEGATIVE)) = EncryptValue(USB_POSITIVE))
    End Function

    Public Function RegistrySaysV14FlexClient() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, V14FLEX_KEY, EncryptValue(V14FLEX_NEGATIVE)) = EncryptValue(V14FLEX_POSITIVE))
    End Function

    Public Function RegistrySaysRead() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, READ_KEY, EncryptValue(READ_NEGATIVE)) = EncryptValue(READ_POSITIVE))
    End Function

    Public Function RegistrySaysColor() As Boolean
        On Error Resume Next
        Return (GetRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, COLOR_KEY, EncryptValue(COLOR_NEGATIVE)) = EncryptValue(COLOR_POSITIVE))
    End Function

    Private Sub SetProductControlKey(nKeyID As Short, nKeyEnabled As Boolean)
        On Error Resume Next
        Select Case nKeyID
            Case PROD_DEMO
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, DEMO_KEY, CStr(EncryptValue(DEMO_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, DEMO_KEY, CStr(EncryptValue(DEMO_NEGATIVE)))
                End If
            Case PROD_READ
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, READ_KEY, CStr(EncryptValue(READ_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, READ_KEY, CStr(EncryptValue(READ_NEGATIVE)))
                End If
            Case PROD_COLOR
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, COLOR_KEY, CStr(EncryptValue(COLOR_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, COLOR_KEY, CStr(EncryptValue(COLOR_NEGATIVE)))
                End If
            Case PROD_NET
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, NET_CLIENT_KEY, CStr(EncryptValue(NET_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, NET_CLIENT_KEY, CStr(EncryptValue(NET_NEGATIVE)))
                End If
            Case PROD_WEB
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, WEB_KEY, CStr(EncryptValue(WEB_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, WEB_KEY, CStr(EncryptValue(WEB_NEGATIVE)))
                End If
            Case PROD_USB
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, USB_KEY, CStr(EncryptValue(USB_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, USB_KEY, CStr(EncryptValue(USB_NEGATIVE)))
                End If
            Case PROD_V14FLEX
                If nKeyEnabled Then
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, V14FLEX_KEY, CStr(EncryptValue(V14FLEX_POSITIVE)))
                Else
                    SaveRegistrySettingQuiet(SOFTWARE_DALNELIO_KEY & "\" & K3000_PRODUCT_KEY, V14FLEX_KEY, CStr(EncryptValue(V14FLEX_NEGATIVE)))
                End If
        End Select
        Exit Sub

    End Sub

    '------------------------------------------------------------------------------
    'Name: GetRegistrySettingQuiet
    '------------------------------------------------------------------------------
    'Description: Provides a fault tolerant way to retrieve specific Win Reg settings.
    ' Returns the value of the specified reg key or the specified default value (default to "")
    ' This version ignores whether the reg exists or not.
    'Inputs: Strings: Key Location, Value Name.  Optional Default value (object type)
    '------------------------------------------------------------------------------
    Public Function GetRegistrySettingQuiet(ByVal KeyLocation As String, ByVal valueName As String, Optional ByVal DefaultValue As Object = Nothing) As String
        On Error GoTo Bail
        Dim keyValue As String, rootLocation As String
        rootLocation = hklm & "\" & KeyLocation
        keyValue = CStr(Registry.GetValue(rootLocation, valueName, DefaultValue))
        Return keyValue
Bail:
        On Error Resume Next  'Just bail if anything goes wrong.
        If Not IsNothing(DefaultValue) Then Return CStr(DefaultValue)
        Return ""
    End Function

    '------------------------------------------------------------------------------
    'Name: SaveRegistrySettingQuiet
    '------------------------------------------------------------------------------
    'Description: Provides a fault tolerant way to save a specific win reg key.
    ' Does not check prior existence of the key or value name.
    'Inputs: Strings: Key Location, Value Name, value.
    '------------------------------------------------------------------------------
    Public Function SaveRegistrySettingQuiet(ByVal KeyLocation As String, ByVal valueName As String, ByVal valueValue As String) As Boolean
        On Error GoTo Problem
        Dim rootLocation As String
        rootLocation = hklm & "\" & KeyLocation
        Registry.SetValue(rootLocation, valueName, valueValue, RegistryValueKind.String)
        Return True
Problem:
        Return False
    End Function

    '------------------------------------------------------------------------------
    'Name: FormatProductVersion
    '------------------------------------------------------------------------------
    'Description: Given a  major and minor version and a trial flat, return the formatted K1000 product version string.
    'Inputs: Strings: Major Version, Minor Version, Bool Is Trial
    '------------------------------------------------------------------------------
    Public Function FormatProductVersion(ByVal major As String, ByVal minor As String, Optional isTrial As Boolean = False) As String
        Dim formattedProductVersion As String = String.Empty

        If isTrial Then formattedProductVersion = "Trial "

        Return String.Format("{0}{1}.{2}", formattedProductVersion, major, minor)
    End Function

    '------------------------------------------------------------------------------
    'Name: GetLanguageAbbreviation
    '------------------------------------------------------------------------------
    'Description: Given a patch type (French or Dutch) return the language abbreviation (NL or FR)
    'Inputs: String: Patch Type
    '------------------------------------------------------------------------------
    Public Function GetLanguageAbbreviation(ByVal patchType As String) As String
        Dim languageAbbreviation As String
        languageAbbreviation = String.Empty

        Select Case patchType
            Case "Dutch"
                languageAbbreviation = "NL"
            Case "French"
                languageAbbreviation = "FR"
        End Select

        Return languageAbbreviation
    End Function

End Module
