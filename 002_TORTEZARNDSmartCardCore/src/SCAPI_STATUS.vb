''' <summary>
''' Collects the numeric result codes used across the SCAPI card interface and turns them into fixed
''' uppercase English text. The OPE wrappers compare native return values against constants defined
''' here, such as SCAPI_SUCCESS and IRIS_API_FAILED. Three lookup functions each cover one family of
''' codes: general SCAPI statuses, SW_ and SAS_ codes, and PB codes. A code from another family, or
''' any code without a case, yields "UNKNOWN ERROR". None of the functions keeps state, so they can
''' be called in any order.
''' </summary>
Public Module SCAPI_STATUS
    ''' <summary>
    ''' Several names share a value: SCAPI_SUCCESS and SUCCESS are 0, SCAPI_FAILED and APDU_ERROR
    ''' are -1, and SCAPI_BRC100T_FAILED, IRIS_API_ERROR and IRIS_API_FAILED are -4. A Select Case
    ''' on one of these names therefore also matches its twins, and the number alone cannot tell
    ''' them apart.
    ''' </summary>
    Public Const SCAPI_SUCCESS As Short = &H0
    Public Const SUCCESS As Short = &H0
    ''' <summary>
    ''' None of the negative codes has a case in any of the three text functions, so each one maps
    ''' to "UNKNOWN ERROR".
    ''' </summary>
    Public Const SCAPI_FAILED As Short = -&H1

    Public Const APDU_ERROR As Short = -&H1
    Public Const SCAPI_SCARD_FAILED As Short = -&H2
    Public Const SCAPI_BIOCARDAPI_FAILED As Short = -&H3
    Public Const SCAPI_BRC100T_FAILED As Short = -&H4

    Public Const IRIS_API_ERROR As Short = -&H4
    Public Const IRIS_API_FAILED As Short = -&H4

    Public Const SAS_FAILED As Short = -&H5
    Public Const PB_API_ERROR As Short = -&H6

    Public Const APC_FAILED As Short = -&H9

    ''' <summary>
    ''' Positive SCAPI statuses sit in separate numeric bands (&amp;H3E9–&amp;H3EF,
    ''' &amp;H3F3–&amp;H3F4, &amp;H3FE–&amp;H400, &amp;H44D–&amp;H44F and upward). GetSCAPIErrText
    ''' lists each value individually rather than testing ranges.
    ''' </summary>
    Public Const SCAPI_STATUS_INCORRECT_PIN As Short = &H3E9
    Public Const SCAPI_STATUS_PIN_CURRENTLY_BLOCKED As Short = &H3EA
    Public Const SCAPI_STATUS_NO_PERMIT_FROM_CARD_HOLDER As Short = &H3EB
    Public Const SCAPI_STATUS_NOT_FP_AUTHORIZE As Short = &H3EC
    Public Const SCAPI_STATUS_NOT_PIN_AUTHORIZE As Short = &H3ED
    Public Const SCAPI_STATUS_PINBOX_OBJ_ERROR As Short = &H3EE
    Public Const SCAPI_STATUS_NEW_PIN_NOT_MATCH As Short = &H3EF

    Public Const SCAPI_STATUS_AUTHENTICATION_FAILED As Short = &H3F3
    Public Const SCAPI_STATUS_KEY_CURRENTLY_BLOCKED As Short = &H3F4

    Public Const SCAPI_STATUS_NO_PERMISSION As Short = &H3FE
    Public Const SCAPI_STATUS_SECURITY_STATUS_NOT_SATISFIED As Short = &H3FF
    Public Const SCAPI_STATUS_CONDITION_NOT_SATISFIED As Short = &H400

    Public Const SCAPI_STATUS_APPLICATION_NOT_EXIST As Short = &H44D
    Public Const SCAPI_STATUS_APPLICATION_INVALIDATED As Short = &H44E
    Public Const SCAPI_STATUS_SAME_OR_UNKNOWN_OR_INAPPROPIATE_STATUS As Short = &H44F

    Public Const SCAPI_STATUS_FUNCTION_NOT_SUPPORT As Short = &H4B1
    Public Const SCAPI_STATUS_INPUT_INCORRECT As Short = &H4B2
    Public Const SCAPI_STATUS_WRONG_OPTION As Short = &H4B3

    Public Const SCAPI_STATUS_REFERENCE_DATA_INVALID As Short = &H4BB
    Public Const SCAPI_STATUS_REFERENCE_DATA_NOT_FOUND As Short = &H4BC

    Public Const SCAPI_STATUS_CARD_LOCKED As Short = &H5DD

    Public Const SCAPI_STATUS_IDCARD_INTERNAL_ERROR As Short = &H7CE
    Public Const SCAPI_STATUS_IDCARD_UNKNOWN_ERROR As Short = &H7CF

    Public Const SCAPI_STATUS_UNKNOWN_READER As Short = &H7D1
    Public Const SCAPI_STATUS_NO_CARD_PRESENT As Short = &H7D2
    Public Const SCAPI_STATUS_READER_NOT_OPEN_YET As Short = &H7D3
    Public Const SCAPI_STATUS_UNKNOWN_CARD_TYPE As Short = &H7D4

    Public Const GENERATE_MAC_FAILED As Short = &HBB9
    Public Const BUFFER_SIZE_OVER_SUPPORTED As Short = &HBBA
    Public Const MAC_NOT_VERIFIED As Short = &HBBB

    Public Const SCAPI_STATUS_NO_LICENSE_MANAGER As Short = &H2329

    ''' <summary>
    ''' Every SW_ value (&amp;H6AF1–&amp;H6F99) is below &amp;H8000, so each one fits in a Short
    ''' without a type suffix.
    ''' </summary>
    Public Const SW_WRONG_ALGORITHM As Short = &H6F02
    Public Const SW_WRONG_RANDOM As Short = &H6F03
    Public Const SW_WRONG_SAM_TYPE As Short = &H6F04
    Public Const SW_SEED_LOCKED As Short = &H6F05
    Public Const SW_SEED_NOT_LOCKED As Short = &H6F06
    Public Const SW_RANDOM_NOT_AVAILABLE As Short = &H6F07
    Public Const SW_NOT_AVAILABLE As Short = &H6F08
    Public Const SW_NOT_SUPPORTED As Short = &H6F09
    Public Const SW_KEY_NOT_AVAILABLE As Short = &H6F0A
    Public Const SW_KEY_INCORRECT As Short = &H6F0B
    Public Const SW_GEN_PKI_KEY_FAILED As Short = &H6F0C
    Public Const SW_SIGN_FAILED As Short = &H6F0D
    Public Const SW_VERIFY_FAILED As Short = &H6F0E
    Public Const SW_NOT_MATCH As Short = &H6F0F
    Public Const SW_LOADFILE_NOT_AVAILABLE As Short = &H6F10
    Public Const SW_INSTALL_NOT_AVAILABLE As Short = &H6F11
    Public Const SW_APP_NOT_AVAILABLE As Short = &H6F12
    Public Const SW_ALGO_NOT_AVAILABLE As Short = &H6F13
    Public Const SW_PIN_NOT_AVAILABLE As Short = &H6F1A
    Public Const SW_CARD_NOT_SUPPORTED As Short = &H6F20
    Public Const SW_NOT_ENABLED As Short = &H6F99

    Public Const SW_SERVICE_NOT_AVAILABLE As Short = &H6AF1
    Public Const SW_SERVICE_NOT_SUPPORTED As Short = &H6AF2
    Public Const SW_SERVICE_NOT_ENABLED As Short = &H6AF3
    Public Const SW_SERVICE_NOT_AUTHENTICATED As Short = &H6AF4

    Public Const SAS_STATUS_REQUEST_FAILED As Short = &H1001
    Public Const SAS_STATUS_INVALID_MESSAGE As Short = &H1002
    Public Const SAS_STATUS_ALGO_NOT_AVAILABLE As Short = &H1004
    Public Const SAS_STATUS_AUTHEN_FAILED As Short = &H1010
    Public Const SAS_STATUS_KEY_NOT_AVAILABLE As Short = &H100A
    Public Const SAS_STATUS_VERIFY_FAILED As Short = &H100E

    ''' <summary>
    ''' The explicit PB failures &amp;H33–&amp;H36 lie above the generic internal range
    ''' &amp;H1–&amp;H15, which GetPBErrText checks only after these specific cases.
    ''' </summary>
    Public Const PB_VALIDATE_SCORE_INSUFFICIENT As Short = &H33
    Public Const PB_E_STORE_BIO_HEADER_FAILED As Short = &H34
    Public Const PB_E_STORE_REF_DATA_FAILED As Short = &H35
    Public Const PB_E_FINALIZE_FAILED As Short = &H36
    Public Const PB_E_INTERNAL_MIN As Short = &H1
    Public Const PB_E_INTERNAL_MAX As Short = &H15

    ''' <summary>
    ''' The Integer status is compared with Short constants, which widen implicitly. Every branch,
    ''' including Case Else, reassigns msg, so the Space(100) start value is never returned. For
    ''' example, &amp;H3E9 gives "PIN INCORRECT", while 0 or -1 gives "UNKNOWN ERROR". SW_, SAS_ and
    ''' PB codes also fall to Case Else here, so the caller must pick the function that matches the
    ''' code's family.
    ''' </summary>
    Public Function GetSCAPIErrText(ByVal status As Integer) As String
        Dim msg As String = Space(100)
        Select Case status

            Case SCAPI_STATUS_INCORRECT_PIN
                msg = "PIN INCORRECT"

            Case SCAPI_STATUS_PIN_CURRENTLY_BLOCKED
                msg = "PIN CURRENTLY BLOCKED"

            Case SCAPI_STATUS_NO_PERMIT_FROM_CARD_HOLDER
                msg = "NO PERMISSION FROM CARD HOLDER"

            Case SCAPI_STATUS_NOT_FP_AUTHORIZE
                msg = "CURRENTLY PIN2 AUTHORIZE IS NOT FINGER PRINT"


            Case SCAPI_STATUS_NOT_PIN_AUTHORIZE
                msg = "CURRENTLY PIN2 AUTHORIZE IS NOT NUMBERIC"


            Case SCAPI_STATUS_PINBOX_OBJ_ERROR
                msg = "PINBOX OBJECT ERROR"


            Case SCAPI_STATUS_NEW_PIN_NOT_MATCH
                msg = "NEW PIN NOT MATCH"


            Case SCAPI_STATUS_AUTHENTICATION_FAILED
                msg = "AUTHENTICATE FAILED"


            Case SCAPI_STATUS_KEY_CURRENTLY_BLOCKED
                msg = "KEY CURRENTLY BLOCKED"


            Case SCAPI_STATUS_NO_PERMISSION
                msg = "NO PERMISSION"


            Case SCAPI_STATUS_SECURITY_STATUS_NOT_SATISFIED
                msg = "SECURITY STATUS NOT SATISFIED"


            Case SCAPI_STATUS_CONDITION_NOT_SATISFIED
                msg = "CONDITION NOT SATISFIED"


            Case SCAPI_STATUS_APPLICATION_NOT_EXIST
                msg = "APPLICATION NOT EXIST"


            Case SCAPI_STATUS_APPLICATION_INVALIDATED
                msg = "APPLICATION INVALID"


            Case SCAPI_STATUS_SAME_OR_UNKNOWN_OR_INAPPROPIATE_STATUS
                msg = "INAPPROPIATE STATUS"


            Case SCAPI_STATUS_FUNCTION_NOT_SUPPORT
                msg = "FUNCTION NOT SUPPORT"


            Case SCAPI_STATUS_INPUT_INCORRECT
                msg = "INPUT INCORRECT"

            Case SCAPI_STATUS_WRONG_OPTION
                msg = "WRONG OPTION"

            Case SCAPI_STATUS_REFERENCE_DATA_INVALID
                msg = "REFERENCE DATA INVALID"

            Case SCAPI_STATUS_REFERENCE_DATA_NOT_FOUND
                msg = "REFERENCE DATA NOT FOUND"

            Case SCAPI_STATUS_CARD_LOCKED
                msg = "CARD IS LOCKED"

            Case SCAPI_STATUS_IDCARD_INTERNAL_ERROR
                msg = "IDCARD INTERNAL ERROR"


            Case SCAPI_STATUS_IDCARD_UNKNOWN_ERROR
                msg = "IDCARD UNKNOWN ERROR"


            Case SCAPI_STATUS_UNKNOWN_READER
                msg = "UNKNOWN READER"

            Case SCAPI_STATUS_NO_CARD_PRESENT
                msg = "NO CARD PRESENT"

            Case SCAPI_STATUS_READER_NOT_OPEN_YET
                msg = "READER NOT OPEN"

            Case SCAPI_STATUS_UNKNOWN_CARD_TYPE
                msg = "UNKNOWN CARD TYPE"

            Case GENERATE_MAC_FAILED
                msg = "GENERATE MAC FAILED"

            Case BUFFER_SIZE_OVER_SUPPORTED
                msg = "BUFFER SIZE OVER SUPPORTED"

            Case MAC_NOT_VERIFIED
                msg = "MAC NOT VERIFIED"

            Case SCAPI_STATUS_NO_LICENSE_MANAGER
                msg = "NO LICENSE MANAGER"

            Case Else
                msg = "UNKNOWN ERROR"
        End Select

        Return msg
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetSCAPIErrText. Two pairs of codes share a text:
    ''' SW_KEY_NOT_AVAILABLE and SAS_STATUS_KEY_NOT_AVAILABLE both give "KEY NOT AVAILABLE", and
    ''' SW_VERIFY_FAILED and SAS_STATUS_VERIFY_FAILED both give "PKI VERIFY FAILED". The returned
    ''' text alone therefore cannot tell which of each pair was reported.
    ''' </summary>
    Public Function GetSASErrText(ByVal status As Integer) As String
        Dim msg As String = Space(100)
        Select Case status

            Case SW_WRONG_ALGORITHM
                msg = "WRONG ALGORITHM"


            Case SW_WRONG_RANDOM
                msg = "WRONG RANDOM"

            Case SW_WRONG_SAM_TYPE
                msg = "WRONG SAM TYPE"

            Case SW_SEED_LOCKED
                msg = "SEED LOCKED"


            Case SW_SEED_NOT_LOCKED
                msg = "SEED NOT LOCKED"


            Case SW_RANDOM_NOT_AVAILABLE
                msg = "RANDOM NOT AVAILABLE"


            Case SW_NOT_AVAILABLE
                msg = "NOT AVAILABLE"


            Case SW_NOT_SUPPORTED
                msg = "NOT SUPPORTED"


            Case SW_KEY_NOT_AVAILABLE
                msg = "KEY NOT AVAILABLE"


            Case SW_KEY_INCORRECT
                msg = "KEY INCORRECT"

            Case SW_GEN_PKI_KEY_FAILED
                msg = "GEN PKI KEY FAILED"

            Case SW_SIGN_FAILED
                msg = "PKI SIGN FAILED"

            Case SW_VERIFY_FAILED
                msg = "PKI VERIFY FAILED"

            Case SW_NOT_MATCH
                msg = "NOT MATCH"

            Case SW_LOADFILE_NOT_AVAILABLE
                msg = "LOADFILE NOT AVAILABLE"

            Case SW_INSTALL_NOT_AVAILABLE
                msg = "INSTALL NOT AVAILABLE"


            Case SW_APP_NOT_AVAILABLE
                msg = "APP NOT AVAILABLE"


            Case SW_PIN_NOT_AVAILABLE
                msg = "PIN NOT AVAILABLE"


            Case SW_CARD_NOT_SUPPORTED
                msg = "CARD NOT SUPPORTED"

            Case SW_NOT_ENABLED
                msg = "NOT ENABLED"


            Case SAS_STATUS_REQUEST_FAILED
                msg = "REQUEST FAILED"


            Case SAS_STATUS_INVALID_MESSAGE
                msg = "INVALID MESSAGE"


            Case SAS_STATUS_ALGO_NOT_AVAILABLE
                msg = "ALGORITHM NOT AVAILABLE"


            Case SAS_STATUS_AUTHEN_FAILED
                msg = "AUTHENTICATE TO SAS FAILED"


            Case SAS_STATUS_KEY_NOT_AVAILABLE
                msg = "KEY NOT AVAILABLE"


            Case SAS_STATUS_VERIFY_FAILED
                msg = "PKI VERIFY FAILED"


            ' Values defined in this module that have no case here, such as SW_ALGO_NOT_AVAILABLE
            ' (&H6F13) and the four SW_SERVICE_ codes, end up in this branch as "UNKNOWN ERROR".
            Case Else
                msg = "UNKNOWN ERROR"
        End Select

        Return msg
    End Function

    ''' <summary>
    ''' Returns directly from each branch instead of building msg. The four explicit codes are
    ''' checked first, and only then is the generic internal range tested; PB_E_FINALIZE_FAILED
    ''' (&amp;H36) gives the same text as that range.
    ''' </summary>
    Public Function GetPBErrText(ByVal status As Integer) As String
        Select Case status

            Case PB_VALIDATE_SCORE_INSUFFICIENT
                Return "VALIDATE SCORE INSUFFICIENT"

            Case PB_E_STORE_BIO_HEADER_FAILED
                Return "STORE BIO HEADER FAILED"

            Case PB_E_STORE_REF_DATA_FAILED
                Return "STORE REFERENCE DATA FAILED"

            Case PB_E_FINALIZE_FAILED
                Return "PRECISE BIO API INTERNAL ERROR"

            Case Else
                ' The range is inclusive at both ends, from 1 to 21. For example, 5 or 21 gives
                ' the internal-error text, while 0, 22 or any negative value gives "UNKNOWN
                ' ERROR". And evaluates both comparisons, which has no side effects here.
                If status >= PB_E_INTERNAL_MIN And status <= PB_E_INTERNAL_MAX Then
                    Return "PRECISE BIO API INTERNAL ERROR"
                Else
                    Return "UNKNOWN ERROR"
                End If

        End Select
    End Function
End Module
