Imports System.Runtime.InteropServices

Namespace ADM
''' <summary> SCAPI Module </summary>
Public Module SCAPI_SAS
    ' ID of Key (key_id) used in contact mode
    Public Const SAS_KEY_CM As Short = 0
    ' 	SMI ADM ADMIN-4
    Public Const SAS_KEY_ADM_3 As Short = 4
    ''' <summary>
    ''' Key IDs interleave across groups: MOI uses 1-3, ADM_3 is 4, HTH 5-7 and ADM_4 8. From MOI2
    ''' on, each group takes three consecutive IDs, running from 9 to 35 without gaps.
    ''' </summary>
    Public Const SAS_KEY_ADM_4 As Short = 8
    ' 	SMI Application : MOI 
    Public Const SAS_KEY_MOI_1 As Short = 1
    Public Const SAS_KEY_MOI_2 As Short = 2
    Public Const SAS_KEY_MOI_3 As Short = 3
    '   SMI HTH (Thai Health)
    Public Const SAS_KEY_HTH_1 As Short = 5
    Public Const SAS_KEY_HTH_2 As Short = 6
    Public Const SAS_KEY_HTH_3 As Short = 7
    '   SMI Application : MOI2
    Public Const SAS_KEY_MOI2_1 As Short = 9
    Public Const SAS_KEY_MOI2_2 As Short = 10
    Public Const SAS_KEY_MOI2_3 As Short = 11
    '   SMI Application : MOI3
    Public Const SAS_KEY_MOI3_1 As Short = 12
    Public Const SAS_KEY_MOI3_2 As Short = 13
    Public Const SAS_KEY_MOI3_3 As Short = 14
    '   SMI Application : MOI4
    Public Const SAS_KEY_MOI4_1 As Short = 15
    Public Const SAS_KEY_MOI4_2 As Short = 16
    Public Const SAS_KEY_MOI4_3 As Short = 17
    '   SMI Application : WVOT
    Public Const SAS_KEY_WVOT_1 As Short = 18
    Public Const SAS_KEY_WVOT_2 As Short = 19
    Public Const SAS_KEY_WVOT_3 As Short = 20
    '   SMI Application : MOD
    Public Const SAS_KEY_MOD_1 As Short = 21
    Public Const SAS_KEY_MOD_2 As Short = 22
    Public Const SAS_KEY_MOD_3 As Short = 23
    '   SMI Application : MOA
    Public Const SAS_KEY_MOA_1 As Short = 24
    Public Const SAS_KEY_MOA_2 As Short = 25
    Public Const SAS_KEY_MOA_3 As Short = 26
    '   SMI Application : NHSO
    Public Const SAS_KEY_NHSO_1 As Short = 27
    Public Const SAS_KEY_NHSO_2 As Short = 28
    Public Const SAS_KEY_NHSO_3 As Short = 29
    ' SMI Application : NEP
    Public Const SAS_KEY_NEP_1 As Short = 30
    Public Const SAS_KEY_NEP_2 As Short = 31
    Public Const SAS_KEY_NEP_3 As Short = 32
    ' SMI Application : MOE
    Public Const SAS_KEY_MOE_1 As Short = 33
    Public Const SAS_KEY_MOE_2 As Short = 34
    Public Const SAS_KEY_MOE_3 As Short = 35
    ' ID of Application to be loaded (app_id)
    Public Const SAS_APP_ID_ADM As Short = 0
    ''' <summary>
    ''' App IDs run 0 to 11 without gaps, one per application.
    ''' </summary>
    Public Const SAS_APP_ID_MOI As Short = 1
    Public Const SAS_APP_ID_HTH As Short = 2
    Public Const SAS_APP_ID_MOI2 As Short = 3
    Public Const SAS_APP_ID_MOI3 As Short = 4
    Public Const SAS_APP_ID_MOI4 As Short = 5
    Public Const SAS_APP_ID_WVOT As Short = 6
    Public Const SAS_APP_ID_MOD As Short = 7
    Public Const SAS_APP_ID_MOA As Short = 8
    Public Const SAS_APP_ID_NHSO As Short = 9
    Public Const SAS_APP_ID_NEP As Short = 10
    Public Const SAS_APP_ID_MOE As Short = 11
    ' Mode of constructed APDU (mode)
    Public Const MODE_APPLET As Short = 0
    Public Const MODE_LOADFILE As Short = 1
    ' Index determines which applet info is going to be loaded 
    Public Const SAS_LOAD_BIO_APPLET As Short = 0
    Public Const SAS_LOAD_ADMIN As Short = 1
    Public Const SAS_LOAD_TEMPLATE As Short = 2
    Public Const SAS_LOAD_TEST As Short = 3
    ' Index determines which applet info or data objects of the applet is going to be set
    Public Const SAS_INSTALL_BIO_APPLET As Short = 0
    ''' <summary>
    ''' The install indexes include extra entries (AUTHEN_CM, MOI_0, TEST), so an application's
    ''' install index is not its app ID. For example, MOI is app ID 1 but SAS_INSTALL_MOI is 3.
    ''' </summary>
    Public Const SAS_INSTALL_AUTHEN_CM As Short = 1
    Public Const SAS_INSTALL_ADMIN As Short = 2
    Public Const SAS_INSTALL_MOI As Short = 3
    Public Const SAS_INSTALL_HTH As Short = 4
    Public Const SAS_INSTALL_MOI_0 As Short = 5
    Public Const SAS_INSTALL_TEST As Short = 6
    Public Const SAS_INSTALL_MOI2 As Short = 7
    Public Const SAS_INSTALL_MOI3 As Short = 8
    Public Const SAS_INSTALL_MOI4 As Short = 9
    Public Const SAS_INSTALL_WVOT As Short = 10
    Public Const SAS_INSTALL_MOD As Short = 11
    Public Const SAS_INSTALL_MOA As Short = 12
    Public Const SAS_INSTALL_NHSO As Short = 13
    Public Const SAS_INSTALL_NEP As Short = 14
    Public Const SAS_INSTALL_MOE As Short = 15
    '   Offset of Object data
    Public Const OFFSET_DATA As Short = &H19S
    ''' <summary>
    ''' OFFSET_DATA is 25 (&amp;H19) and SAS_OFFSET_DATA is 12; they are separate values, not one
    ''' derived from the other.
    ''' </summary>
    Public Const SAS_OFFSET_DATA As Short = 12
    ' Message to be signed/verified (buf)
    Public Const MSG_SIZE As Short = &H1388S
    ' Size of signature
    Public Const SIGNATURE_SIZE As Short = &H100S
    ' Size of digest message
    Public Const SHA1_DIGEST_SIZE As Short = &H14S
    ''' <summary>
    ''' SHA1_DIGEST_SIZE is 20 bytes and MD5_DIGEST_SIZE is 16, the standard output sizes of those
    ''' hashes. MSG_SIZE is 5000 bytes and SIGNATURE_SIZE is 256.
    ''' </summary>
    Public Const MD5_DIGEST_SIZE As Short = &H10S

    ''' <summary>Process and Initialize I/O to process APDU.</summary>
    ''' <param name="inBuf">Input buffer.</param>
    ''' <param name="inSize">Actual input size.</param>
    ''' <param name="outBuf">Output buffer.</param>
    ''' <param name="outSize">Actual output size.</param>
    ''' <param name="last">last interaction, last = TRUE/FALSE, TRUE if this command is the last command else FALSE</param>
    ''' <param name="status">SCard error code</param>
    Public Declare Function ProcessAPDU Lib "scapi_adm.dll" (ByRef inBuf As String, _
                                                             ByVal inSize As Integer, _
                                                             ByRef outBuf As String, _
                                                             ByRef outSize As Integer, _
                                                             ByRef last As Integer, _
                                                             ByRef status As Integer) As Short

End Module
End Namespace
