''' <summary>
''' Settings holding a bCode text, defaulting to DEMOWA, and integer op.
''' </summary>
Public Class Settings
    Public Property bCode As String = "DEMOWA"
    Public Property op As Integer = 0
End Class
