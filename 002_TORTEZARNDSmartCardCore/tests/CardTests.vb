Imports System.IO

''' <summary>
''' The library's jobs through its wrappers, on the card stand-in (stubs/scapi) with a fresh copy of
''' the test card in tests/card for each test.
''' </summary>
Public Class CardTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own randomly named folder under the temp path, and xUnit builds a new
    ''' instance of this class for each test, so no test sees another test's card files.
    ''' </summary>
    Private ReadOnly card_dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly reader_name As String
    Private card_type As Integer
    Private err_code As Integer

    ''' <summary>
    ''' The card files are copied from the card folder beside the test binaries, and SCAPI_CARD_DIR
    ''' is pointed at the copy before any wrapper call is made. The reader is then opened through
    ''' OPE, so every test starts with an open OPE session and a known card_type.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(card_dir)
        For Each card_file In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "card"))
            File.Copy(card_file, Path.Combine(card_dir, Path.GetFileName(card_file)))
        Next
        Environment.SetEnvironmentVariable("SCAPI_CARD_DIR", card_dir)

        Dim reader_list As String = Space(OPE.SCAPI_COM.BUFSIZE)
        Assert.Equal(SCAPI_SUCCESS, OPE.SCAPI_COM.List_Reader(reader_list, err_code))
        ' List_Reader fills the buffer with NUL-separated names, and the first entry is used, the
        ' same way Program.Main picks its reader.
        reader_name = reader_list.Split(Chr(0))(0)
        Assert.Equal(SCAPI_SUCCESS, OPE.SCAPI_COM.Open_Reader(reader_name, card_type, err_code))
    End Sub

    ''' <summary>
    ''' Both OPE and ADM readers are closed, even in tests that never opened ADM, before the copied
    ''' card folder is deleted with its contents.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        OPE.SCAPI_COM.CloseReader()
        ADM.SCAPI_COM.CloseReader()
        Directory.Delete(card_dir, True)
    End Sub

    ''' <summary>
    ''' The MOI applet is selected again before every read, so a read that follows an ADM write
    ''' still goes through OPE's own selection. The buffer is space-filled to the requested size,
    ''' and a failed assert here fails the calling test.
    ''' </summary>
    Private Function ReadMOI(ByVal offset As Integer, ByVal size As Integer) As String
        Dim data As String = Space(size)
        Assert.Equal(SCAPI_SUCCESS, OPE.SCAPI_COM.Select_Applet(OPE.SCAPI_COM.MOI_AID, err_code))
        Assert.Equal(SCAPI_SUCCESS, OPE.SCAPI_OPE.Read_Data(card_type, OPE.SCAPI_OPE.DATA_BLOCK_MOI_1, offset, size, data, err_code))
        Return data
    End Function

    <Fact>
    Public Sub OpensTheCardAndReadsABlock()
        Assert.Equal(38, card_type)
        Assert.Equal("1100200543218", ReadMOI(4, 13))
        ' 100 bytes from offset 17 take in trailing padding, which Trim removes before comparing.
        Assert.Equal("นางสาว#สุดา##รักไทย", Trim(ReadMOI(17, 100)))
    End Sub

    <Fact>
    Public Sub VerifiesPIN2RightThenWrong()
        Dim conf As String = Path.Combine(card_dir, "card.conf")
        ' The pinpad entry in this test's own copy of card.conf becomes two values, and the test
        ' then expects the first verify to pass and the second to fail.
        File.WriteAllText(conf, File.ReadAllText(conf).Replace("pinpad=2468", "pinpad=2468|0000"))
        ' try_remain starts at -1, so the check after the successful verify shows that call left
        ' it unchanged.
        Dim try_remain As Integer = -1

        Assert.Equal(SCAPI_SUCCESS, OPE.SCAPI_OPE.Verify_PIN(card_type, OPE.SCAPI_OPE.PIN_ID_2, OPE.SCAPI_OPE.SHARE_DATA_NONE, try_remain, err_code))
        Assert.Equal(-1, try_remain)

        Assert.NotEqual(SCAPI_SUCCESS, OPE.SCAPI_OPE.Verify_PIN(card_type, OPE.SCAPI_OPE.PIN_ID_2, OPE.SCAPI_OPE.SHARE_DATA_NONE, try_remain, err_code))
        Assert.Equal(SCAPI_STATUS_INCORRECT_PIN, err_code)
        Assert.Equal(2, try_remain)
    End Sub

    <Fact>
    Public Sub WritesReadsBackAndLocksABlock()
        Dim adm_card_type As Integer
        ' ADM opens the same reader with its own card-type variable while the constructor's OPE
        ' session stays open.
        Assert.Equal(SCAPI_SUCCESS, ADM.SCAPI_COM.Open_Reader(reader_name, adm_card_type, err_code))
        Assert.Equal(SCAPI_SUCCESS, ADM.SCAPI_COM.Select_Applet(ADM.SCAPI_COM.MOI_AID, err_code))

        Assert.Equal(SCAPI_SUCCESS, ADM.SCAPI_ADM.Write_Data(adm_card_type, 0, 4, 13, "3100900112233", err_code))
        Assert.Equal("3100900112233", ReadMOI(4, 13))

        ' After the lock, the rejected write must leave the earlier value in place, which the
        ' final read confirms.
        Assert.Equal(SCAPI_SUCCESS, ADM.SCAPI_ADM.Lock_Data(adm_card_type, 0, err_code))
        Assert.NotEqual(SCAPI_SUCCESS, ADM.SCAPI_ADM.Write_Data(adm_card_type, 0, 4, 13, "1100900112233", err_code))
        Assert.Equal(SCAPI_STATUS_NO_PERMISSION, err_code)
        Assert.Equal("3100900112233", ReadMOI(4, 13))
    End Sub

    <Fact>
    Public Sub AFailingNativeStatusReachesErrCode()
        Assert.NotEqual(SCAPI_SUCCESS, OPE.SCAPI_COM.Open_Reader("No Such Reader", card_type, err_code))
        Assert.Equal(SCAPI_STATUS_UNKNOWN_READER, err_code)
        Assert.Equal("UNKNOWN READER", GetSCAPIErrText(err_code))
    End Sub

End Class
