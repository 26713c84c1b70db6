''' <summary>The library's own rules: the status lookups, the fingerprint messages and Str2Bin.</summary>
Public Class LookupTests

    <Fact>
    Public Sub SCAPIErrTextMatchesOnValueAndFallsBackToUnknown()
        ' The lookup matches on the numeric value, so a bare literal gets the same text as the
        ' named constant.
        Assert.Equal("PIN INCORRECT", SCAPI_STATUS.GetSCAPIErrText(&H3E9))
        Assert.Equal("NO CARD PRESENT", SCAPI_STATUS.GetSCAPIErrText(SCAPI_STATUS.SCAPI_STATUS_NO_CARD_PRESENT))
        ' The negative return codes share values and have no text of their own.
        Assert.Equal("UNKNOWN ERROR", SCAPI_STATUS.GetSCAPIErrText(SCAPI_STATUS.IRIS_API_FAILED))
    End Sub

    <Fact>
    Public Sub SASErrTextGivesSharedValuesOneText()
        ' Two differently named constants with one shared value give one text, while a value with
        ' no entry falls back to UNKNOWN ERROR.
        Assert.Equal("KEY NOT AVAILABLE", SCAPI_STATUS.GetSASErrText(SCAPI_STATUS.SW_KEY_NOT_AVAILABLE))
        Assert.Equal("KEY NOT AVAILABLE", SCAPI_STATUS.GetSASErrText(SCAPI_STATUS.SAS_STATUS_KEY_NOT_AVAILABLE))
        Assert.Equal("UNKNOWN ERROR", SCAPI_STATUS.GetSASErrText(SCAPI_STATUS.SW_SERVICE_NOT_AVAILABLE))
    End Sub

    <Fact>
    Public Sub PBErrTextChecksTheInternalRange()
        ' Every value from 1 to 21 inclusive maps to one internal-error text; 0 and 22 fall just
        ' outside that range.
        Assert.Equal("PRECISE BIO API INTERNAL ERROR", SCAPI_STATUS.GetPBErrText(1))
        Assert.Equal("PRECISE BIO API INTERNAL ERROR", SCAPI_STATUS.GetPBErrText(21))
        Assert.Equal("UNKNOWN ERROR", SCAPI_STATUS.GetPBErrText(0))
        Assert.Equal("UNKNOWN ERROR", SCAPI_STATUS.GetPBErrText(22))
        ' Named codes get their own texts rather than the range text.
        Assert.Equal("VALIDATE SCORE INSUFFICIENT", SCAPI_STATUS.GetPBErrText(SCAPI_STATUS.PB_VALIDATE_SCORE_INSUFFICIENT))
        Assert.Equal("STORE BIO HEADER FAILED", SCAPI_STATUS.GetPBErrText(SCAPI_STATUS.PB_E_STORE_BIO_HEADER_FAILED))
        Assert.Equal("STORE REFERENCE DATA FAILED", SCAPI_STATUS.GetPBErrText(SCAPI_STATUS.PB_E_STORE_REF_DATA_FAILED))
    End Sub

    <Fact>
    Public Sub FingerMessagesOfOPEGiveNothingWhereADMGivesEmpty()
        ' Both modules agree on mapped values, but an unmapped value gives Nothing from OPE and an
        ' empty string from ADM. Callers switching between the two must handle both results.
        Assert.Equal("Move finger up and left.", OPE.SCAPI_MOC.GetFpDirectionMsg(5))
        Assert.Equal("Move finger up and left.", ADM.SCAPI_MOC.GetFpDirectionMsg(5))
        Assert.Null(OPE.SCAPI_MOC.GetFpDirectionMsg(3))
        Assert.Equal("", ADM.SCAPI_MOC.GetFpDirectionMsg(3))

        Assert.Equal("The finger condition is too wet", OPE.SCAPI_MOC.GetFpConditionMsg(-2))
        Assert.Equal("The finger condition is too wet", ADM.SCAPI_MOC.GetFpConditionMsg(-2))
        Assert.Null(OPE.SCAPI_MOC.GetFpConditionMsg(2))
        Assert.Equal("", ADM.SCAPI_MOC.GetFpConditionMsg(2))
    End Sub

    ''' <summary>
    ''' The upper bound of each band belongs to that band: 25 is still Unacceptable and 26 already
    ''' starts the next band.
    ''' </summary>
    <Theory>
    <InlineData(25, "quality = 25/100 (Unacceptable)")>
    <InlineData(26, "quality = 26/100 (Margonal)")>
    <InlineData(75, "quality = 75/100 (Adequate)")>
    <InlineData(100, "quality = 100/100 (Excellent)")>
    Public Sub QualityBandsHaveInclusiveUpperBounds(quality As Integer, message As String)
        Assert.Equal(message, OPE.SCAPI_MOC.GetQualityMsg(quality))
        Assert.Equal(message, ADM.SCAPI_MOC.GetQualityMsg(quality))
    End Sub

    <Fact>
    Public Sub QualityAbove100HasNoText()
        ' 101 lies past every band, so OPE gives Nothing and ADM gives an empty string, as with
        ' the finger messages.
        Assert.Null(OPE.SCAPI_MOC.GetQualityMsg(101))
        Assert.Equal("", ADM.SCAPI_MOC.GetQualityMsg(101))
    End Sub

    <Fact>
    Public Sub Str2BinTurnsHexTextIntoBytes()
        ' aid starts as Nothing because Str2Bin ReDims the array passed ByRef.
        Dim aid() As Byte = Nothing
        Dim aid_len As Integer
        ' 16 hex digits give 16 \ 2 = 8 bytes, one for each pair of digits.
        Str2Bin(OPE.SCAPI_COM.MOI_AID, aid, aid_len)
        Assert.Equal(8, aid_len)
        Assert.Equal(New Byte() {&HA0, 0, 0, 0, &H54, &H48, 0, 1}, aid)

        ' "434d" splits into "43" and "4d", giving &H43 and &H4D, since base-16 conversion accepts
        ' lowercase digits; the array shrinks from 8 elements to 2.
        Str2Bin("434d", aid, aid_len)
        Assert.Equal(New Byte() {&H43, &H4D}, aid)
    End Sub

End Class
