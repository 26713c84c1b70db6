Imports System.Runtime.InteropServices

Namespace ADM

    ''' <summary>
    ''' Each wrapper hands back the library's Short result unchanged and copies the library's status
    ''' into err_code, so callers must check both values.
    ''' </summary>
    Public Module SCAPI_ADM
#Region "Windows Application Program Interface"
        'Card Administrator(ADM) Functions
        Declare Function SetStatusADM Lib "scapi_adm.dll" (ByVal state As Integer, ByRef status As Integer) As Short
        Declare Function SetPIN Lib "scapi_adm.dll" (ByVal card_type As Integer, ByVal pin_id As Integer, ByVal pin_buf As String, ByVal pin_size As Integer, ByRef status As Integer) As Short
        Declare Function WriteData Lib "scapi_adm.dll" (ByVal block_id As Integer, ByVal offset As Integer, ByVal data_size As Integer, ByVal data_buf As String, ByRef status As Integer) As Short
        Declare Function LockData Lib "scapi_adm.dll" (ByVal block_id As Integer, ByRef status As Integer) As Short

#End Region

#Region "Encapsulating API Function"
        Function SetStatus_ADM(ByVal card_type As Integer, ByVal applet_state As Integer, ByRef err_code As Integer) As Short
            Dim ret As Short
            Dim status As Integer

            ret = SetStatusADM(applet_state, status)

            err_code = status
            Return ret
        End Function
        Function Write_Data(ByVal card_type As Integer, ByVal block_id As Integer, ByVal offset As Integer, ByVal data_size As Integer, ByRef dataBuf As String, ByRef err_code As Integer) As Short
            Dim ret As Short
            Dim status As Integer

            ret = WriteData(block_id, offset, data_size, dataBuf, status)

            err_code = status
            Return ret
        End Function
        Function Lock_Data(ByVal card_type As Integer, ByVal block_id As Integer, ByRef err_code As Integer) As Short
            Dim ret As Short
            Dim status As Integer

            ret = LockData(block_id, status)

            err_code = status
            Return ret
        End Function

