''' <summary>
''' Reads the citizen ID of the card in the first reader through the OPE wrappers: list the
''' readers, open the first, select the MOI applet and read 13 bytes of block 0 at offset 4.
''' </summary>
Module Program

    Function Main() As Integer
        Dim err_code As Integer
        Dim card_type As Integer

        Dim reader_list As String = Space(BUFSIZE)
        If List_Reader(reader_list, err_code) <> SCAPI_SUCCESS Then Return Fail("List_Reader", err_code)
        Dim reader_name As String = reader_list.Split(Chr(0))(0)
        If Trim(reader_name) = "" Then Return Fail("List_Reader", SCAPI_STATUS_UNKNOWN_READER)
        Console.WriteLine("Reader: " & reader_name)

        If Open_Reader(reader_name, card_type, err_code) <> SCAPI_SUCCESS Then Return Fail("Open_Reader", err_code)
        Console.WriteLine("Card type: " & card_type)

        If Select_Applet(MOI_AID, err_code) <> SCAPI_SUCCESS Then Return Fail("Select_Applet", err_code)

        Dim citizen_id As String = Space(13)
        If Read_Data(card_type, DATA_BLOCK_MOI_1, 4, 13, citizen_id, err_code) <> SCAPI_SUCCESS Then Return Fail("Read_Data", err_code)
        Console.WriteLine("Citizen ID: " & citizen_id)

        CloseReader()
        Return 0
    End Function

    Private Function Fail(ByVal step_name As String, ByVal err_code As Integer) As Integer
        Console.WriteLine(step_name & " failed: " & GetSCAPIErrText(err_code))
        Return 1
    End Function

End Module
