' Wraps the reader and card functions of the native scapi_ope.dll for the rest of the program.
' Each public wrapper calls one or two native entry points, copies the native status into err_code
' and returns the native return code unchanged. In Open_Reader a zero return is the path that
' continues. Open_Reader is the only routine that writes module state: after a successful card
' status read it stores the trimmed ATR and its length in m_atr and m_atr_len. Select_Applet takes
' an AID as a hex string, such as one of the constants below, and converts it to bytes before
' passing it on.
Option Strict Off
Option Explicit On

Namespace OPE
Public Module SCAPI_COM

    ''' <summary>
    ''' Written only by Open_Reader after GetCardStatus returns zero, so a later failed open or
    ''' status read leaves the previous card's values in place.
    ''' </summary>
    Public m_atr As String
    Public m_atr_len As Integer
    Public m_card_type As Integer
    Public m_share_data As Integer
    Public m_authorize As Integer

    ' All supported cards.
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

    ' COM MODEL
    Public Const CM_AID = "434D"

    'Applet AID supported.
    Public Const BIO_AID = "A000000084060000"
    Public Const ACM_AID = "A000000084060001"
    Public Const ADM_AID = "A000000084060002"
    Public Const MOI_AID = "A000000054480001"
    Public Const HTH_AID = "A000000054480011"
    Public Const MOI2_AID = "A000000054480002"
    Public Const MOI3_AID = "A000000054480003"
    Public Const MOI4_AID = "A000000054480004"
    Public Const MOI5_AID = "A000000054480005"
    Public Const WVOT_AID = "A000000054480080"
    Public Const MOD_AID = "A000000054480081"
    Public Const MOA_AID = "A000000054480082"
    Public Const LORNETRO_AID = "A000000054480083"
    Public Const NEP_AID = "A000000054480084"
    Public Const MOE_AID = "A000000054480085"

    ' SCAPI buffer size.
    Public Const BUFSIZE As Short = 5000
    Public Const AID_BUFSIZE As Short = 40
    Public Const CID_BUFSIZE As Short = 40
    Public Const INFO_BUFSIZE As Short = 512

    '
    ' Constant relate to SET_DEBUG_OPTION
    '
    Public Const DEBUG1 As Short = 1
    Public Const DEBUG2 As Short = 2
    Public Const DEBUG3 As Short = 4
    Public Const DEBUG4 As Short = 8
    Public Const DEBUG5 As Short = 16
    Public Const DEBUG6 As Short = 32
    Public Const DEBUG7 As Short = 64
    Public Const DEBUG8 As Short = 128

    ''' <summary>
    ''' A ByVal String in a Declare lets the native code write into the caller's string. Any string
    ''' used as an output here must therefore already be long enough, as Open_Reader ensures with
    ''' Space.
    ''' </summary>
    Declare Function LicenseManager Lib "scapi_ope.dll" (ByRef status As Integer) As Short
    Declare Function SetDebugOption Lib "scapi_ope.dll" (ByVal debug_level As Integer) As Short
    Public Declare Function ListReader Lib "scapi_ope.dll" (ByVal List_Reader As String, ByRef status As Integer) As Short
    Public Declare Function OpenReader Lib "scapi_ope.dll" (ByVal reader_name As String, ByRef status As Integer) As Short
    Public Declare Function CloseReader Lib "scapi_ope.dll" () As Short
    Public Declare Function GetCardStatus Lib "scapi_ope.dll" (ByVal atr As String, ByRef atrLen As Integer, ByVal timeOut As Integer, ByRef cardType As Integer, ByRef status As Integer) As Short
    Public Declare Function SelectApplet Lib "scapi_ope.dll" (ByRef aid As Byte, ByVal aid_size As Integer, ByRef status As Integer) As Short
    Public Declare Function GetCardInfo Lib "scapi_ope.dll" (ByVal card_sn As String, ByVal chip As String, ByVal os As String, ByVal pre_perso As String, ByVal perso As String, ByRef status As Integer) As Short

    'capi_com*-------------------------------
    'This function verify reader is.
    '--------------------------------------
    Public Function List_Reader(ByRef reader_list As String, ByRef err_code As Integer) As Short
        Dim status As Integer
        Dim rtncode As Short

        ' The debug flags are separate bits, so this mask is 1 Or 2 Or 4 Or 128 = 135, which turns
        ' on four debug levels at once.
        SetDebugOption((DEBUG1 Or DEBUG2 Or DEBUG3 Or DEBUG8))

        rtncode = ListReader(reader_list, status)
        If rtncode Then
        Else
        End If

        err_code = status
        List_Reader = rtncode

    End Function

    'capi_com*-------------------------------
    'This function open reader and get card status (atr,atrLen,cardType).
    'if return value is 0 get card status return 20 it is Error card can't support.
    'the function return value 1 is open reader fail.
    '--------------------------------------
    Public Function Open_Reader(ByVal reader_name As String, ByRef card_type As Integer, ByRef err_code As Integer) As Short
        Dim status As Integer
        Dim rtncode As Short
        ' The same mask as in List_Reader is set again here, so it is in place whichever wrapper
        ' runs first.
        SetDebugOption((DEBUG1 Or DEBUG2 Or DEBUG3 Or DEBUG8))

        ' A nonzero return from OpenReader skips the card read entirely. In that case card_type
        ' keeps whatever the caller passed in, and err_code reports the status from the failed
        ' open.
        rtncode = OpenReader(reader_name, status)
        If rtncode Then
        Else

            Dim atrLen As Integer
            Dim atr As String

            ' atrLen goes in as the 512-character capacity of the space-filled buffer. It comes
            ' back holding whatever length the library writes, and that is the value m_atr_len
            ' keeps.
            atrLen = INFO_BUFSIZE
            atr = Space(atrLen)
            Dim timeOut As Integer
            timeOut = 200

            rtncode = GetCardStatus(atr, atrLen, timeOut, card_type, status)
            If rtncode Then
            Else
                m_atr = Space(INFO_BUFSIZE)
                ' Trim removes the space padding left from the 512-character buffer, so m_atr
                ' holds only the characters the library wrote.
                m_atr = Trim(atr)
                m_atr_len = atrLen

            End If

        End If

        err_code = status
        Open_Reader = rtncode

    End Function


    'capi_com*-------------------------------
    'This function select applet.
    '--------------------------------------
    Public Function Select_Applet(ByVal aid_str As String, ByRef err_code As Integer) As Short

        Dim rtncode As Short
        Dim status As Integer
        Dim aid() As Byte = Nothing
        Dim aid_len As Integer

        ' Str2Bin fills the aid byte array and aid_len from the hex text. Passing aid(0) by
        ' reference gives the native call the start of that array, and aid_len tells it how many
        ' bytes follow.
        SCAPI_UTILS.Str2Bin(aid_str, aid, aid_len)
        rtncode = SelectApplet(aid(0), aid_len, status)
        If rtncode Then
        Else
        End If

        ' err_code receives the native status whether or not the selection succeeded; only the
        ' returned rtncode tells the two outcomes apart.
        err_code = status
        Select_Applet = rtncode
    End Function

End Module
End Namespace