#End Region

    End Module

    Public Module SCAPI_COM

        ' card type constant
        'Very important the device type should be uniqued. 
        'Otherwise a serious logic error will be occurred
        Public Const CARD_UNKNOWN As Short = 20
        Public Const CARD_JCOP_20 As Short = 21
        Public Const CARD_GXP_PROR3 As Short = 22
        Public Const CARD_ST_DP66_A As Short = 23
        Public Const CARD_ST_DP66_B As Short = 24
        Public Const CARD_JCOP_31 As Short = 26
        Public Const CARD_JCOP_241 As Short = 27
        Public Const CARD_KONA26CC As Short = 28
        Public Const CARD_JCOP241R3 As Short = 29
        Public Const CARD_JTOP20IDv2 As Short = 30
        Public Const CARD_JTOP20IDv2L2 As Short = 31
        Public Const CARD_JTOP20IDv2L3 As Short = 32
        Public Const CARD_JTOP20IDv2L4 As Short = 33
        Public Const CARD_G241 As Short = 34
        Public Const CARD_G241L2 As Short = 35
        Public Const CARD_G241L3 As Short = 36
        Public Const CARD_G241L4 As Short = 37
        Public Const CARD_JCOP_4 As Short = 38
        Public Const CARD_SAM_SRV As Short = 99

        ' Applets AID
        Public Const CM_AID As String = "434D"            ' AID of Card Manager Applet
        ''' <summary>
        ''' These AIDs are hex text that Select_Applet converts with Str2Bin before selecting the
        ''' applet.
        ''' </summary>
        Public Const BIO_AID As String = "A000000084060000"   ' AID of BIO Applet
        Public Const ACM_AID As String = "A000000084060001"   ' AID of ACM Applet
        Public Const ADM_AID As String = "A000000084060002"   ' AID of ADM Applet
        Public Const MOI_AID As String = "A000000054480001"   ' AID of MOI Applet
        Public Const HTH_AID As String = "A000000054480011"   ' AID of HTH Applet
        Public Const MOI2_AID As String = "A000000054480002"   ' AID of MOI Applet ver 2
        Public Const MOI3_AID As String = "A000000054480003"   ' AID of MOI Applet version 3
        Public Const MOI4_AID As String = "A000000054480004"   ' AID of MOI Applet version 4
        Public Const MOI5_AID As String = "A000000054480005"   ' AID of MOI Applet version 5
        Public Const WVOT_AID As String = "A000000054480080"   ' AID of WVOT Applet
        Public Const MOD_AID As String = "A000000054480081"   ' AID of MOD Applet
        Public Const MOA_AID As String = "A000000054480082"   ' AID of MOA Applet
        Public Const NHSO_AID As String = "A000000054480083"   ' AID of NHSO Applet
        Public Const NEP_AID As String = "A000000054480084"   ' AID of NEP Applet
        Public Const MOE_AID As String = "A000000054480085"   ' AID of MOE Applet

        'Common Constants
        Public Const BUFSIZE As Short = 5000   'Default buffer size
        Public Const AID_BUFSIZE As Short = 40
        Public Const CID_BUFSIZE As Short = 40
        Public Const INFO_BUFSIZE As Short = 512

        'debug_level
        Public Const DEBUG1 As Short = 1
        ''' <summary>
        ''' Each debug level is a distinct power of two, so levels combine as a bit mask.
        ''' </summary>
        Public Const DEBUG2 As Short = 2
        Public Const DEBUG3 As Short = 4
        Public Const DEBUG4 As Short = 8
        Public Const DEBUG5 As Short = 16
        Public Const DEBUG6 As Short = 32
        Public Const DEBUG7 As Short = 64
        Public Const DEBUG8 As Short = 128

#Region "Win32 Aplication Interface Function"

        ''' <summary>
        ''' Module-level state shared by every caller of this module. Only Open_Reader sets the ATR
        ''' fields.
        ''' </summary>
        Public m_atr As String
        Public m_atr_len As Integer
        Public m_card_type As Integer
        Public m_share_data As Integer
        Public m_authorize As Integer

        Declare Function LicenseManager Lib "scapi_adm.dll" (ByRef status As Integer) As Short

        'Set SCAPI's Debug Level
        Declare Function SetDebugOption Lib "scapi_adm.dll" (ByVal debug_level As Integer) As Short

        'List smartcard readers in the system
        Declare Function ListReader Lib "scapi_adm.dll" (ByVal List_Reader As String, ByRef status As Integer) As Short

        'Open a specific reader and set this reader to be in used
        Declare Function OpenReader Lib "scapi_adm.dll" (ByVal reader_name As String, ByRef status As Integer) As Short

        'Close current reader
        Declare Function CloseReader Lib "scapi_adm.dll" () As Short

        'Get smart card ATR 
        Declare Function GetCardStatus Lib "scapi_adm.dll" (ByVal atr As String, ByRef atrLen As Integer, ByVal timeOut As Integer, ByRef cardType As Integer, ByRef status As Integer) As Short

        'Select applet by AID
        Declare Function SelectApplet Lib "scapi_adm.dll" (ByRef aid As Byte, ByVal aid_size As Integer, ByRef status As Integer) As Short

        'Get smart card information
        Declare Function GetCardInfo Lib "scapi_adm.dll" (ByVal card_sn As String, ByVal chip As String, ByVal os As String, ByVal pre_perso As String, ByVal perso As String, ByRef status As Integer) As Short

#End Region

#Region "Encapsulating API Functions"
        Function List_Reader(ByRef reader_list As String, ByRef err_code As Integer) As Short

            Dim ret As Short
            Dim status As Integer

            ' Adding distinct flags equals OR-ing them: 1 + 2 + 4 + 128 = 135. Adding the same
            ' flag twice would carry into a different bit instead.
            Call SetDebugOption(DEBUG1 + DEBUG2 + DEBUG3 + DEBUG8)
            ret = ListReader(reader_list, status)
            err_code = status

            Return ret
        End Function
        Function Open_Reader(ByVal reader_name As String, ByRef card_type As Integer, ByRef err_code As Integer) As Short
            Dim ret As Short
            Dim status As Integer
            Dim atr As String
            Dim atr_len As Integer
            Dim timeout As Integer

            Call SetDebugOption(DEBUG1 + DEBUG2 + DEBUG3 + DEBUG8)
            ret = OpenReader(reader_name, status)
            ' Only a return of 0 continues to the card read; any other value is returned as it is.
            If ret = 0 Then
                atr_len = INFO_BUFSIZE                       'Provide ATR array length here
                atr = Space(atr_len)                'You must initialize all array used by win32 api first, otherwise error
                timeout = 200
                ' GetCardStatus writes the ATR into atr in place, so the string must be allocated
                ' first. atr_len goes in as the capacity (512) and comes back as the length
                ' actually written.
                ret = GetCardStatus(atr, atr_len, timeout, card_type, status)
                If ret = 0 Then
                    'Store ATR in module variable for future use.
                    m_atr = Space(INFO_BUFSIZE)
                    ' Trim removes the space padding left after the written ATR characters. m_atr
                    ' and m_atr_len only change when the read succeeds, so after a failed read
                    ' they still describe the previous card.
                    m_atr = Trim(atr)
                    m_atr_len = atr_len
                End If
            End If

            ' If OpenReader fails, GetCardStatus is skipped and err_code carries OpenReader's
            ' status. Otherwise it carries GetCardStatus's status.
            err_code = status
            Return ret
        End Function

        Function Select_Applet(ByVal aid_str As String, ByRef err_code As Integer) As Short
            Dim ret As Short
            Dim status As Integer
            Dim aid() As Byte
            Dim aid_len As Integer

            Call Str2Bin(aid_str, aid, aid_len)
            ' The first element is passed by reference, so the library receives the start of the
            ' byte array, and aid_len gives it the number of AID bytes.
            ret = SelectApplet(aid(0), aid_len, status)
            err_code = status

            Return ret
        End Function

#End Region

    End Module
End Namespace
