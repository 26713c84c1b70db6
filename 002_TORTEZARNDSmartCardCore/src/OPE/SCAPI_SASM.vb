' Declares Short key-slot identifiers and P/Invoke entry points into the same scapi_ope.dll used
' by the OPE module. There are no wrapper functions, so callers invoke these imports directly and
' read the Short return together with the status out-parameter where one exists. String arguments
' use VBByRefStr, so outputs such as request, mac and obuf are written in place into the caller's
' strings, which must be sized beforehand.
Imports System.Runtime.InteropServices
Imports TORTEZA.RND.SmartCard.Core.OPE

Namespace OPE

    Public Module SCAPI_SASM
        ''' <summary>
        ''' The fourteen key ids run consecutively from &amp;H0 to &amp;HD with no gaps or
        ''' duplicates.
        ''' </summary>
        Public Const SAS_INT_AUTH_RMACKEY_ADMIN As Short = &H0
        Public Const SAS_INT_AUTH_FPKEY_ADMIN As Short = &H1
        Public Const SAS_INT_AUTH_FPKEY_MOI As Short = &H2
        Public Const SAS_INT_AUTH_FPKEY_HTH As Short = &H3
        Public Const SAS_INT_AUTH_FPKEY_MOI2 As Short = &H4
        Public Const SAS_INT_AUTH_FPKEY_MOI3 As Short = &H5
        Public Const SAS_INT_AUTH_FPKEY_MOI4 As Short = &H6
        Public Const SAS_INT_AUTH_FPKEY_WVOT As Short = &H7
        Public Const SAS_INT_AUTH_FPKEY_MOD As Short = &H8
        Public Const SAS_INT_AUTH_FPKEY_MOA As Short = &H9
        Public Const SAS_INT_AUTH_FPKEY_NHSO As Short = &HA
        Public Const SAS_INT_AUTH_FPKEY_NEP As Short = &HB
        Public Const SAS_INT_AUTH_FPKEY_MOE As Short = &HC
        Public Const SAS_INT_AUTH_FPKEY_MOI5 As Short = &HD
        Public Const MAC_LENGTH As Short = &H4


#Region "SASM in scapi_ope.dll"

        ''' <summary>
        ''' cryptogram goes in with its length by value; request is written in place and its length
        ''' comes back through request_len.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="EnvelopeGMSx", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function EnvelopeGMSx(ByVal key_id As Integer, _
                                     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cryptogram As String, _
                                     ByVal cryptogram_len As Integer, _
                                     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef request As String, _
                                     ByRef request_len As Integer, _
                                     ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' GenerateMAC and VerifyMAC have identical signatures. mac_len is ByRef in both, so the
        ''' native side can report a length back for the mac buffer.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="GenerateMAC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GenerateMAC(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef cid As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buf As String, _
                      ByVal buf_len As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef mac As String, ByRef mac_len As Integer, _
                      ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="VerifyMAC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function VerifyMAC(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef cid As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buf As String, _
                     ByVal buf_len As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef mac As String, ByRef mac_len As Integer, _
                     ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' ibuf goes in with its length by value; obuf is filled in place and its length is
        ''' returned through obuf_len.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="GetRMAC", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetRMAC(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef ibuf As String, ByVal ibuf_len As Integer, _
                                    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef obuf As String, ByRef obuf_len As Integer, ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' Takes no arguments and has no status out-parameter, so the Short return is the only
        ''' result.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="SetIgnoreCard", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function SetIgnoreCard() As Short
        End Function


#End Region

    End Module
End Namespace
