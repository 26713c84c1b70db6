' Declares constants and native entry points in scapi_adm.dll for reading applet information,
' reading data blocks, match-status requests, switching authorization, and verifying, changing and
' overwriting PINs, with a wrapper function for most of them. Each wrapper hands its arguments to
' the matching Declare and lets the native code fill a local status integer. It then copies that
' status into err_code and returns the native Short, so callers get two results: the return value
' and err_code. The card_type argument that every wrapper accepts is never passed to the native
' layer. The PIN wrappers also route the remaining-try count through a local variable and copy it
' out only when the native return is nonzero.
Imports System.Runtime.InteropServices

Namespace ADM
''' <summary> SCAPI Module </summary>
Public Module SCAPI_OPE
    ' Applet State (AID_state )

    Public Const APPLET_STATE_ADMINISTRATOR As Short = &H4S
    ''' <summary>
    ''' The three applet states are distinct single bits (4, 8 and 128), so a state value can be
    ''' tested against each one with And as well as compared for equality.
    ''' </summary>
    Public Const APPLET_STATE_OPERATIONAL As Short = &H8S
    Public Const APPLET_STATE_LOCKED As Short = &H80S
    ' Authentication status
    Public Const AUTH_STATUS_AUTHENTICATED As Short = 1
    Public Const AUTH_STATUS_NOT_AUTHENTICATE As Short = 0
    ' PIN ID
    Public Const PIN_ID_1 As Short = 0
    ''' <summary>
    ''' PIN IDs are zero-based: PIN_ID_1 is 0 and PIN_ID_2 is 1. These are the pin_id values passed
    ''' through to the verify, change and overwrite calls below.
    ''' </summary>
    Public Const PIN_ID_2 As Short = 1
    ' PIN size
    Public Const pin_size As Short = 32
    ' Share Data ADM (share_data)
    Public Const AUTHORIZE_FP As Short = 0
    Public Const AUTHORIZE_PIN As Short = 1
    ' verify PIN
    Public Const VERIFY_PIN_STT_PASS As Short = +1     '//  Verifying PIN is float_pass
    ''' <summary>
    ''' Pass is +1 and failure is -1, so a value of 0 matches neither constant.
    ''' </summary>
    Public Const VERIFY_PIN_STT_FAILED As Short = -1     '//  Verifying PIN is float_failed
    ' Card object data block ID
    Public Const DATA_BLOCK_MOI_1 As Short = 0
    ''' <summary>
    ''' Block IDs restart at 0 in each group: MOI blocks are 0 to 2, HTH blocks 0 to 1, and NEP and
    ''' MOE each have only block 0. A numeric block_id alone therefore does not say which group it
    ''' belongs to.
    ''' </summary>
    Public Const DATA_BLOCK_MOI_2 As Short = 1
    Public Const DATA_BLOCK_MOI_3 As Short = 2
    Public Const DATA_BLOCK_HTH_1 As Short = 0
    Public Const DATA_BLOCK_HTH_2 As Short = 1
    Public Const DATA_BLOCK_NEP_1 As Short = 0
    Public Const DATA_BLOCK_MOE_1 As Short = 0
    ' Share data
    Public Const SHARE_DATA_NONE As Short = &H0S
    ''' <summary>
    ''' &amp;H8000 without a type suffix is the Integer 32768, and this constant is declared Int32
    ''' so it keeps that positive value. The Short literal &amp;H8000S would be -32768 instead.
    ''' </summary>
    Public Const SHARE_DATA_MOI As Int32 = &H8000      ' FP and PIN of MOI data were shared.
    ''' <summary>
    ''' The REQ_TYPE and REQ_MODE values are passed unchanged by GetMatch_Status as req_type and
    ''' req_mode.
    ''' </summary>
    Public Const REQ_TYPE_NORMAL As Short = 0
    Public Const REQ_TYPE_3DES As Short = 1
    Public Const REQ_TYPE_RSA As Short = 2
    Public Const REQ_MODE_ENCRYPT As Short = 0
    Public Const REQ_MODE_DECRYPT As Short = 1

    'Match Status
    Public Const MATCH_STATUS_NOT_MATCH As Short = &H0S

    ''' <summary>
    ''' MATCH (1) and MATCHED (2) are separate codes, so a test for one value does not catch the
    ''' other.
    ''' </summary>
    Public Const MATCH_STATUS_MATCH As Short = &H1S

    Public Const MATCH_STATUS_MATCHED As Short = &H2S

    Public Const MATCH_STATUS_BLOCK_SIZE As Short = &H96S      ' 150 Byte == 1200 bits

    ''' <summary>
    ''' Declare without Ansi, Unicode or Auto uses ANSI string marshalling, and that applies to
    ''' every String argument in this module. Here the second native argument receives the applet
    ''' state, and the last one receives the error status.
    ''' </summary>
    Public Declare Function GetInfoADM Lib "scapi_adm.dll" (ByRef version As String, _
                                                           ByRef status As Integer, _
                                                           ByRef authorize As Integer, _
                                                           ByRef laser_number As String, ByRef err_status As Integer) As Short

    Public Declare Function GetInfoACM Lib "scapi_adm.dll" (ByRef version As String, _
                                                             ByRef auth_status As Integer, _
                                                             ByRef status As Integer) As Short

    ''' <summary>
    ''' share_data here is a String, unlike the Integer share_data taken by VerifyPIN and
    ''' VerifyPIN_OBJ.
    ''' </summary>
    Public Declare Function GetInfoTemplate Lib "scapi_adm.dll" (ByRef version As String, _
                                                                 ByRef status As Integer, _
                                                                 ByRef share_data As String, ByRef err_status As Integer) As Short

    ''' <summary>
    ''' block_id, offset and data_size go in by value. data_buf is passed by reference so that the
    ''' native call can write the data it reads into it.
    ''' </summary>
    Public Declare Function ReadData Lib "scapi_adm.dll" (ByVal block_id As Integer, _
                                                         ByVal offset As Integer, _
                                                         ByVal data_size As Integer, _
                                                         ByRef data_buf As String, _
                                                         ByRef status As Integer) As Short


    ''' <summary>
    ''' Its parameter list is identical to ReadData's. Only the entry point in the DLL differs.
    ''' </summary>
    Public Declare Function ReadDataRaw Lib "scapi_adm.dll" (ByVal block_id As Integer, _
                                                             ByVal offset As Integer, _
                                                             ByVal data_size As Integer, _
                                                             ByRef data_buf As String, _
                                                             ByRef status As Integer) As Short

    ''' <summary>
    ''' Input and output are carried as Strings with explicit sizes. in_size is passed by value,
    ''' while out_size and match_stt are written back by the native call.
    ''' </summary>
    Public Declare Function GetMatchStatus Lib "scapi_adm.dll" (ByVal req_type As Integer, _
                                                ByVal req_mode As Integer, _
                                                ByRef in_buf As String, _
                                                ByVal in_size As Integer, _
                                                ByRef out_buf As String, _
                                                ByRef out_size As Integer, _
                                                ByRef match_stt As Integer, _
                                                ByRef status As Integer) As Short

    ''' <summary>
    ''' Same parameter list as GetMatchStatus, but a separate native entry point.
    ''' </summary>
    Public Declare Function GetMatchStatus_Session Lib "scapi_adm.dll" (ByVal req_type As Integer, _
                                                          ByVal req_mode As Integer, _
                                                          ByRef in_buf As String, _
                                                          ByVal in_size As Integer, _
                                                          ByRef out_buf As String, _
                                                          ByRef out_size As Integer, _
                                                          ByRef match_stt As Integer, _
                                                          ByRef status As Integer) As Short

    Public Declare Function SwitchAuthorize Lib "scapi_adm.dll" (ByRef status As Integer) As Short

    ''' <summary>
    ''' Unlike the other Declares, it has no status argument, so the only result besides dpin and
    ''' dpin_len is the Short return value.
    ''' </summary>
    Public Declare Function DerivePIN Lib "scapi_adm.dll" (ByRef pin As String, _
                                                            ByVal pin_len As Integer, _
                                                            ByRef dpin As String, _
                                                            ByRef dpin_len As Integer) As Short

    Public Declare Function VerifyPIN Lib "scapi_adm.dll" (ByVal pin_id As Integer, _
                                                           ByVal share_data As Integer, _
                                                           ByRef try_remain As Integer, _
                                                           ByRef status As Integer) As Short

    ''' <summary>
    ''' Only pin_id is passed in. No PIN text crosses this call, unlike ChangePIN_OBJ, which takes
    ''' current and new OID strings.
    ''' </summary>
    Public Declare Function ChangePIN Lib "scapi_adm.dll" (ByVal pin_id As Integer, _
                                                            ByRef try_remain As Integer, _
                                                            ByRef status As Integer) As Short

    Public Declare Function OverwritePIN1 Lib "scapi_adm.dll" (ByRef status As Integer) As Short


    ''' <summary>
    ''' Object variant of VerifyPIN: it adds pin_oid by reference and otherwise takes the same
    ''' arguments.
    ''' </summary>
    Public Declare Function VerifyPIN_OBJ Lib "scapi_adm.dll" (ByVal pin_id As Integer, _
                                                               ByRef pin_oid As String, _
                                                               ByVal share_data As Integer, _
                                                               ByRef try_remain As Integer, _
                                                               ByRef status As Integer) As Short

    ''' <summary>
    ''' cpin_oid is the current value and npin1_oid and npin2_oid the new ones. try_remain is
    ''' written back just as it is in ChangePIN.
    ''' </summary>
    Public Declare Function ChangePIN_OBJ Lib "scapi_adm.dll" (ByVal pin_id As Integer, _
                                                            ByRef cpin_oid As String, _
                                                            ByRef npin1_oid As String, _
                                                            ByRef npin2_oid As String, _
                                                            ByRef try_remain As Integer, _
                                                            ByRef status As Integer) As Short

    Public Declare Function OverwritePIN1_OBJ Lib "scapi_adm.dll" (ByRef pin_oid As String, ByRef status As Integer) As Short

    ''' <summary>Get ADM Information.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="err_code">Error code.</param>
    ''' <param name="version">Version</param>
    ''' <param name="state">State of ADM</param>
    ''' <param name="authorize">Information of Authorize Parameter</param>
    ''' <param name="laser_number">Laser Number of card.</param>
    Public Function GetInfo_ADM(ByVal card_type As Integer, _
                                ByRef version As String, _
                                ByRef state As Integer, _
                                ByRef authorize As Integer, _
                                ByRef laser_number As String, _
                                ByRef err_code As Integer) _
                                                    As Short


        Dim result As Short
        Dim status As Integer

        ' The caller's state variable goes into the native status slot, and the local status goes
        ' into err_status. As a result the applet state ends up in state, and the error code ends
        ' up in err_code.
        result = GetInfoADM(version, state, authorize, laser_number, status)
        If result = 0 Then


        End If
        ' The return value is set by assigning to the function name. err_code is then copied from
        ' status whatever the result was.
        GetInfo_ADM = result
        err_code = status

    End Function

    ''' <summary>Get ACM information.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="version">Version</param>
    ''' <param name="auth_status">TRUE/FALSE, TRUE = authenticated</param>
    ''' <param name="err_code">Error code</param>
    Public Function GetInfo_ACM(ByVal card_type As Integer, _
                                ByRef version As String, _
                                ByRef auth_status As Integer, _
                                ByRef err_code As Integer) _
                                                    As Short


        Dim result As Short
        Dim status As Integer

        ' version and auth_status are ByRef in both the wrapper and the Declare, so the native
        ' call writes the caller's variables directly.
        result = GetInfoACM(version, auth_status, status)
        If result = 0 Then


        End If
        GetInfo_ACM = result

        ' err_code is assigned on every path, including a nonzero native result.
        err_code = status
    End Function

    ''' <summary>Get Template information.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="version">Template version</param>
    ''' <param name="state">State of Card Manager applet.</param>
    ''' <param name="share_data">share data list</param>
    ''' <param name="err_code">Error code</param>
    Public Function GetInfo_Template(ByVal card_type As Integer, _
                            ByRef version As String, _
                            ByRef state As Integer, _
                            ByRef share_data As String, _
                            ByRef err_code As Integer) _
                                            As Short


        Dim result As Short
        Dim status As Integer

        ' The mapping matches GetInfo_ADM: state fills the native status slot, and the local
        ' status carries the error code out to err_code.
        result = GetInfoTemplate(version, state, share_data, status)
        If result = 0 Then


        End If
        GetInfo_Template = result
        err_code = status
    End Function

    ''' <summary>Read data from specified object block.</summary>
    ''' <param name="card_type">card_type Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="block_id">Block ID param Data's ID</param>
    ''' <param name="offset">Offset param Read data from specific offset</param>
    ''' <param name="data_size">Number bytes of data to read.</param>
    ''' <param name="dataBuf">Buffer containing data.</param>
    ''' <param name="err_code">Error code</param>
    Public Function Read_Data(ByVal card_type As Integer, _
                            ByVal block_id As Integer, _
                            ByVal offset As Integer, _
                            ByVal data_size As Integer, _
                            ByRef dataBuf As String, _
                            ByRef err_code As Integer) _
                                            As Short


        Dim result As Short
        Dim status As Integer

        ' dataBuf is ByRef in both layers, so whatever the native call puts into it reaches the
        ' caller. data_size is the requested byte count and is not checked against dataBuf here.
        result = ReadData(block_id, offset, data_size, dataBuf, status)
        If result = 0 Then


        End If
        Read_Data = result
        err_code = status
    End Function

    ''' <summary>
    ''' Same shape as Read_Data, but it calls ReadDataRaw. Results come back through dataBuf,
    ''' err_code and the returned Short.
    ''' </summary>
    Public Function Read_Data_Raw(ByVal card_type As Integer, _
                            ByVal block_id As Integer, _
                            ByVal offset As Integer, _
                            ByVal data_size As Integer, _
                            ByRef dataBuf As String, _
                            ByRef err_code As Integer) _
                                            As Short


        Dim result As Short
        Dim status As Integer

        result = ReadDataRaw(block_id, offset, data_size, dataBuf, status)
        If result = 0 Then


        End If
        Read_Data_Raw = result
        err_code = status
    End Function

    ''' <summary>Get Match Status</summary>
    ''' <param name="card_type">card_type (0 = contact, 1 = contactless).</param>
    ''' <param name="req_type">req_type optional type.</param>
    ''' <param name="req_mode">req_mode optional mode.</param>
    ''' <param name="in_buf">in_buf input binary data</param>
    ''' <param name="in_size">in_size param of input binary data</param>
    ''' <param name="out_buf">out_buf binary output data</param>
    ''' <param name="out_size">out_size param of input data.</param>
    ''' <param name="match_status">match_status = (True/False)</param>
    ''' <param name="err_code">Error code</param>
    Public Function GetMatch_Status(ByVal card_type As Integer, _
                          ByVal req_type As Integer, _
                          ByVal req_mode As Integer, _
                          ByVal in_buf As String, _
                          ByVal in_size As Integer, _
                          ByRef out_buf As String, _
                          ByRef out_size As Integer, _
                          ByRef match_status As Integer, _
                          ByRef err_code As Integer) _
                                          As Short


        Dim result As Short
        Dim status As Integer

        ' in_buf is ByVal in this wrapper but ByRef in the Declare, so the native call gets a
        ' reference to the wrapper's own copy. Any change the native call makes to it therefore
        ' never reaches the caller. out_buf, out_size and match_status are ByRef throughout and
        ' are written back directly.
        result = GetMatchStatus(req_type, req_mode, in_buf, in_size, out_buf, out_size, match_status, status)
        If result = 0 Then


        End If
        GetMatch_Status = result
        err_code = status

    End Function

    ''' <summary>End Administrator session.</summary>
    ''' <param name="card_type">card_type (0 = contact, 1 = contactless).</param>
    ''' <param name="err_code">Error code</param>
    Public Function Switch_Authorize(ByVal card_type As Integer, _
                                     ByRef err_code As Integer) _
                                                    As Short

        Dim result As Short
        Dim status As Integer

        ' The native call takes only a status argument. No card or session data is passed, so
        ' which authorization is switched is decided entirely inside the DLL.
        result = SwitchAuthorize(status)
        If result = 0 Then

        End If
        Switch_Authorize = result
        err_code = status

    End Function

    ''' <summary>Verify PIN in contact or contactless mode</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="pin_id">Pin ID of verifying PIN</param>
    ''' <param name="share_data">Share data between PIN and FP</param>
    ''' <param name="try_remain">Number of remaining try</param>
    ''' <param name="err_code">Error code</param>
    Public Function Verify_PIN(ByVal card_type As Integer, _
                              ByVal pin_id As Integer, _
                              ByVal share_data As Integer, _
                              ByRef try_remain As Integer, _
                              ByRef err_code As Integer) _
                                            As Short

        Dim result As Short
        Dim status As Integer
        ' tmp_r starts at 0 and receives the native try count, so that try_remain is written only
        ' under the condition below.
        Dim tmp_r As Integer = 0

        result = VerifyPIN(pin_id, share_data, tmp_r, status)
        ' try_remain is copied only when the native result is nonzero. For example, if the caller
        ' passes 5 and the native call returns 0 while setting tmp_r to 2, try_remain stays 5. If
        ' it returns 1 with tmp_r 2, try_remain becomes 2.
        If result <> 0 Then
            try_remain = tmp_r
        End If

        Verify_PIN = result
        ' err_code always gets the native status, whether or not try_remain was updated.
        err_code = status

    End Function

    ''' <summary>Change PIN.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="pin_id">Pin ID is changing.</param>
    ''' <param name="try_remain">Number of remaining try</param>
    ''' <param name="err_code">Error code</param>
    Public Function Change_PIN(ByVal card_type As Integer, _
                               ByVal pin_id As Integer, _
                               ByRef try_remain As Integer, _
                               ByRef err_code As Integer) _
                                               As Short

        Dim result As Short
        Dim status As Integer
        ' Same pattern as Verify_PIN: the native try count lands in tmp_r first.
        Dim tmp_r As Integer = 0

        result = ChangePIN(pin_id, tmp_r, status)
        ' Using a Short as the If condition converts it to Boolean, which is True for any nonzero
        ' value. This is therefore the same test as result <> 0 in Verify_PIN: a result of -1
        ' copies tmp_r, and a result of 0 leaves try_remain unchanged.
        If result Then
            try_remain = tmp_r
        End If
        Change_PIN = result
        err_code = status

    End Function

    ''' <summary>Overwrite PIN 1.</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="err_code">Error code</param>
    Public Function OverWrite_PIN1(ByVal card_type As Integer, ByRef err_code As Integer) As Short

        Dim result As Short
        Dim status As Integer

        ' Only a status argument is exchanged, and the result and err_code are passed back exactly
        ' as in the other wrappers.
        result = OverwritePIN1(status)
        If result = 0 Then
        End If
        OverWrite_PIN1 = result
        err_code = status

    End Function

    ''' <summary>Verify PIN OBJ</summary>
    ''' <param name="card_type">Card type (0 = contact, 1 = contactless).</param>
    ''' <param name="pin_id">Pin ID of verifying PIN</param>
    ''' <param name="pin_oid">Pin ID of verifying PIN</param>
    ''' <param name="share_data">Share data between PIN and FP</param>
    ''' <param name="try_remain">Number of remaining try</param>
    ''' <param name="err_code">Error code</param>
    Public Function Verify_PIN_OBJ(ByVal card_type As Integer, _
                          ByVal pin_id As Integer, _
                          ByVal pin_oid As String, _
                          ByVal share_data As Integer, _
                          ByRef try_remain As Integer, _
                          ByRef err_code As Integer) _
                                                  As Short


        Dim result As Short
        Dim status As Integer
        Dim tmp_r As Integer = 0

        ' pin_oid is ByVal here and ByRef in the Declare, so the native call works on the
        ' wrapper's copy and the caller's string is left unchanged.
        result = VerifyPIN_OBJ(pin_id, pin_oid, share_data, tmp_r, status)
        ' The rule is the same as in Verify_PIN: try_remain takes the native count only for a
        ' nonzero result.
        If result <> 0 Then
            try_remain = tmp_r
        End If
        Verify_PIN_OBJ = result
        err_code = status

    End Function

    ''' <summary>
    ''' Wraps ChangePIN_OBJ. All three OID strings are taken ByVal, so the native call receives
    ''' references to the wrapper's copies and never to the caller's variables.
    ''' </summary>
    Public Function Change_PIN_OBJ(ByVal card_type As Integer, _
                        ByVal pin_id As Integer, _
                        ByVal cpin_oid As String, _
                        ByVal npin1_oid As String, _
                        ByVal npin2_oid As String, _
                        ByRef try_remain As Integer, _
                        ByRef err_code As Integer) _
                                            As Short

        Dim result As Short
        Dim status As Integer
        Dim tmp_r As Integer = 0

        result = ChangePIN_OBJ(pin_id, cpin_oid, npin1_oid, npin2_oid, tmp_r, status)
        ' The Short-to-Boolean test copies the try count for any nonzero result, just as in
        ' Change_PIN.
        If result Then
            try_remain = tmp_r
        End If
        Change_PIN_OBJ = result
        err_code = status

    End Function

    Public Function OverWrite_PIN1_OBJ( _
                            ByVal card_type As Integer, _
                            ByVal pin_oid As String, _
                            ByRef err_code As Integer) _
                                           As Short

        Dim result As Short
        Dim status As Integer

        ' pin_oid goes ByVal into a ByRef native parameter, so the caller's string is not
        ' modified.
        result = OverwritePIN1_OBJ(pin_oid, status)
        If result = 0 Then
        Else
        End If
        OverWrite_PIN1_OBJ = result
        ' err_code receives the native status on both the zero and the nonzero path.
        err_code = status

    End Function

End Module
End Namespace
