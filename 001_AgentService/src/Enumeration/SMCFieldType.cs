/*
 * Byte-sized field identifiers, numbered implicitly from PID = 0 to NHSO_OrganType = 61. Each
 * region matches the layout group in SMCLayoutCardType26 that uses its members, and
 * SMCLayoutHelper.find takes these values to choose a row.
 */
namespace Agent_Service.Enumeration
{
    /// <summary>
    /// Values are implicit, so inserting a member anywhere renumbers every member after it. The
    /// underlying byte allows values up to 255.
    /// </summary>
    internal enum SMCFieldType : byte
    {
        PID = 0x00,
        NameTH,
        NameEN,
        DOB,
        Sex,
        DocNo,
        IssuePlace,
        IssueDate,
        ExpireDate,
        FaceImage,
        AddressOnCard,
        #region MOI Fields
        /// <summary>
        /// Only MOI block 0 versions 4 and above have a layout row for this field.
        /// </summary>
        TitleFlag,
        #endregion
        #region MOI Block1 Fields
        NAT,
        Religion,
        FID,
        FaName,
        FNAT,
        MID,
        MaName,
        MNAT,
        MoveInDate,
        #endregion
        #region MOI2 Fields
        BornPlace,
        BornDate,
        BornMoveIn,
        BornMoveInDate,
        BornInfPID,
        BornInfName,
        BornInfRelation,
        BornRCodeDesc,
        BornOfficer,
        MOI2_Update,
        #endregion
        #region MOI3 Fields
        ChangeFNameNo,
        ChangeFNameRCodeDesc,
        ChangeFNameDate,
        ChangeFName,
        ChangeLNameNo,
        ChangeLNameRCodeDesc,
        ChangeLNameDate,
        ChangeLName,
        MOI3_Update,
        #endregion
        #region MOI4 Fields
        CoPID,
        CoName,
        MarryDate,
        MarryNo,
        MarryRCodeDesc,
        DivorceDate,
        DivorceNo,
        DivorceRCodeDesc,
        MOI4_Update,
        #endregion
        #region MOI5 Fields
        HID_Public,
        Address_Public,
        MOI5_Update,
        #endregion
        #region NHSO Fields
        NHSO_Privilege,
        NHSO_SubPrivilege,
        NHSO_Hospital1,
        NHSO_Hospital2,
        NHSO_Pay,
        NHSO_IssueDate,
        NHSO_ExpireDate,
        NHSO_Update,
        NHSO_CCDesc,
        NHSO_OrganType,
        #endregion
    }
}
