' Wraps a Sentinel HASP protection key session: it logs in to one Feature with a vendor code, then
' reads protected memory, the key's clock and session info, and logs out. CheckHaspLogin must run
' first, because every other method uses the haspObj it creates. All methods write their result to
' the shared status field, so status always holds the outcome of the most recent call. The nested
' classes are lookup tables: one maps a bCode to a vendor code for login, the other maps a numeric
' status to English text.
Imports Aladdin.HASP
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Public Class SentinelHASP
    Dim feature As HaspFeature
    ''' <summary>
    ''' Created by CheckHaspLogin and reused by the read, clock, session-info and logout calls;
    ''' until a login has run it is Nothing.
    ''' </summary>
    Dim haspObj As Hasp
    ''' <summary>
    ''' Last status returned by any HASP call on this instance; HaspFileRead hands it back unchanged
    ''' when the file is not logged in.
    ''' </summary>
    Dim status As HaspStatus
    ''' <summary>
    ''' XML scope for GetSessionInfo that asks, under a hasp_info root, for each feature's id
    ''' attribute and its license element.
    ''' </summary>
    Dim format As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
       "<haspformat root=""hasp_info"">" & _
       "    <feature>" & _
       "        <attribute name=""id"" />" & _
       "        <element name=""license"" />" & _
       "    </feature>" & _
       "</haspformat>"

    ''' <summary>
    ''' ログイン
    ''' </summary>
    ''' <param name="bCode"></param>
    ''' <param name="progNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CheckHaspLogin(ByVal bCode As String, ByVal progNo As Integer) As HaspStatus

        'ベンダーコードの取得
        Dim vendorCode As String = VenderCode.GetVendorCode(bCode)

        ' ドングルのFeature Id
        feature = HaspFeature.FromFeature(progNo)
        ' Each login builds a new Hasp object for the requested Feature and replaces the one held
        ' before.
        haspObj = New Hasp(feature)
        ' ベンダーコード
        status = haspObj.Login(vendorCode)

        Return status
    End Function

    ''' <summary>
    ''' 指定エリアのメモリを読み込む
    ''' </summary>
    ''' <param name="offset">読込開始位置</param>
    ''' <param name="size">読込サイズ</param>
    ''' <param name="rtn">ステータス</param>
    ''' <returns>データ</returns>
    ''' <remarks></remarks>
    Friend Function HaspFileRead(ByVal offset As Integer, ByVal size As Integer, Optional ByRef rtn As HaspStatus = Nothing) As Integer()

        ' Read data from file.
        Dim data(size - 1) As Byte

        '読み込み変数
        Dim arrData_16(size - 1) As String    'データ
        ' Returned as-is on every failure path, so a failed read yields size zeros rather than
        ' Nothing.
        Dim arrData_10(size - 1) As Integer   'データ

        ' FileID 0xFFF5 にシークレットデータがあるものとする。
        Dim datesFile As HaspFile = haspObj.GetFile(HaspFileId.ReadOnly)
        ' If the file is not logged in, rtn gets the status left by the previous call, because no
        ' new call was made here.
        If Not datesFile.IsLoggedIn() Then
            rtn = status
            Return arrData_10
        End If

        ' Read size bytes from offset.
        datesFile.FilePos = offset
        ' Reads exactly size bytes, from FilePos to FilePos + size - 1, into data.
        status = datesFile.Read(data, 0, data.Length)
        If HaspStatus.StatusOk <> status Then
            rtn = status
            Return arrData_10
        End If

        '16進数のデータを数値に変換
        Dim str As String = BitConverter.ToString(data, 0)
        ' BitConverter.ToString gives two-character hex pairs joined by dashes, such as "31-41",
        ' so splitting gives one string per byte read.
        arrData_16 = str.Split("-"c)

        '10進に変換
        arrData_10 = Array.ConvertAll(arrData_16, New Converter(Of String, Integer)(AddressOf _
                                     GetData))

        Return arrData_10

    End Function

    ''' <summary>
    '''機能名称：データ変換
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetData(ByVal str As String) As Integer

        ' The hex pair text goes through CInt and then &H1E (30) is subtracted; for the pair "31",
        ' CInt gives 31 and the result is 1.
        GetData = CInt(str) - &H1E

    End Function


    ''' <summary>
    ''' プロテクトキーの現在日時を取得します
    ''' </summary>
    ''' <param name="rtn">ステータス</param>
    ''' <returns>日付</returns>
    ''' <remarks></remarks>
    Friend Function HaspGetRtc(ByRef rtn As HaspStatus) As DateTime

        ' プロテクトキーから現在のRTC（リアルタイムクロック）を取得
        Dim rtc As DateTime
        ' The key's real-time clock is read into rtc, which is returned whatever the status.
        status = haspObj.GetRtc(rtc)
        ' rtn is set even on failure, so callers must check it before using the returned date.
        rtn = status

        Return rtc

    End Function

    ''' <summary>
    ''' プロダクト情報取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function HaspGetSessionInfo() As String

        ' Variables for obtained info.
        Dim info As String = Nothing

        ' Get session info from license manager.
        status = haspObj.GetSessionInfo(format, info)
        ' Only an OK status returns the XML; any other status gives Nothing and stays in the
        ' status field.
        If HaspStatus.StatusOk = status Then
            Return info
        End If

        Return Nothing


    End Function

    ''' <summary>
    ''' ドングルからログアウト
    ''' </summary>
    ''' <returns>ステータス</returns>
    ''' <remarks></remarks>
    Friend Function HaspLogout() As HaspStatus

        '■ログアウト
        status = haspObj.Logout()

        ' The logout status is also stored in status, so a later HaspFileRead on a logged-out file
        ' would report it.
        Return status
    End Function


