' Declares internal-authentication key purpose codes, a MAC length, and entry points in
' scapi_adm.dll. The entry points wrap a cryptogram into a request, generate and verify MACs,
' produce an RMAC, and call SetIgnoreCard. There are no wrapper functions here, so callers use the
' Declares directly and must read both the Short return and the status argument themselves.
Imports System.Runtime.InteropServices

Namespace ADM
''' <summary> SCAPI Module </summary>
Public Module SCAPI_SASM
    ' Internal Authentication purpose
    Public Const SAS_INT_AUTH_RMACKEY_ADMIN As Short = &H0S
    ' 	SMI ADM admin - 4
    Public Const SAS_INT_AUTH_FPKEY_ADMIN As Short = &H1S
    ''' <summary>
    ''' Purpose codes run consecutively, from 0 for the RMAC admin key through 13 for MOI5, with one
    ''' fingerprint-key code per application.
    ''' </summary>
    Public Const SAS_INT_AUTH_FPKEY_MOI As Short = &H2S
    Public Const SAS_INT_AUTH_FPKEY_HTH As Short = &H3S
    Public Const SAS_INT_AUTH_FPKEY_MOI2 As Short = &H4S
    Public Const SAS_INT_AUTH_FPKEY_MOI3 As Short = &H5S
    Public Const SAS_INT_AUTH_FPKEY_MOI4 As Short = &H6S
    Public Const SAS_INT_AUTH_FPKEY_WVOT As Short = &H7S
    Public Const SAS_INT_AUTH_FPKEY_MOD As Short = &H8S
    Public Const SAS_INT_AUTH_FPKEY_MOA As Short = &H9S
    ''' <summary>
    ''' &amp;HAS is hex A with the Short suffix S, so its value is 10. Likewise &amp;HBS is 11,
    ''' &amp;HCS is 12 and &amp;HDS is 13.
    ''' </summary>
    Public Const SAS_INT_AUTH_FPKEY_NHSO As Short = &HAS
    Public Const SAS_INT_AUTH_FPKEY_NEP As Short = &HBS
    Public Const SAS_INT_AUTH_FPKEY_MOE As Short = &HCS
    ' 	SMI MOI5
    Public Const SAS_INT_AUTH_FPKEY_MOI5 As Short = &HDS
    ' Length of MAC
    Public Const MAC_LENGTH As Short = 4

    ''' <summary>
    ''' key_id and cryptogram_len go in by value. request and request_len are written back by the
    ''' native call.
    ''' </summary>
    Public Declare Function EnvelopeGMSx Lib "scapi_adm.dll" (ByVal key_id As Integer, _
                                                              ByRef cryptogram As String, _
                                                              ByVal cryptogram_len As Integer, _
                                                              ByRef request As String, _
                                                              ByRef request_len As Integer, _
                                                              ByRef status As Integer) As Short

    Public Declare Function GenerateMAC Lib "scapi_adm.dll" (ByRef cid As String, _
                                                            ByRef buf As String, _
                                                            ByVal buf_len As Integer, _
                                                            ByRef mac As String, _
                                                            ByRef mac_len As Integer, _
                                                            ByRef status As Integer) As Short

    ''' <summary>
    ''' Same parameter list as GenerateMAC, here taking an existing mac for comparison.
    ''' </summary>
    Public Declare Function VerifyMAC Lib "scapi_adm.dll" (ByRef cid As String, _
    ByRef buf As String, ByVal buf_len As Integer, ByRef mac As String, _
    ByRef mac_len As Integer, ByRef status As Integer) As Short

    Public Declare Function GetRMAC Lib "scapi_adm.dll" _
            (ByRef ibuf As String, ByVal ibuf_len As Integer, ByRef obuf As String, ByRef obuf_len As Integer, ByRef status As Integer) As Short

    ''' <summary>
    ''' Takes no arguments and has no status out-parameter, so the Short return is its only result.
    ''' </summary>
    Public Declare Function SetIgnoreCard Lib "scapi_adm.dll" _
                 () As Short

End Module
End Namespace
