' Stand-in for the key vendor's .NET API (namespace Aladdin.HASP), which no registry serves.
' It stands for a machine with no protection key attached: every call is refused and nothing is
' ever logged in. It holds no vendor code and makes no key.
Namespace Aladdin.HASP

    Public Enum HaspStatus
        StatusOk = 0
        ContainerNotFound = 2
        TooManyOpenFeatures = 4
        HaspNotFound = 7
        DriverTooOld = 11
        NoTime = 12
        DriverNotFound = 14
        InvalidVendorCode = 22
        TerminalServiceDetected = 27
        FeatureTypeNotImplemented = 28
        FeatureNotFound = 31
        LocalCommErr = 33
        UnknownVcode = 34
        TooManyUsers = 38
        AlreadyLoggedOut = 503
    End Enum

    Public Enum HaspFileId
        [ReadOnly]
    End Enum

    Public Class HaspFeature
        Public Shared Function FromFeature(ByVal feature As Integer) As HaspFeature
            Return New HaspFeature
        End Function
    End Class

    Public Class Hasp
        Public Sub New(ByVal feature As HaspFeature)
        End Sub

        ' No vendor code: the batch code was not in the vendor table. Else no key is found.
        Public Function Login(ByVal vendorCode As String) As HaspStatus
            If vendorCode Is Nothing Then Return HaspStatus.InvalidVendorCode
            Return HaspStatus.HaspNotFound
        End Function

        Public Function IsLoggedIn() As Boolean
            Return False
        End Function

        Public Function GetFile(ByVal fileId As HaspFileId) As HaspFile
            Return New HaspFile
        End Function

        Public Function GetRtc(ByRef time As DateTime) As HaspStatus
            Return HaspStatus.HaspNotFound
        End Function

        Public Function GetSessionInfo(ByVal format As String, ByRef info As String) As HaspStatus
            Return HaspStatus.HaspNotFound
        End Function

        Public Function Logout() As HaspStatus
            Return HaspStatus.AlreadyLoggedOut
        End Function
    End Class

    Public Class HaspFile
        Public Property FilePos As Integer

        Public Function IsLoggedIn() As Boolean
            Return False
        End Function

        Public Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As HaspStatus
            Return HaspStatus.HaspNotFound
        End Function
    End Class

End Namespace
