' Exposes the OPE card application to .NET through named constants, raw P/Invoke declarations
' bound to scapi_ope.dll, and thin wrapper functions over most of those declarations. Each wrapper
' makes exactly one native call, returns its Short result unchanged and copies the native status
' out-parameter into err_code, so callers receive two codes: the return value and err_code. Return
' values such as SCAPI_SUCCESS and IRIS_API_FAILED are defined in the SCAPI_STATUS module. Strings
' cross the boundary as VBByRefStr, so native output lands in the caller's own string variables.
' The module holds only constants, so the wrappers share no state between calls.
Imports System.Runtime.InteropServices


Namespace OPE

    Public Module SCAPI_OPE
        ''' <summary>
        ''' Each applet state is a distinct single bit (&amp;H4, &amp;H8, &amp;H80), so no two of
        ''' them share a value.
        ''' </summary>
        Public Const APPLET_STATE_ADMINISTRATOR As Short = &H4
        Public Const APPLET_STATE_OPERATIONAL As Short = &H8
        Public Const APPLET_STATE_LOCKED As Short = &H80

        Public Const AUTH_STATUS_AUTHENTICATED As Short = &H1
        Public Const AUTH_STATUS_NOT_AUTHENTICATE As Short = &H0

        Public Const PIN_ID_1 As Short = &H0
        Public Const PIN_ID_2 As Short = &H1


        Public Const pin_size As Short = &H20

        Public Const AUTHORIZE_FP As Short = &H0
        Public Const AUTHORIZE_PIN As Short = &H1

        Public Const VERIFY_PIN_STT_PASS As Short = &H1
        Public Const VERIFY_PIN_STT_FAILED As Short = -&H1

        ''' <summary>
        ''' Block numbers restart at zero in each group, so DATA_BLOCK_MOI_1, DATA_BLOCK_MOI2_1
        ''' through DATA_BLOCK_MOI5_1, DATA_BLOCK_HTH_1, DATA_BLOCK_NEP_1 and DATA_BLOCK_MOE_1 are
        ''' all 0. The block_id value alone therefore does not show which group's constant produced
        ''' it.
        ''' </summary>
        Public Const DATA_BLOCK_MOI_1 As Short = &H0
        Public Const DATA_BLOCK_MOI_2 As Short = &H1
        Public Const DATA_BLOCK_MOI_3 As Short = &H2
        Public Const DATA_BLOCK_MOI2_1 As Short = &H0
        Public Const DATA_BLOCK_MOI3_1 As Short = &H0
        Public Const DATA_BLOCK_MOI4_1 As Short = &H0
        Public Const DATA_BLOCK_MOI5_1 As Short = &H0
        Public Const DATA_BLOCK_HTH_1 As Short = &H0
        Public Const DATA_BLOCK_HTH_2 As Short = &H1
        Public Const DATA_BLOCK_NEP_1 As Short = &H0
        Public Const DATA_BLOCK_MOE_1 As Short = &H0

        Public Const SHARE_DATA_NONE As Short = &H0
        ''' <summary>
        ''' Declared Integer rather than Short because the VB hex literal &amp;H8000 is 32768, one
        ''' above Short.MaxValue. SHARE_DATA_NONE (0) fits in Short and widens to the Integer
        ''' share_data argument.
        ''' </summary>
        Public Const SHARE_DATA_MOI As Integer = &H8000

        ''' <summary>
        ''' Short constants such as these widen implicitly to the Integer req_type and req_mode
        ''' arguments of GetMatchStatus, so no cast is needed.
        ''' </summary>
        Public Const REQ_TYPE_NORMAL As Short = &H0
        Public Const REQ_TYPE_3DES As Short = &H1
        Public Const REQ_TYPE_RSA As Short = &H2

        Public Const REQ_MODE_ENCRYPT As Short = &H0
        Public Const REQ_MODE_DECRYPT As Short = &H1

        Public Const MATCH_STATUS_NOT_MATCH As Short = &H0
        Public Const MATCH_STATUS_MATCH As Short = &H1
        Public Const MATCH_STATUS_MATCHED As Short = &H2

        Public Const MATCH_STATUS_BLOCK_SIZE As Short = &H96

#Region "SCAPI_OPE in SCAPI_OPE.dll"


        ''' <summary>
        ''' Every import in this region follows the same pattern. ExactSpelling binds exactly this
        ''' entry name without trying A or W suffixes, and SetLastError lets callers read
        ''' Marshal.GetLastWin32Error after the call. With CharSet.Ansi and VBByRefStr, the callee
        ''' gets a writable ANSI buffer of the string's current length, and its changes are copied
        ''' back into the String. For that reason, out strings such as version and laser_number need
        ''' enough characters in place before the call to hold what the native side writes.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="GetInfoADM", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetInfoADM(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef version As String, ByRef status As Integer, _
                ByRef authorize As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef laser_number As String, ByRef err_status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="GetInfoACM", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetInfoACM(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef version As String, _
                     ByRef auth_status As Integer, ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="GetInfoTemplate", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetInfoTemplate(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef version As String, _
                    ByRef status As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef share_data As String, ByRef err_status As Integer) As Short
        End Function

        ''' <summary>
        ''' ReadData and ReadDataRaw take identical arguments and differ only in the native entry
        ''' point. block_id, offset and data_size go by value, while data_buf and status come back
        ''' by reference.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="ReadData", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function ReadData(ByVal block_id As Integer, _
                            ByVal offset As Integer, ByVal data_size As Integer, _
                            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef data_buf As String, ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="ReadDataRaw", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function ReadDataRaw(ByVal block_id As Integer, _
                             ByVal offset As Integer, ByVal data_size As Integer, _
                              <MarshalAs(UnmanagedType.VBByRefStr)> ByRef data_buf As String, ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' in_buf is declared ByRef even though it carries input, so the native side can write into
        ''' it. in_size travels separately by value, while out_buf, out_size, match_stt and status
        ''' are all returned by reference.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="GetMatchStatus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetMatchStatus(ByVal req_type As Integer, _
                       ByVal req_mode As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef in_buf As String, ByVal in_size As Integer, _
                       <MarshalAs(UnmanagedType.VBByRefStr)> ByRef out_buf As String, ByRef out_size As Integer, _
                       ByRef match_stt As Integer, ByRef status As Integer) As Short
        End Function


        ''' <summary>
        ''' Has exactly the same parameter list as GetMatchStatus but binds a different native entry
        ''' point.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="GetMatchStatus_Session", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function GetMatchStatus_Session(ByVal req_type As Integer, _
                       ByVal req_mode As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef in_buf As String, ByVal in_size As Integer, _
                       <MarshalAs(UnmanagedType.VBByRefStr)> ByRef out_buf As String, ByRef out_size As Integer, _
                       ByRef match_stt As Integer, ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="SwitchAuthorize", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function SwitchAuthorize(ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' DerivePIN has no status out-parameter, so its Short return is the only result code.
        ''' dpin_len comes back by reference alongside the dpin string.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="DerivePIN", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function DerivePIN(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pin As String, _
                       ByVal pin_len As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef dpin As String, ByRef dpin_len As Integer) As Short
        End Function

        ''' <summary>
        ''' No PIN text is passed here: VerifyPIN receives only pin_id and share_data, and returns
        ''' the remaining try count and a status by reference.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="VerifyPIN", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function VerifyPIN(ByVal pin_id As Integer, _
                      ByVal share_data As Integer, ByRef try_remain As Integer, _
                      ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="ChangePIN", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function ChangePIN(ByVal pin_id As Integer, _
                       ByRef try_remain As Integer, ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="OverwritePIN1", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function OverwritePIN1(ByRef status As Integer) As Short
        End Function

        ''' <summary>
        ''' The _OBJ forms put by-reference string arguments (pin_oid, or cpin_oid with npin1_oid
        ''' and npin2_oid) ahead of the same counters as their plain counterparts.
        ''' </summary>
        <DllImport("scapi_ope.dll", EntryPoint:="VerifyPIN_OBJ", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function VerifyPIN_OBJ(ByVal pin_id As Integer, _
                         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pin_oid As String, _
                         ByVal share_data As Integer, ByRef try_remain As Integer, _
                          ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="ChangePIN_OBJ", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function ChangePIN_OBJ(ByVal pin_id As Integer, _
                         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cpin_oid As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef npin1_oid As String, _
                         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef npin2_oid As String, ByRef try_remain As Integer, _
                         ByRef status As Integer) As Short
        End Function

        <DllImport("scapi_ope.dll", EntryPoint:="OverwritePIN1_OBJ", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Public Function OverwritePIN1_OBJ(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pin_oid As String, _
                        ByRef status As Integer) As Short
        End Function


#End Region

        ''' <summary>
        ''' version, laser_number, state and authorize are the caller's own ByRef variables handed
        ''' straight to GetInfoADM, so native writes reach the caller with nothing in between.
        ''' </summary>
        Public Function GetInfo_ADM(ByVal card_type As Integer, ByRef version As String, _
                                         ByRef state As Integer, ByRef authorize As Integer, _
                                         ByRef laser_number As String, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            ' The native fifth parameter, err_status, receives what this wrapper reports as err_code.
            ret_val = GetInfoADM(version, state, authorize, laser_number, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            ' err_code is assigned on every path, so it carries the native status after success as
            ' well as after failure. The same holds for every wrapper below.
            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' auth_status passes straight through. Because GetInfoACM has no separate err_status slot,
        ''' err_code here comes from its status parameter.
        ''' </summary>
        Public Function GetInfo_ACM(ByVal card_type As Integer, ByRef version As String, _
                                     ByRef auth_status As Integer, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            ret_val = GetInfoACM(version, auth_status, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' share_data is a String here, unlike the Integer share_data taken by Verify_PIN, and
        ''' GetInfoTemplate fills it in place.
        ''' </summary>
        Public Function GetInfo_Template(ByVal card_type As Integer, ByRef version As String, _
                                             ByRef state As Integer, ByRef share_data As String, _
                                             ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            ' Status is passed in the err_status slot and comes back as err_code.
            ret_val = GetInfoTemplate(version, state, share_data, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' Follows the same flow as Read_Data but calls ReadDataRaw. dataBuf stays ByRef at both
        ''' levels, so the native read lands directly in the caller's string.
        ''' </summary>
        Public Function Read_Data_Raw(ByVal card_type As Integer, ByVal block_id As Integer, _
                              ByVal offset As Integer, ByVal data_size As Integer, _
                              ByRef dataBuf As String, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            ret_val = ReadDataRaw(block_id, offset, data_size, dataBuf, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' block_id, offset and data_size are forwarded unchanged; this wrapper checks none of
        ''' them, leaving any range handling to the native side.
        ''' </summary>
        Public Function Read_Data(ByVal card_type As Integer, _
                                  ByVal block_id As Integer, _
                                  ByVal offset As Integer, _
                                  ByVal data_size As Integer, _
                                  ByRef dataBuf As String, _
                                  ByRef err_code As Integer) As Short

            Dim ret_val As Short
            Dim Status As Integer

            ret_val = ReadData(block_id, offset, data_size, dataBuf, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select
            err_code = Status
            Return ret_val

        End Function

        ''' <summary>
        ''' in_buf is ByVal in this wrapper but ByRef in the import, so whatever the native call
        ''' writes into it stays in this local copy and never reaches the caller. out_buf, out_size
        ''' and match_status are ByRef here and return the native values.
        ''' </summary>
        Public Function GetMatch_Status(ByVal card_type As Integer, ByVal req_type As Integer, _
                                ByVal req_mode As Integer, ByVal in_buf As String, _
                                ByVal in_size As Integer, ByRef out_buf As String, _
                                ByRef out_size As Integer, ByRef match_status As Integer, _
                                ByRef err_code As Integer) As Short

            Dim ret_val As Short
            Dim Status As Integer

            ret_val = GetMatchStatus(req_type, req_mode, in_buf, in_size, out_buf, out_size, match_status, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.APC_FAILED
                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select
            err_code = Status
            Return ret_val

        End Function

        Public Function Switch_Authorize(ByVal card_type As Integer, ByRef err_code As Integer) As Short

            Dim ret_val As Short
            Dim Status As Integer

            ret_val = SwitchAuthorize(Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select
            err_code = Status
            Return ret_val

        End Function

        ''' <summary>
        ''' try_remain is written only when ret_val is not SCAPI_SUCCESS. On a 0 return, the
        ''' caller's variable keeps whatever it held. On any other return, for example SCAPI_FAILED
        ''' (-1), it receives the count from VerifyPIN.
        ''' </summary>
        Public Function Verify_PIN(ByVal card_type As Integer, ByVal pin_id As Integer, ByVal share_data As Integer, ByRef try_remain As Integer, ByRef err_code As Integer) As Short
            Dim ret_val As Short

            Dim Status As Integer

            ' Initialised to 0, so a failing call that leaves the count untouched reports 0 tries
            ' rather than the caller's earlier value.
            Dim try_remain_for As Integer = 0
            ret_val = VerifyPIN(pin_id, share_data, try_remain_for, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case Else
                    try_remain = try_remain_for
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' Follows the Verify_PIN rule: try_remain is set only when ChangePIN does not return
        ''' SCAPI_SUCCESS.
        ''' </summary>
        Public Function Change_PIN(ByVal card_type As Integer, ByVal pin_id As Integer, ByRef try_remain As Integer, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            Dim try_remain_for As Integer = 0

            ret_val = ChangePIN(pin_id, try_remain_for, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case Else
                    try_remain = try_remain_for
            End Select

            err_code = Status
            Return ret_val
        End Function

        Public Function OverWrite_PIN1(ByVal card_type As Integer, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer


            ' OverwritePIN1 takes no PIN id; only its status slot comes back, as err_code.
            ret_val = OverwritePIN1(Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            err_code = Status

            Return ret_val
        End Function

        ''' <summary>
        ''' pin_oid is ByVal here, so anything the native call writes into its by-reference argument
        ''' stays local. try_remain follows the Verify_PIN rule.
        ''' </summary>
        Public Function Verify_PIN_OBJ(ByVal card_type As Integer, ByVal pin_id As Integer, ByVal pin_oid As String, ByVal share_data As Integer, ByRef try_remain As Integer, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer

            Dim try_remain_for As Integer = 0
            ret_val = VerifyPIN_OBJ(pin_id, pin_oid, share_data, try_remain_for, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case Else
                    try_remain = try_remain_for
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' All three oid strings are ByVal copies, so native writes to them are not seen by the
        ''' caller. try_remain is set only when ChangePIN_OBJ returns non-zero.
        ''' </summary>
        Public Function Change_PIN_OBJ(ByVal card_type As Integer, ByVal pin_id As Integer, _
                            ByVal cpin_oid As String, ByVal npin1_oid As String, _
                            ByVal npin2_oid As String, _
                             ByRef try_remain As Integer, ByRef err_code As Integer) As Short

            Dim ret_val As Short
            Dim Status As Integer
            Dim try_remain_for As Integer = 0
            ret_val = ChangePIN_OBJ(pin_id, cpin_oid, npin1_oid, npin2_oid, try_remain_for, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case Else
                    try_remain = try_remain_for
            End Select

            err_code = Status
            Return ret_val
        End Function

        ''' <summary>
        ''' Works like OverWrite_PIN1 but also passes pin_oid, which is ByVal, so native changes to
        ''' it stay in this local copy.
        ''' </summary>
        Public Function OverWrite_PIN1_OBJ(ByVal card_type As Integer, ByVal pin_oid As String, ByRef err_code As Integer) As Short
            Dim ret_val As Short
            Dim Status As Integer
            ret_val = OverwritePIN1_OBJ(pin_oid, Status)
            Select Case ret_val
                Case SCAPI_STATUS.SCAPI_SUCCESS

                Case SCAPI_STATUS.IRIS_API_FAILED
            End Select

            err_code = Status

            Return ret_val
        End Function


    End Module

End Namespace
