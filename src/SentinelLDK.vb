' Wraps a Sentinel LDK (Aladdin HASP) protection key session. A short text code selects a vendor
' code, and CheckHaspLogin uses it to log in to a feature and stores the resulting Hasp object.
' The file-read, clock and session-info methods then use that stored object without checking it,
' so CheckHaspLogin must run first; only HaspLogout guards against it being Nothing. Each key call
' writes its result into the shared status field, so that field holds the outcome of the latest
' call. HaspMessage turns a numeric status into readable text.
Imports Aladdin.HASP

Public Class SentinelLDK
    Dim feature As HaspFeature
    Dim haspKey As Hasp
    ''' <summary>
    ''' Overwritten by every key call, so HaspFileRead can report the status left by an earlier call
    ''' when its own read never runs.
    ''' </summary>
    Dim status As HaspStatus
    ''' <summary>
    ''' XML template for GetSessionInfo that asks, for each feature, for its id attribute and its
    ''' license element.
    ''' </summary>
    Dim format As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" +
                            "<haspformat root=""hasp_info"">" +
                            "    <feature>" +
                            "        <attribute name=""id"" />" +
                            "        <element name=""license"" />" +
                            "    </feature>" +
                            "</haspformat>"

    Friend Class VenderCode

        ''' <summary>
        ''' Column 0 holds the short code a caller passes in, and column 1 holds the vendor code
        ''' handed to Login.
        ''' </summary>
        Private Shared vendorCodes As String(,) = New String(,) {
            {"DEMOWA", "<VENDOR_CODE_1>"},
            {"MYTZK", "<VENDOR_CODE_2>"},
            {"BARDC", "<VENDOR_CODE_3>"},
            {"OQOGY", "<VENDOR_CODE_4>"}}

        ''' <summary>
        ''' Linear search that returns column 1 of the first row whose column 0 equals bCode, or
        ''' Nothing when no row matches.
        ''' </summary>
        Friend Shared Function GetVendorCode(ByVal bCode As String) As String
            Dim code As String = Nothing
            For row As Integer = 0 To vendorCodes.GetLength(0) - 1
                If vendorCodes(row, 0) = bCode Then
                    code = vendorCodes(row, 1)
                    Exit For
                End If
            Next
            Return code
        End Function

    End Class

    Friend Class HaspMessage

        ''' <summary>
        ''' Keys are stored as text, so the lookup compares against status.ToString(); numbers with
        ''' no row, such as 2 or 35, produce no message.
        ''' </summary>
        Private Shared messages As String(,) = New String(,) {
        {CStr(0), "Request successfully completed"},
        {CStr(1), "Request exceeds HASP protection key memory range"},
        {CStr(3), "System out of memory"},
        {CStr(4), "Too many open sessions"},
        {CStr(5), "Access to Feature denied"},
        {CStr(6), "Legacy decryption function cannot work on Feature"},
        {CStr(7), "HASP protection key no longer available"},
        {CStr(8), "Encrypted/decrypted data length too short to execute function call"},
        {CStr(9), "Invalid handle passed to function"},
        {CStr(10), "Specified File ID not recognized by API"},
        {CStr(11), "Installed driver too old to execute function"},
        {CStr(12), "RTC not available"},
        {CStr(13), "Generic error from host system call"},
        {CStr(14), "Required driver not installed"},
        {CStr(15), "Unrecognized file format for update"},
        {CStr(16), "Unable to execute function in this context"},
        {CStr(17), "Binary data passed to function does not contain an update"},
        {CStr(18), "HASP protection key not found"},
        {CStr(19), "Required XML tags not found"},
        {CStr(20), "Update request not supported by HASP protection key"},
        {CStr(21), "Update counter not set correctly"},
        {CStr(22), "Invalid V-Code passed"},
        {CStr(23), "HASP protection key does not support encryption type"},
        {CStr(24), "Passed time value outside supported value range"},
        {CStr(25), "RTC battery out of power"},
        {CStr(26), "Acknowledge data requested by the update ack_data parameter is NULL"},
        {CStr(27), "Program running on a terminal server"},
        {CStr(28), "Requested Feature type not implemented"},
        {CStr(29), "Unknown algorithm used in"},
        {CStr(30), "Signature verification operation failed"},
        {CStr(31), "Requested Feature not found"},
        {CStr(32), "Access log not enabled"},
        {CStr(33), "Communication error occurred"},
        {CStr(34), "V-Code not recognised by API"},
        {CStr(36), "Invalid XML scope"},
        {CStr(37), "Too many HASP protection keys currently connected"},
        {CStr(38), "Too many users currently connected"},
        {CStr(39), "Session was interrupted"},
        {CStr(40), "Communication error occurred"},
        {CStr(41), "Feature expired"},
        {CStr(42), "HASP License Manager version too old"},
        {CStr(43), "USB communication error occurred"},
        {CStr(44), "Update installation not permitted"},
        {CStr(45), "System time has been tampered with"},
        {CStr(46), "Communication error occurred"},
        {CStr(47), "Corrupt data exists in secure storage area of HASP protection key"},
        {CStr(48), "Unable to find V-library"},
        {CStr(49), "Unable to load V-library"},
        {CStr(50), "Unable to locate any Feature matching scope"},
        {CStr(52), "HASP key incompatible with machine hardware OR locked to different hardware"},
        {CStr(53), "Login denied because of user restrictions"},
        {CStr(54), "Update error occurred"},
        {CStr(55), "Update error occurred"},
        {CStr(56), "V-library too old"},
        {CStr(58), "Invalid XML RECIPIENT parameter"},
        {CStr(59), "Invalid XML detach_action parameter"},
        {CStr(60), "hasp_detach scope does not specify a unique Product"},
        {CStr(61), "Invalid Product information"},
        {CStr(62), "Update error occurred"},
        {CStr(63), "Invalid detached license duration period specified"},
        {CStr(64), "Cloned HASP storage detected. Feature unavailable."},
        {CStr(400), "Unable to locate dynamic library for API"},
        {CStr(401), "Dynamic library for API is invalid"},
        {CStr(500), "Object incorrectly initialized"},
        {CStr(501), "Scope string too long (max. length 32 KB)"},
        {CStr(502), "Logging in twice to same object"},
        {CStr(503), "Logging out twice from same object"},
        {CStr(525), "Incorrect use of system or platform"},
        {CStr(698), "Requested function not implemented"},
        {CStr(699), "Internal error in API"}}


        ''' <summary>
        ''' For example, status 18 becomes "18", matches that row and returns "HASP protection key
        ''' not found"; an unlisted value returns Nothing.
        ''' </summary>
        Friend Shared Function GetHaspMessage(ByVal status As Integer) As String
            Dim msg As String = Nothing
            For row As Integer = 0 To messages.GetLength(0) - 1
                If messages(row, 0) = status.ToString() Then
                    msg = messages(row, 1)
                    Exit For
                End If
            Next
            Return msg
        End Function
    End Class

    ''' <summary>
    ''' Each call builds a new feature and Hasp object and replaces haspKey, which the other methods
    ''' then use; an unknown bCode passes Nothing as the vendor code.
    ''' </summary>
    Friend Function CheckHaspLogin(ByVal bCode As String, ByVal progNo As Integer) As HaspStatus
        Dim vCode As String = VenderCode.GetVendorCode(bCode)

        feature = HaspFeature.FromFeature(progNo)
        haspKey = New Hasp(feature)
        status = haspKey.Login(vCode)

        Return status
    End Function

    ''' <summary>
    ''' Returns size integers decoded from the read-only file starting at offset; rtn is assigned
    ''' only when the read is skipped or fails, and then the returned array is all zeros.
    ''' </summary>
    Friend Function HaspFileRead(ByVal offset As Integer, ByVal size As Integer, Optional ByRef rtn As HaspStatus = HaspStatus.StatusOk) As Integer()
        Dim buffer As Byte() = New Byte(size - 1) {}
        Dim file As HaspFile
        Dim ary As String() = New String(size - 1) {}
        Dim ints As Integer() = New Integer(size - 1) {}
        file = haspKey.GetFile(HaspFileId.[ReadOnly])
        ' If the file is not logged in, nothing is read and rtn receives whatever status the
        ' previous call left.
        If file.IsLoggedIn() Then
            file.FilePos = offset
            status = file.Read(buffer, 0, buffer.Length)
            If status = HaspStatus.StatusOk Then
                ' BitConverter.ToString renders each byte as two hex characters joined by dashes,
                ' so the split yields one text per byte.
                Dim joined As String = BitConverter.ToString(buffer, 0)
                ary = joined.Split("-"c)

                ints = Array.ConvertAll(Of String, Integer)(ary, AddressOf GetData)
                Return ints
            End If
        End If
        rtn = status
        Return ints
    End Function

    ''' <summary>
    ''' Parses the two-character text with CInt and subtracts 30; for example, byte 0x35 gives "35",
    ''' then 35, then 5.
    ''' </summary>
    Private Shared Function GetData(ByVal text As String) As Integer
        Return CInt(text) - 30
    End Function

    ''' <summary>
    ''' The time comes back through GetRtc's out argument, and rtn carries the status so the caller
    ''' can tell whether the time is valid.
    ''' </summary>
    Friend Function HaspGetRtc(ByRef rtn As HaspStatus) As DateTime
        Dim rtctime As DateTime
        status = haspKey.GetRtc(rtctime)
        rtn = status
        Return rtctime
    End Function

    ''' <summary>
    ''' Returns the XML produced for the format template, or Nothing on any failure status, which is
    ''' still kept in the status field.
    ''' </summary>
    Friend Function HaspGetSessionInfo() As String
        Dim xmlOut As String = Nothing
        status = haspKey.GetSessionInfo(format, xmlOut)
        If status = HaspStatus.StatusOk Then
            Return xmlOut
        Else
            Return Nothing
        End If
    End Function

    Friend Function HaspLogout() As HaspStatus
        ' Checked before IsLoggedIn because calling it on Nothing would throw; ContainerNotFound
        ' here means no login was ever attempted.
        If haspKey Is Nothing Then
            Return HaspStatus.ContainerNotFound
        End If
        If Not haspKey.IsLoggedIn() Then
            Return HaspStatus.AlreadyLoggedOut
        End If

        status = haspKey.Logout()
        Return status
    End Function

End Class