#Region "専用クラス"
    ''' <summary>
    ''' Maps a short bCode to the vendor code that Login needs.
    ''' </summary>
    Friend Class VenderCode

#Region "vendors"
        ' One-way encrypted vendor codes.
        ' These strings contain binary data, therefore they are fairly long
        ' Each <encryptedVCode> consists of one line.
        ' When storing (bidirectional encrypted) v-code files in file system
        ' these will be stored in binary encrypted form.
        Private Shared vendorCodes(,) As String = { _
            {"DEMOWA", "<VENDOR_CODE_1>"}, _
            {"MYTZK", "<VENDOR_CODE_2>"}, _
            {"BARDC", "<VENDOR_CODE_3>"}, _
            {"OQOGY", "<VENDOR_CODE_4>"} _
        }

#End Region

        ' Helper method to find v-code for given vendor id.
        Friend Shared Function GetVendorCode(ByVal bCode As String) As String

            Dim vCode As String = Nothing
            Dim i As Integer
            ' Linear scan of the first column; the first row that matches wins.
            For i = 0 To vendorCodes.GetLength(0) - 1
                If vendorCodes(i, 0) = bCode Then
                    vCode = vendorCodes(i, 1)
                    Exit For
                End If
            Next
            ' Gives Nothing when no row matches, and CheckHaspLogin then passes that Nothing on to
            ' Login.
            Return vCode

        End Function

    End Class

    ''' <summary>
    ''' Turns a numeric HASP status into an English message for display.
    ''' </summary>
    Friend Class HaspMessage

