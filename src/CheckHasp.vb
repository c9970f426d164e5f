Public Class CheckHasp
    Dim setfile As String
    Dim batchCode As String

    Dim hasp As New SentinelLDK
    Const dateLength As Integer = 8

    'enomer for valid bkode for FENSABEX
    Enum fensabexBatchCode
        DEMOWA
        MYTZK
        BARDC
        OQOGY
    End Enum

    Enum CheckHaspError
        'pas error
        OK = 0
        'kod DEMO
        ForTrial = 1
        'blad ladowania pliku konfiguracyjnego
        ConfigErr
        'blad logowania do dongla
        LoginErr
        'blad odcztu daty
        ReadErr
        'blad odczytu RTC
        RtcErr
        'wygasl pobyt
        Expired = 10
    End Enum

    Public Sub New()
        'ustawienie sciezki do pliku konfiguracyjnego
        setfile = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "settings.config")
    End Sub

    Private Enum FlgFENSABEX
        outsideFENSABEX
        FENSABEX
    End Enum

    Public Function CheckHasp(ByVal progNo As Integer, ByVal size As Integer, Optional ByVal bCode As String = "DEMOWA") As CheckHaspError

        'sprawdzenie czy istnieje plik konfiguracyjny
        'gdy nie istneije ustawien domyslnie na DEMO
        Dim rezLogin As Aladdin.HASP.HaspStatus
        If System.IO.File.Exists(setfile) <> True Then
            batchCode = bCode
        Else
            'w pozostalych przyadkach odczytanie pliku ustawieniowego
            If ReadConfig() = FlgFENSABEX.FENSABEX Then
                'gdy FENSABEX zakonczenie wykonywania
                Return CheckHaspError.OK
            End If
        End If


        'miejsce gdy oczytanie kodu i ustawienie na fensabex
        hasp = New SentinelLDK

        'zalogowanie sie do dongla
        rezLogin = hasp.CheckHaspLogin(batchCode, progNo)
        Dim msg As String
        msg = (SentinelLDK.HaspMessage.GetHaspMessage(rezLogin) + Space(1) + "(" + CStr(rezLogin.GetHashCode()) + ")")
        Select Case rezLogin
            'gdy poprawne logowanie wychodzi z procedury komuniakatu nie ma
            Case Aladdin.HASP.HaspStatus.StatusOk
                'gdy ok kontynuja sprawdzanie
            Case Aladdin.HASP.HaspStatus.TooManyOpenFeatures, Aladdin.HASP.HaspStatus.HaspNotFound, Aladdin.HASP.HaspStatus.DriverTooOld, Aladdin.HASP.HaspStatus.DriverNotFound, Aladdin.HASP.HaspStatus.InvalidVendorCode, Aladdin.HASP.HaspStatus.TerminalServiceDetected, Aladdin.HASP.HaspStatus.FeatureTypeNotImplemented, Aladdin.HASP.HaspStatus.FeatureNotFound, Aladdin.HASP.HaspStatus.LocalCommErr, Aladdin.HASP.HaspStatus.UnknownVcode, Aladdin.HASP.HaspStatus.TooManyUsers
                MsgBox(msg, MsgBoxStyle.Exclamation)
                Return CheckHaspError.ForTrial
            Case Else
                'blad logowania
                MsgBox(msg, MsgBoxStyle.Critical)
                Return CheckHaspError.LoginErr
        End Select

        'proba odczytu daty
        Dim rez As Aladdin.HASP.HaspStatus
        Dim DateArr() As Integer
        DateArr = hasp.HaspFileRead(0, size, rez)
        'sprawdzneie rezulatu odczytu
        msg = (SentinelLDK.HaspMessage.GetHaspMessage(rez) + Space(1) + "(" + CStr(rez.GetHashCode()) + ")")
        Select Case rez
            Case Aladdin.HASP.HaspStatus.StatusOk
                For Each day As Integer In DateArr
                    'gdy -30 oznacza pusta tablice - zostanie otwarta aplikacja
                    If day = -30 Then Return CheckHaspError.OK
                Next
            Case Else
                'blad open file
                MsgBox(msg, MsgBoxStyle.Critical)
                Return CheckHaspError.ReadErr
        End Select

        'odcztanie daty o dlugosci dateLength znakow
        Dim wrStr As String = Nothing
        For i As Integer = 0 To dateLength - 1
            wrStr += DateArr(i).ToString()
        Next
        If wrStr = "99999999" Then Return CheckHaspError.OK

        'sparwdzenie daty
        Dim ConfigDate As New Date(wrStr.Substring(0, 4), wrStr.Substring(4, 2), wrStr.Substring(6, 2), 23, 59, 59) 'godina 23 59 odczytana data
        Dim ConfigUtcDate As Date = ConfigDate.ToUniversalTime  ' przeliczenie na czas UTC
        Dim rezRtc As Aladdin.HASP.HaspStatus
        Dim CurrUtcDate As Date = hasp.HaspGetRtc(rezRtc) 'odczyt z dongla RTC

        msg = (SentinelLDK.HaspMessage.GetHaspMessage(rezRtc) + Space(1) + "(" + CStr(rezRtc.GetHashCode()) + ")")
        Select Case rezRtc
            Case Aladdin.HASP.HaspStatus.StatusOk
                'gdy ok kontynuja sprawdzanie
            Case Aladdin.HASP.HaspStatus.NoTime
                'gdy jest uszkadzony zegar RTC korzysta z zehgara w komputerze
                CurrUtcDate = Date.UtcNow
                'gdy proba oodczytu nei powiodla sie
            Case Else
                MsgBox(msg, MsgBoxStyle.Critical)
                Return CheckHaspError.RtcErr
        End Select
        'porowanie dat
        'wygasla
        If ConfigUtcDate >= CurrUtcDate Then
            Return CheckHaspError.OK
        Else
            Return CheckHaspError.Expired
        End If

    End Function

    Public Function HaspLogout() As Integer
        Dim rez As Aladdin.HASP.HaspStatus = hasp.HaspLogout()
        'sprawdzenie czy zostal wylogowany
        Return rez.GetHashCode()
    End Function

    Private Function ReadConfig() As FlgFENSABEX
        Dim settingsMy As Settings
        Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(Settings))
        Dim fs As New System.IO.FileStream(setfile, IO.FileMode.Open, IO.FileAccess.Read)
        settingsMy = DirectCast(ser.Deserialize(fs), Settings)
        fs.Close()
        'odczyt batchcode
        batchCode = settingsMy.bCode
        Return CType(settingsMy.op, FlgFENSABEX)
    End Function

End Class
