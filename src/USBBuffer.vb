Public Class UsbBuffer
    Public data() As Byte
    Public N As Integer

    Public Sub New(ByVal n As Integer, ByVal com As Byte)
        ' ReDim makes n+1 bytes, indices 0 to n, so n must be at least 1; index n stays 0.
        ReDim data(n)
        Me.N = n
        data(0) = 0                                               'The first byte is the Report ID
        data(1) = com
        For I As Integer = 2 To n - 1
            data(I) = &HFF                                          'Everything else, set to 0xFF
        Next
    End Sub

    'Resets Data to a specified Hex Num
    Public Sub Reset(ByVal num As Byte)
        ' Overwrites the Report ID and command byte too, but never index N.
        For I As Integer = 0 To Me.N - 1
            Me.data(I) = num
        Next
    End Sub

End Class

'Enum for defining the max temp
Public Enum MaxTemp
    d40 = 40
    d60 = 60
    d70 = 70
End Enum