#Region "haspMessage"
        ''' <summary>
        ''' The array is String(,), so each code is held as text, and the lookup compares it against
        ''' status.ToString.
        ''' </summary>
        Private Shared messages(,) As String = { _
            {0, "Request successfully completed"}, _
            {1, "Request exceeds HASP protection key memory range"}, _
            {3, "System out of memory"}, _
            {4, "Too many open sessions"}, _
            {5, "Access to Feature denied"}, _
            {6, "Legacy decryption function cannot work on Feature"}, _
            {7, "HASP protection key no longer available"}, _
            {8, "Encrypted/decrypted data length too short to execute function call"}, _
            {9, "Invalid handle passed to function"}, _
            {10, "Specified File ID not recognized by API"}, _
            {11, "Installed driver too old to execute function"}, _
            {12, "RTC not available"}, _
            {13, "Generic error from host system call"}, _
            {14, "Required driver not installed"}, _
            {15, "Unrecognized file format for update"}, _
            {16, "Unable to execute function in this context"}, _
            {17, "Binary data passed to function does not contain an update"}, _
            {18, "HASP protection key not found"}, _
            {19, "Required XML tags not found"}, _
            {20, "Update request not supported by HASP protection key"}, _
            {21, "Update counter not set correctly"}, _
            {22, "Invalid V-Code passed"}, _
            {23, "HASP protection key does not support encryption type"}, _
            {24, "Passed time value outside supported value range"}, _
            {25, "RTC battery out of power"}, _
            {26, "Acknowledge data requested by the update ack_data parameter is NULL"}, _
            {27, "Program running on a terminal server"}, _
            {28, "Requested Feature type not implemented"}, _
            {29, "Unknown algorithm used in"}, _
            {30, "Signature verification operation failed"}, _
            {31, "Requested Feature not found"}, _
            {32, "Access log not enabled"}, _
            {33, "Communication error occurred"}, _
            {34, "V-Code not recognised by API"}, _
            {36, "Invalid XML scope"}, _
            {37, "Too many HASP protection keys currently connected"}, _
            {38, "Too many users currently connected"}, _
            {39, "Session was interrupted"}, _
            {40, "Communication error occurred"}, _
            {41, "Feature expired"}, _
            {42, "HASP License Manager version too old"}, _
            {43, "USB communication error occurred"}, _
            {44, "Update installation not permitted"}, _
            {45, "System time has been tampered with"}, _
            {46, "Communication error occurred"}, _
            {47, "Corrupt data exists in secure storage area of HASP protection key"}, _
            {48, "Unable to find V-library"}, _
            {49, "Unable to load V-library"}, _
            {50, "Unable to locate any Feature matching scope"}, _
            {52, "HASP key incompatible with machine hardware OR locked to different hardware"}, _
            {53, "Login denied because of user restrictions"}, _
            {54, "Update error occurred"}, _
            {55, "Update error occurred"}, _
            {56, "V-library too old"}, _
            {58, "Invalid XML RECIPIENT parameter"}, _
            {59, "Invalid XML detach_action parameter"}, _
            {60, "hasp_detach scope does not specify a unique Product"}, _
            {61, "Invalid Product information"}, _
            {62, "Update error occurred"}, _
            {63, "Invalid detached license duration period specified"}, _
            {64, "Cloned HASP storage detected. Feature unavailable."}, _
            {400, "Unable to locate dynamic library for API"}, _
            {401, "Dynamic library for API is invalid"}, _
            {500, "Object incorrectly initialized"}, _
            {501, "Scope string too long (max. length 32 KB)"}, _
            {502, "Logging in twice to same object"}, _
            {503, "Logging out twice from same object"}, _
            {525, "Incorrect use of system or platform"}, _
            {698, "Requested function not implemented"}, _
            {699, "Internal error in API"} _
        }

        Friend Shared Function GetHaspMessage(ByVal status As Integer) As String

            Dim hMsg As String = Nothing
            Dim i As Integer
            For i = 0 To messages.GetLength(0) - 1
                ' A match needs the exact decimal text, so 7 finds the row "7"; codes missing from
                ' the table, such as 2 or 35, give Nothing.
                If messages(i, 0) = status.ToString Then
                    hMsg = messages(i, 1)
                    Exit For
                End If
            Next
            Return hMsg

        End Function

#End Region

    End Class
#End Region


End Class
