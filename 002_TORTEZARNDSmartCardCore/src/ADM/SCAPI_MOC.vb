Imports System.Runtime.InteropServices

Namespace ADM
''' <summary> SCAPI Module </summary>

Public Module SCAPI_MOC

    ' Fingerprint ID
    Public Const FP_ID_1 As Short = 0
    ''' <summary>
    ''' Fingerprint IDs are zero-based: the first finger is 0 and the second is 1.
    ''' </summary>
    Public Const FP_ID_2 As Short = 1
    ' Fingerprint Option
    Public Const FP_OPTION_1 As Short = 0
    Public Const FP_OPTION_2 As Short = 1
    ''' <summary>
    ''' FP_OPTION_1_2 is its own value (2) for both fingers. It is not a bitwise combination of the
    ''' two single options, since 0 Or 1 gives 1.
    ''' </summary>
    Public Const FP_OPTION_1_2 As Short = 2
    ' Verify Fingerprint Status
    Public Const VERIFY_FP_STT_PASS As Short = +1     '//  Verifying Fingerprint is float_pass
    Public Const VERIFY_FP_STT_FAILED As Short = -1     '//  Verifying Fingerprint is float_failed
    'Parameters
    Public Const PB_NOT_PRESENT As Short = 0        ' Finger is not present 
    Public Const PB_PRESENT As Short = 1        ' Finger is present 
    'Direction
    'The center of finger is 0 "left 1 pixel of finger is 255 & right 1 pixel of finger is 255" "then if finger is up (lower than center) then is positive value"
    '															and if finger is down (upper than center) then is negative value.
    Public Const PB_DIRECTION_NONE As Short = 0        ' The finger position is now correct.
    ''' <summary>
    ''' Direction values are bit flags: up 1, down 2, left 4, right 8. Diagonal moves are their
    ''' sums, e.g. UP_LEFT 5 = 1 + 4 and DOWN_RIGHT 10 = 2 + 8.
    ''' </summary>
    Public Const PB_DIRECTION_UP As Short = 1        ' Move finger up.
    Public Const PB_DIRECTION_DOWN As Short = 2        ' Move finger down.
    Public Const PB_DIRECTION_LEFT As Short = 4        ' Move finger left.
    Public Const PB_DIRECTION_UP_LEFT As Short = 5        ' Move finger up and left.
    Public Const PB_DIRECTION_DOWN_LEFT As Short = 6        ' Move finger down and left.
    Public Const PB_DIRECTION_RIGHT As Short = 8        ' Move finger right.
    Public Const PB_DIRECTION_UP_RIGHT As Short = 9        ' Move finger up and right.
    Public Const PB_DIRECTION_DOWN_RIGHT As Short = 10        ' Move finger down and right.
    'Condition
    Public Const PB_CONDITION_UNKNOWN As Short = 0        ' Unknown finger condition
    Public Const PB_CONDITION_OK As Short = 1        ' The finger condition is OK. (2) 
    ''' <summary>
    ''' Negative values report a problem (dry -1, wet -2), zero is unknown and 1 is OK.
    ''' </summary>
    Public Const PB_CONDITION_DRY As Short = -1        ' The finger condition is too dry.
    Public Const PB_CONDITION_WET As Short = -2        ' The finger condition is too wet.
    'Quality
    Public Const PB_QUALITY_UNACCEPTABLE_MIN As Short = 0        ' quality = 0-25/100 (It cannot be used for fingerprint identification.)
    ''' <summary>
    ''' These are inclusive upper bounds that GetQualityMsg tests in ascending order, giving the
    ''' bands 0-25, 26-50, 51-75 and 76-100.
    ''' </summary>
    Public Const PB_QUALITY_UNACCEPTABLE_MAX As Short = 25        ' quality = 0-25/100 (It cannot be used for fingerprint identification.)
    Public Const PB_QUALITY_MARGONAL_MAX As Short = 50        ' quality = 26-50/100 (quality is not enough for fingerprint identification.)
    Public Const PB_QUALITY_ADEQUATE_MAX As Short = 75        ' quality = 51-75/100 (quality is enough for fingerprint identification.)
    Public Const PB_QUALITY_EXCELLENT_MAX As Short = 100       ' quality = 76-100/100 (quality is excellent for fingerprint identification.)

    ''' <summary>
    ''' Each native call returns a Short result, and most also report a card status through a ByRef
    ''' Integer. A Declare without Ansi, Unicode or Auto marshals String arguments as ANSI.
    ''' </summary>
    Public Declare Function SetRequiredFP Lib "scapi_adm.dll" (ByVal fp_opt As Integer, ByVal share_data As Integer, ByRef status As Integer) As Short
    Public Declare Function GetStatusBio Lib "scapi_adm.dll" (ByRef version As String, _
                                                              ByRef bio_version As String, _
                                                              ByRef state As Integer, _
                                                              ByRef fp1_tryremain As Integer, _
                                                              ByRef fp2_tryremain As Integer, _
                                                              ByRef status As Integer) As Short

    Public Declare Function MOC_Init Lib "scapi_adm.dll" (ByRef status As Integer) As Short
    Public Declare Function MOC_GetImageInfo Lib "scapi_adm.dll" (ByRef width_pixel As Integer, _
                                                               ByRef height_pixel As Integer, _
                                                               ByRef res_dpi As Integer, _
                                                               ByRef image_size As Integer, _
                                                               ByRef status As Integer) As Short


    Public Declare Function MOC_ShowImage Lib "scapi_adm.dll" (ByVal hdc As Integer, _
                                                            ByVal pos_x As Integer, _
                                                            ByVal pos_y As Integer, _
                                                            ByRef f_present As Integer, _
                                                            ByRef f_direction As Integer, _
                                                            ByRef status As Integer) As Short


    Public Declare Function MOC_ShowImageFile Lib "scapi_adm.dll" (ByRef fp_file As String, _
                                                              ByRef f_present As Integer, _
                                                              ByRef f_direction As Integer, _
                                                              ByRef status As Integer) As Short


    Public Declare Function MOC_SnapImage Lib "scapi_adm.dll" (ByVal fp_id As Integer, ByRef status As Integer) As Short
    Public Declare Function MOC_VerifyFP Lib "scapi_adm.dll" (ByVal fp_id As Integer, ByRef verify_status As Integer, ByRef status As Integer) As Short
    Public Declare Function MOC_CreateFP Lib "scapi_adm.dll" (ByRef status As Integer) As Short
    Public Declare Function MOC_ValidateFP Lib "scapi_adm.dll" (ByRef validate_score As Integer, ByRef status As Integer) As Short

    Public Declare Function MOC_EnrollFP Lib "scapi_adm.dll" (ByVal fp_id As Integer,
                                                              ByRef status As Integer) As Short
    Public Declare Function MOC_GetCapturedInfo Lib "scapi_adm.dll" (ByRef f_present As Integer, _
                                                                     ByRef f_direction As Integer, _
                                                                     ByRef f_condition As Integer, _
                                                                     ByRef img_quality As Integer, _
                                                                     ByRef status As Integer) As Short
    Public Declare Function MOC_GetCapturedQuality Lib "scapi_adm.dll" (ByRef img_quality As Integer, _
                                                              ByRef tp_quality As Integer, _
                                                              ByRef status As Integer) As Short
    Public Declare Function MOC_GetFwInfo Lib "scapi_adm.dll" (ByRef version As String, _
                                                                ByRef version_len As Integer, _
                                                                ByRef status As Integer) As Short


    ''' <summary>Get card biometric status</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="err_code">Error code</param>
    ''' <param name="version">AID version</param>
    ''' <param name="fp1_try">Number of remaining Fingerprint Try</param>
    ''' <param name="fp2_try">Number of remaining Fingerprint Try</param>
    ''' <returns>Error code</returns>
    Public Function GetStatus_BIO(ByVal card_type As Integer, _
                                  ByRef version As String, _
                                  ByRef fp1_try As Integer, _
                                  ByRef fp2_try As Integer, _
                                  ByRef err_code As Integer) _
                                              As Short
        Dim result As Short
        Dim bio_version As String
        Dim state, status As Integer

        ' The native result is returned unchanged. fp1_try, fp2_try and version are written
        ' straight into the caller's variables by the native call.
        result = GetStatusBio(version, bio_version, state, fp1_try, fp2_try, status)
        If result = 0 Then
        End If

        ' err_code is assigned on every path, including when result is non-zero, so callers need
        ' both values.
        err_code = status
        Return result
    End Function

    ''' <summary>Set required fingerprint option.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="fp_opt">Kind of fingerprint which is required FP_OPTION_1 , FP_OPTION_2 or FP_OPTION_1_2</param>
    ''' <param name="share_data">FALSE/TRUE, true = share data between FP1 and FP2</param>
    ''' <param name="err_code">Error code</param>
    Public Function SetRequired_FP(ByVal card_type As Integer, _
                                    ByVal fp_opt As Integer, _
                                    ByVal share_data As Integer, _
                                    ByRef err_code As Integer) _
                                                    As Short

        Dim result As Short
        Dim status As Integer

        ' This follows the same convention as GetStatus_BIO: the native result is returned and the
        ' status is copied to err_code whatever the result.
        result = SetRequiredFP(fp_opt, share_data, status)
        If result = 0 Then
        End If

        SetRequired_FP = result

        err_code = status
    End Function

    ''' <summary>Get Direction Fingerprint.</summary>
    ''' <param name="direction">Direction of message.</param>
    Public Function GetFpDirectionMsg(ByVal direction As Integer) As String
        Dim msg As String = ""
        ' Values not listed fall through and return an empty string, e.g. 3 (up and down together)
        ' or 12 (left and right together).
        Select Case direction
            Case PB_DIRECTION_NONE
                msg = "The finger position is now correct."
            Case PB_DIRECTION_UP
                msg = "Move finger up."
            Case PB_DIRECTION_DOWN
                msg = "Move finger down."
            Case PB_DIRECTION_LEFT
                msg = "Move finger left."
            Case PB_DIRECTION_UP_LEFT
                msg = "Move finger up and left."
            Case PB_DIRECTION_DOWN_LEFT
                msg = "Move finger down and left."
            Case PB_DIRECTION_RIGHT
                msg = "Move finger right."
            Case PB_DIRECTION_UP_RIGHT
                msg = "Move finger up and right."
            Case PB_DIRECTION_DOWN_RIGHT
                msg = "Move finger down and right."
        End Select
        Return msg

    End Function
    ''' <summary>Get object fingerprint condition.</summary>
    ''' <param name="condition">Condition of fingerprint.</param>
    Public Function GetFpConditionMsg(ByVal condition As Integer) As String
        Dim msg As String = ""
        ' Any value outside -2 to 1 matches no case and returns an empty string.
        Select Case condition
            Case PB_CONDITION_OK
                msg = "The finger condition is OK"
            Case PB_CONDITION_DRY
                msg = "The finger condition is too dry"
            Case PB_CONDITION_WET
                msg = "The finger condition is too wet"
            Case PB_CONDITION_UNKNOWN
                msg = "Unknown finger condition"
        End Select
        Return msg
    End Function

    Public Function GetQualityMsg(ByVal quality As Integer) As String
        Dim msg As String = ""
        ' Each band starts one above the previous bound: 25 is Unacceptable, 26 Margonal, 75
        ' Adequate, 76 Excellent. Negative values land in Unacceptable, and values above 100 match
        ' no branch and return an empty string.
        If quality <= PB_QUALITY_UNACCEPTABLE_MAX Then
            msg = "quality = " & quality & "/100 (Unacceptable)"
        ElseIf quality <= PB_QUALITY_MARGONAL_MAX Then
            msg = "quality = " & quality & "/100 (Margonal)"
        ElseIf quality <= PB_QUALITY_ADEQUATE_MAX Then
            msg = "quality = " & quality & "/100 (Adequate)"
        ElseIf quality <= PB_QUALITY_EXCELLENT_MAX Then
            msg = "quality = " & quality & "/100 (Excellent)"
        End If

        Return msg

    End Function

End Module
End Namespace
