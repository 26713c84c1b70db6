''' <summary>
''' Helpers shared by the OPE and ADM wrappers.
''' </summary>
Public Module SCAPI_UTILS

    ''' <summary>
    ''' Turns hex text such as an applet AID ("A000000054480001") into its bytes, two hex digits a
    ''' byte, and gives back the byte count in bin_len.
    ''' </summary>
    Public Sub Str2Bin(ByVal hex_str As String, ByRef bin() As Byte, ByRef bin_len As Integer)
        bin_len = Len(hex_str) \ 2
        ReDim bin(bin_len - 1)
        For i As Integer = 0 To bin_len - 1
            bin(i) = Convert.ToByte(hex_str.Substring(i * 2, 2), 16)
        Next
    End Sub

End Module
