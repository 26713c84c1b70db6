' Gathers the fingerprint side of scapi_ope.dll: constants for finger IDs, options, verification
' results and captured-image feedback, the BIO and MOC native declarations, and a few helpers.
' GetStatus_BIO and SetRequired_FP each forward their arguments to one native call, copy the
' native status into err_code and return the native code, the same pattern as the reader wrappers.
' The three message functions are pure lookups that turn direction, condition and quality numbers
' into English text, and they return Nothing for any value they do not recognise. None of the
' routines here keeps state between calls.
Option Strict Off
Option Explicit On

Namespace OPE
Public Module SCAPI_MOC
    ' FP function paramters.
    Public Const FP_ID_1 As Short = 0
    Public Const FP_ID_2 As Short = 1
    Public Const FP_OPTION_1 As Short = 0
    Public Const FP_OPTION_2 As Short = 1
    Public Const FP_OPTION_1_2 As Short = 2


    '
    ' Verify fingerprint Stutas
    '
    Public Const VERIFY_FP_STT_PASS As Short = 1
    Public Const VERIFY_FP_STT_FAILED As Short = -1


    '
    ' Constant relate to GetImageInfo
    '
    Public Const PB_NOT_PRESENT As Short = 0
    Public Const PB_PRESENT As Short = 1

    ''' <summary>
    ''' Directions are bit flags: up is 1, down 2, left 4 and right 8. The diagonal values are sums
    ''' of two flags, for example up and left is 1 + 4 = 5 and down and right is 2 + 8 = 10.
    ''' </summary>
    Public Const PB_DIRECTION_NONE As Short = 0
    Public Const PB_DIRECTION_UP As Short = 1
    Public Const PB_DIRECTION_DOWN As Short = 2
    Public Const PB_DIRECTION_LEFT As Short = 4
    Public Const PB_DIRECTION_UP_LEFT As Short = 5
    Public Const PB_DIRECTION_DOWN_LEFT As Short = 6
    Public Const PB_DIRECTION_RIGHT As Short = 8
    Public Const PB_DIRECTION_UP_RIGHT As Short = 9
    Public Const PB_DIRECTION_DOWN_RIGHT As Short = 10

    Public Const PB_CONDITION_UNKNOWN As Short = 0
    Public Const PB_CONDITION_OK As Short = 1
    Public Const PB_CONDITION_DRY As Short = -1
    Public Const PB_CONDITION_WET As Short = -2

    ''' <summary>
    ''' GetQualityMsg uses only the upper bounds. Each band runs from just above the previous
    ''' maximum to its own maximum, so 26 to 50 is the Margonal band and 51 to 75 is Adequate.
    ''' </summary>
    Public Const PB_QUALITY_UNACCEPTABLE_MIN As Short = 0
    Public Const PB_QUALITY_UNACCEPTABLE_MAX As Short = 25
    Public Const PB_QUALITY_MARGONAL_MAX As Short = 50
    Public Const PB_QUALITY_ADEQUATE_MAX As Short = 75
    Public Const PB_QUALITY_EXCELLENT_MAX As Short = 100


    '
    '  Prototype of BIO APIs.
    '
    Declare Function SetRequiredFP Lib "scapi_ope.dll" (ByVal fp_opt As Integer, ByVal share_data As Integer, ByRef status As Integer) As Short
    ''' <summary>
    ''' version and bio_version are ByVal strings that the library writes into, so they need
    ''' preallocated room. The state and the remaining-try counts come back through the ByRef
    ''' integers.
    ''' </summary>
    Declare Function GetStatusBio Lib "scapi_ope.dll" (ByVal version As String, ByVal bio_version As String, ByRef state As Integer, ByRef fp1_tryremain As Integer, ByRef fp2_tryremain As Integer, ByRef status As Integer) As Short

    ' MOC APIs
    Declare Function MOC_Init Lib "scapi_ope.dll" (ByRef status As Integer) As Short
    Declare Function MOC_GetImageInfo Lib "scapi_ope.dll" (ByRef width_pixel As Integer, ByRef height_pixel As Integer, ByRef res_dpi As Integer, ByRef image_size As Integer, ByRef status As Integer) As Short
    Declare Function MOC_ShowImage Lib "scapi_ope.dll" (ByVal hdc As Integer, ByVal pos_x As Integer, ByVal pos_y As Integer, ByRef f_present As Integer, ByRef f_direction As Integer, ByRef status As Integer) As Short
    Declare Function MOC_ShowImageFile Lib "scapi_ope.dll" (ByVal fp_file As String, ByRef f_present As Integer, ByRef f_direction As Integer, ByRef status As Integer) As Short
    Declare Function MOC_SnapImage Lib "scapi_ope.dll" (ByVal fp_id As Integer, ByRef status As Integer) As Short
    Declare Function MOC_VerifyFP Lib "scapi_ope.dll" (ByVal fp_id As Integer, ByRef verify_status As Integer, ByRef status As Integer) As Short
    Declare Function MOC_CreateFP Lib "scapi_ope.dll" (ByRef status As Integer) As Short
    Declare Function MOC_ValidateFP Lib "scapi_ope.dll" (ByRef validate_score As Integer, ByRef status As Integer) As Short
    Declare Function MOC_EnrollFP Lib "scapi_ope.dll" (ByVal fp_id As Integer, ByRef status As Integer) As Short
    ''' <summary>
    ''' f_direction, f_condition and img_quality come back as plain integers, which the message
    ''' helpers below can translate into text.
    ''' </summary>
    Declare Function MOC_GetCapturedInfo Lib "scapi_ope.dll" (ByRef f_present As Integer, ByRef f_direction As Integer, ByRef f_condition As Integer, ByRef img_quality As Integer, ByRef status As Integer) As Short
    Declare Function MOC_GetCapturedQuality Lib "scapi_ope.dll" (ByRef img_quality As Integer, ByRef tp_quality As Integer, ByRef status As Integer) As Short
    'get fw
    Declare Function MOC_GetFwInfo Lib "scapi_ope.dll" (ByVal version As String, ByRef version_len As Integer, ByRef status As Integer) As Short

#Region "Method"

    '------------------------------------------------------------------------------------------------'
    Public Function GetStatus_BIO(ByVal card_type As Integer, ByRef version As String, ByRef fp1_try As Integer, ByRef fp2_try As Integer, ByRef err_code As Integer) As Short

        Dim rtncode As Short
        Dim status As Integer

        Dim bio_version As String = Nothing
        Dim state As Integer

        ' AID MUST BE SWITCH TO ACM AID's BEFORE CALL THIS FUNCTION

        rtncode = GetStatusBio(version, bio_version, state, fp1_try, fp2_try, status)
        If rtncode Then
        Else

        End If

        ' err_code and the return value are assigned on every path, so a caller sees the native
        ' status even when rtncode is nonzero.
        err_code = status
        GetStatus_BIO = rtncode

    End Function
    '------------------------------------------------------------------------------------------------'
    Public Function SetRequired_FP(ByVal card_type As Integer, ByVal fp_opt As Integer, ByVal share_data As Integer, ByRef err_code As Integer) As Short

        Dim rtncode As Short
        Dim status As Integer

        ' fp_opt and share_data reach the library unchanged, with no range check done in this
        ' wrapper.
        rtncode = SetRequiredFP(fp_opt, share_data, status)
        If rtncode Then
        Else
        End If

        SetRequired_FP = rtncode
        err_code = status

    End Function

    '------------------------------------------------------------------------------------------------'
    Public Function GetFpDirectionMsg(ByVal direction As Integer) As String

        ' Select Case compares the Integer argument with the Short constants after widening, so
        ' each case needs an exact match. Combinations with no constant, such as 3 (up plus down)
        ' or 12 (left plus right), match nothing and fall through to Nothing.
        Select Case direction
            Case PB_DIRECTION_NONE
                GetFpDirectionMsg = "The finger position is now correct."
                Exit Function
            Case PB_DIRECTION_UP
                GetFpDirectionMsg = "Move finger up."
                Exit Function
            Case PB_DIRECTION_DOWN
                GetFpDirectionMsg = "Move finger down."
                Exit Function
            Case PB_DIRECTION_LEFT
                GetFpDirectionMsg = "Move finger left."
                Exit Function
            Case PB_DIRECTION_UP_LEFT
                GetFpDirectionMsg = "Move finger up and left."
                Exit Function
            Case PB_DIRECTION_DOWN_LEFT
                GetFpDirectionMsg = "Move finger down and left."
                Exit Function
            Case PB_DIRECTION_RIGHT
                GetFpDirectionMsg = "Move finger right."
                Exit Function
            Case PB_DIRECTION_UP_RIGHT
                GetFpDirectionMsg = "Move finger up and right."
                Exit Function
            Case PB_DIRECTION_DOWN_RIGHT
                GetFpDirectionMsg = "Move finger down and right."
                Exit Function
        End Select

        ' Reached only when no case matched, which covers any value outside the nine defined
        ' directions.
        GetFpDirectionMsg = Nothing

    End Function


    '------------------------------------------------------------------------------------------------'
    Public Function GetFpConditionMsg(ByVal condition As Integer) As String
        ' Condition codes are 1 for OK, 0 for unknown, -1 for dry and -2 for wet. Any other
        ' number, for example -3, returns Nothing.
        Select Case condition
            Case PB_CONDITION_OK
                GetFpConditionMsg = "The finger condition is OK"
                Exit Function
            Case PB_CONDITION_DRY
                GetFpConditionMsg = "The finger condition is too dry"
                Exit Function
            Case PB_CONDITION_WET
                GetFpConditionMsg = "The finger condition is too wet"
                Exit Function
            Case PB_CONDITION_UNKNOWN
                GetFpConditionMsg = "Unknown finger condition"
                Exit Function
        End Select

        GetFpConditionMsg = Nothing

    End Function


    '------------------------------------------------------------------------------------------------'
    Public Function GetQualityMsg(ByVal quality As Integer) As String

        ' The bands are tested in ascending order and the first bound that holds wins. For 60, the
        ' tests against 25 and 50 fail and the test against 75 passes, giving "quality = 60/100
        ' (Adequate)". Because no lower bound is checked, a negative value also lands in the
        ' Unacceptable band.
        If (quality <= PB_QUALITY_UNACCEPTABLE_MAX) Then
            GetQualityMsg = "quality = " & quality & "/100 (Unacceptable)"
            Exit Function
        End If

        If (quality <= PB_QUALITY_MARGONAL_MAX) Then
            GetQualityMsg = "quality = " & quality & "/100 (Margonal)"
            Exit Function
        End If

        If (quality <= PB_QUALITY_ADEQUATE_MAX) Then
            GetQualityMsg = "quality = " & quality & "/100 (Adequate)"
            Exit Function
        End If

        If (quality <= PB_QUALITY_EXCELLENT_MAX) Then
            GetQualityMsg = "quality = " & quality & "/100 (Excellent)"
            Exit Function
        End If

        ' Only values above 100 reach this line, so they yield Nothing instead of a message.
        GetQualityMsg = Nothing

    End Function

#End Region

    '------------------------------------------------------------------------------------------------'

End Module
End Namespace
