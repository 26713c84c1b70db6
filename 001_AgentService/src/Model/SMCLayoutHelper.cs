/*
 * Maps smart-card field identifiers to layout rows for each CardType.
 * SMCLayoutCardType26.getLayouts builds one flat list of SMCLayout rows, and each row is tagged
 * with an applet, a block ID and a block version, covering several versions of each block.
 * SMCLayoutHelper.getInstance caches one helper per card type that holds such a list. A caller
 * must then pass setCardSpec the applet/block/version groups a card carries; only after that can
 * find return the prepared row for a field within those groups.
 */
using System;
using System.Collections.Generic;
using Agent_Service.Enumeration;

namespace Agent_Service.Model
{
    /// <summary>
    /// There is one instance per card type, kept in the static cache. The constructor fills
    /// prepareLayouts, and specLayouts stays null until setCardSpec runs, so lookups only work in
    /// that order.
    /// </summary>
    internal sealed class SMCLayoutHelper
    {
        /// <summary>
        /// Cache keyed by card type, created lazily on the first getInstance call. Entries are
        /// never removed, so every later caller for a card type gets the same instance and the same
        /// spec.
        /// </summary>
        static Dictionary<CardType, SMCLayoutHelper> helper;
        /// <summary>
        /// Every known layout row for this card type; it is built by the constructor and never
        /// replaced afterwards.
        /// </summary>
        List<SMCLayout> prepareLayouts = null;
        /// <summary>
        /// The caller's chosen groups: null until setCardSpec runs, then the exact list that was
        /// passed in.
        /// </summary>
        List<SMCLayout> specLayouts = null;

        /// <summary>
        /// All 13 card types build their rows from SMCLayoutCardType26.getLayouts. Each call
        /// returns a newly built list, so two card types never share one list object.
        /// CardTypeUnknown has the value of CardType36, so it falls into the CardType36 case.
        /// </summary>
        private SMCLayoutHelper(CardType cardType)
        {
            switch (cardType)
            {
                case CardType.CardType26: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType27: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType28: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType29: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType30: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType31: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType32: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType33: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType34: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType35: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType36: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType37: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                case CardType.CardType38: { prepareLayouts = SMCLayoutCardType26.getLayouts(); break; }
                // Any other value, such as (CardType)25, throws here. The throw happens before
                // getInstance adds to the cache, so nothing is stored and every later call for
                // that value throws again.
                default: { throw new ArgumentOutOfRangeException(string.Format("CardType = {0} Invalid", cardType.GetHashCode())); }
            }
        }

        /// <summary>
        /// Returns the cached helper for the card type and builds it on the first request. Example:
        /// calling getInstance(CardType27) twice returns the same object, so a spec set through the
        /// first reference is already in place for the second.
        /// </summary>
        internal static SMCLayoutHelper getInstance(CardType cardType)
        {
            // Creates the cache on first use only; later calls keep the existing dictionary.
            helper = (helper == null) ? new Dictionary<CardType, SMCLayoutHelper>() { } : helper;
            if (!helper.ContainsKey(cardType)) { helper.Add(cardType, new SMCLayoutHelper(cardType)); }
            return helper[cardType];
        }

        /// <summary>
        /// Records which applet/block/version groups the card carries and must run before find. A
        /// null list throws ArgumentNullException and an empty list throws ArgumentException;
        /// either way any earlier spec stays in place.
        /// </summary>
        internal void setCardSpec(List<SMCLayout> layouts)
        {
            if (layouts == null) { throw new ArgumentNullException(); }
            if (layouts.Count == 0) { throw new ArgumentException(); }
            // The list is kept by reference, not copied, so later changes the caller makes to it
            // show up in find. Calling this again replaces the spec for everyone holding this
            // cached instance.
            specLayouts = layouts;
        }

        /// <summary>
        /// Walks specLayouts in order and, for each entry, scans every prepared row. It returns the
        /// first prepared row whose applet, block ID and block version equal the spec entry's and
        /// whose fieldID equals the argument. The spec entry's own fieldID plays no part, so one
        /// spec entry selects a whole group. Example: with a spec entry for Applet_MOI, BlockID0,
        /// version 4, find(TitleFlag) returns the row created with 5931; with version 3 it returns
        /// null, because version 3 of that group has no TitleFlag row.
        /// </summary>
        internal SMCLayout find(SMCFieldType fieldID)
        {
            // Enforces the call order: calling find before setCardSpec throws
            // InvalidOperationException rather than returning null.
            if (specLayouts == null) { throw new InvalidOperationException("Method SetCardSpec() ต้องถูกเรียกใช้งานก่อน Method Find()"); }
            // setCardSpec refuses an empty list but keeps the caller's list itself, so this throw
            // is reached only if that list was emptied afterwards.
            if (specLayouts.Count == 0) { throw new MissingMemberException(); }
            foreach (SMCLayout specLayout in specLayouts)
            {
                foreach (SMCLayout prepareLayout in prepareLayouts)
                {
                    // The cost is spec rows times prepared rows, and several spec rows naming the
                    // same group rescan the same prepared rows.
                    if (CompareSMCLayout(specLayout, prepareLayout))
                    {
                        // If a field exists in two selected groups, the group that comes earlier
                        // in the spec wins.
                        if (prepareLayout.fieldID == fieldID) { return prepareLayout; }
                    }
                }
            }
            // Null, not an exception, means no selected group defines the field, so callers must
            // check for it.
            return null;
        }

        /// <summary>
        /// Two rows match when applet, block ID and block version are all equal; fieldID and the
        /// other constructor values are not compared.
        /// </summary>
        private bool CompareSMCLayout(SMCLayout specLayout, SMCLayout prepareLayout)
        {
            if (specLayout.applet != prepareLayout.applet) { return false; }
            if (specLayout.blockID != prepareLayout.blockID) { return false; }
            if (specLayout.blockVersion != prepareLayout.blockVersion) { return false; }
            return true;
        }
    }

    /// <summary>
    /// Holds the layout tables. getLayouts is the only non-private member, and each call rebuilds
    /// the whole list from scratch.
    /// </summary>
    class SMCLayoutCardType26
    {
        /// <summary>
        /// Appends the groups in a fixed order: MOI block 0 versions 3, 4 and 1003; MOI block 1
        /// version 3; MOI2, MOI3 and MOI4 version 3; MOI5 version 1; then NHSO versions 1 to 4.
        /// That comes to 11+12+12+9+10+9+9+3+8+9+10+10 = 112 rows. Each field appears at most once
        /// per group, so this order does not change what find returns.
        /// </summary>
        internal static List<SMCLayout> getLayouts()
        {
            List<SMCLayout> prepareLayouts = new List<SMCLayout>() { };
            addData_MOI_Block0_v0003(prepareLayouts);
            addData_MOI_Block0_v0004(prepareLayouts);
            addData_MOI_Block0_v1003(prepareLayouts);
            addData_MOI_Block1_v0003(prepareLayouts);
            addData_MOI2_Block0_v0003(prepareLayouts);
            addData_MOI3_Block0_v0003(prepareLayouts);
            addData_MOI4_Block0_v0003(prepareLayouts);
            addData_MOI5_Block0_v0001(prepareLayouts);
            addData_NHSO_Block0_v0001(prepareLayouts);
            addData_NHSO_Block0_v0002(prepareLayouts);
            addData_NHSO_Block0_v0003(prepareLayouts);
            addData_NHSO_Block0_v0004(prepareLayouts);
            return prepareLayouts;
        }

        #region MOI PID
        private static void addData_MOI_Block0_v0003(List<SMCLayout> layout)
        {
            addData_MOI_Block0(layout, 3);
        }

        private static void addData_MOI_Block0_v0004(List<SMCLayout> layout)
        {
            addData_MOI_Block0(layout, 4);
        }

        private static void addData_MOI_Block0_v1003(List<SMCLayout> layout)
        {
            addData_MOI_Block0(layout, 1003);
        }

        /// <summary>
        /// Shared by versions 3, 4 and 1003 of MOI block 0. All three get the same eleven rows, and
        /// versions 4 and above, which includes 1003, also get TitleFlag, giving 11, 12 and 12
        /// rows.
        /// </summary>
        private static void addData_MOI_Block0(List<SMCLayout> layout, ushort blockVersion)
        {
            AppletType applet = AppletType.Applet_MOI;
            BlockIDType blockID = BlockIDType.BlockID0;

            // In most rows below, the first of the two numbers after the field equals the previous
            // row's first number plus its second, for example 4 + 13 = 17 and 17 + 100 = 117.
            // Every row in this group passes true as the last argument, as MOI5 and NHSO rows do,
            // while MOI block 1, MOI2, MOI3 and MOI4 rows pass false.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.PID, 4, 13, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NameTH, 17, 1 * 100, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NameEN, 117, 1 * 100, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.DOB, 217, 8, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.Sex, 225, 1, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.DocNo, 226, 20, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.IssuePlace, 246, 1 * 100, true));
            // This row breaks that pattern: IssuePlace gives 246 + 100 = 346, but this row starts
            // at 359.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.IssueDate, 359, 8, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ExpireDate, 367, 8, true));
            // 377 + 5120 = 5497, which is the first number of the next row.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.FaceImage, 377, 1 * 5120, true));
            // 2 * 80 is 160, and 5497 + 160 = 5657, which is below TitleFlag's 5931.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.AddressOnCard, 5497, 2 * 80, true));
            // This is a numeric comparison, so 1003 passes along with 4 while version 3 does not.
            if (blockVersion >= 4)
            {
                layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.TitleFlag, 5931, 1, true));
            }
        }

        /// <summary>
        /// Block 1 has only this version, so a spec naming any other block 1 version finds none of
        /// these fields.
        /// </summary>
        private static void addData_MOI_Block1_v0003(List<SMCLayout> layout)
        {
            AppletType applet = AppletType.Applet_MOI;
            BlockIDType blockID = BlockIDType.BlockID1;
            ushort blockVersion = 3;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NAT, 215, 20, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.Religion, 235, 20, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.FID, 255, 13, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.FaName, 268, 80, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.FNAT, 348, 20, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MID, 368, 13, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MaName, 381, 80, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MNAT, 461, 20, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MoveInDate, 481, 8, false));
        }
        #endregion

        #region MOI2 เกิด
        private static void addData_MOI2_Block0_v0003(List<SMCLayout> layout)
        {
            AppletType applet = AppletType.Applet_MOI2;
            BlockIDType blockID = BlockIDType.BlockID0;
            ushort blockVersion = 3;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornPlace, 4, 150, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornDate, 154, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornMoveIn, 162, 150, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornMoveInDate, 312, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornInfPID, 320, 13, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornInfName, 333, 80, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornInfRelation, 413, 30, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornRCodeDesc, 443, 40, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.BornOfficer, 483, 80, false));
            // This row does not follow on: BornOfficer gives 483 + 80 = 563, yet this row starts
            // at 819.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MOI2_Update, 819, 8, false));
        }
        #endregion

        #region MOI3 ชื่อสกุล
        private static void addData_MOI3_Block0_v0003(List<SMCLayout> layout)
        {
            AppletType applet = AppletType.Applet_MOI3;
            BlockIDType blockID = BlockIDType.BlockID0;
            ushort blockVersion = 3;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeFNameNo, 4, 11, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeFNameRCodeDesc, 15, 40, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeFNameDate, 55, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeFName, 63, 60, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeLNameNo, 123, 11, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeLNameRCodeDesc, 134, 40, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeLNameDate, 174, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.ChangeLName, 182, 60, false));
            // ChangeLName gives 182 + 60 = 242, while this row starts at 498.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MOI3_Update, 498, 8, false));
        }
        #endregion

        #region MOI4 สมรส
        private static void addData_MOI4_Block0_v0003(List<SMCLayout> layout)
        {
            AppletType applet = AppletType.Applet_MOI4;
            BlockIDType blockID = BlockIDType.BlockID0;
            ushort blockVersion = 3;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.CoPID, 4, 13, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.CoName, 17, 80, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MarryDate, 97, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MarryNo, 105, 15, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MarryRCodeDesc, 120, 50, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.DivorceDate, 170, 8, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.DivorceNo, 178, 15, false));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.DivorceRCodeDesc, 193, 50, false));
            // DivorceRCodeDesc gives 193 + 50 = 243, while this row starts at 499.
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MOI4_Update, 499, 8, false));
        }
        #endregion

        #region MOI5 ที่อยู่อาศัยปัจจุบัน
        /// <summary>
        /// This group has a single version, and its three rows follow on fully: 4 + 11 = 15 and 15
        /// + 160 = 175.
        /// </summary>
        private static void addData_MOI5_Block0_v0001(List<SMCLayout> layout)
        {
            AppletType applet = AppletType.Applet_MOI5;
            BlockIDType blockID = BlockIDType.BlockID0;
            ushort blockVersion = 1;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.HID_Public, 4, 11, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.Address_Public, 15, 2 * 80, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.MOI5_Update, 175, 8, true));
        }
        #endregion

        #region NHSO
        private static void addData_NHSO_Block0_v0001(List<SMCLayout> layout)
        {
            addData_NHSO_Block0(layout, 1);
        }

        private static void addData_NHSO_Block0_v0002(List<SMCLayout> layout)
        {
            addData_NHSO_Block0(layout, 2);
        }

        private static void addData_NHSO_Block0_v0003(List<SMCLayout> layout)
        {
            addData_NHSO_Block0(layout, 3);
        }

        private static void addData_NHSO_Block0_v0004(List<SMCLayout> layout)
        {
            addData_NHSO_Block0(layout, 4);
        }

        /// <summary>
        /// Shared by NHSO versions 1 to 4. Every version gets the eight rows from NHSO_Privilege to
        /// NHSO_Update; versions 2 and up add NHSO_CCDesc, and versions 3 and up add
        /// NHSO_OrganType, giving 8, 9, 10 and 10 rows.
        /// </summary>
        private static void addData_NHSO_Block0(List<SMCLayout> layout, ushort blockVersion)
        {
            AppletType applet = AppletType.Applet_NHSO;
            BlockIDType blockID = BlockIDType.BlockID0;
            // Moves the two later rows one step for version 4: NHSO_CCDesc is at 369 for versions
            // 2 and 3 but 370 for version 4, and NHSO_OrganType is at 501 versus 502. The eight
            // earlier rows keep the same numbers in every version.
            int rCodeAdjust = (blockVersion >= 4) ? 1 : 0;

            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_Privilege, 4, 60, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_SubPrivilege, 64, 100, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_Hospital1, 164, 80, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_Hospital2, 244, 80, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_Pay, 324, 1, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_IssueDate, 325, 8, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_ExpireDate, 333, 8, true));
            layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_Update, 341, 8, true));

            // NHSO_Update gives 341 + 8 = 349, so this row does not follow on. Version 1 has no
            // row for this field, so find returns null for it under a version 1 spec.
            if (blockVersion >= 2)
            {
                layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_CCDesc, 369 + rCodeAdjust + 0, 20, true));
            }
            // Only versions 3 and 4 get this row.
            if (blockVersion >= 3)
            {
                layout.Add(new SMCLayout(applet, blockID, blockVersion, SMCFieldType.NHSO_OrganType, 501 + rCodeAdjust + 0, 10, true));
            }
        }
        #endregion
    }

    class SMCLayoutCardType27 : SMCLayoutCardType26 { }
    
    class SMCLayoutCardType28 : SMCLayoutCardType26 { }

    class SMCLayoutCardType29 : SMCLayoutCardType26 { }

    class SMCLayoutCardType30 : SMCLayoutCardType26 { }

    class SMCLayoutCardType31 : SMCLayoutCardType26 { }

    class SMCLayoutCardType32 : SMCLayoutCardType26 { }

    class SMCLayoutCardType33 : SMCLayoutCardType26 { }

    class SMCLayoutCardType34 : SMCLayoutCardType26 { }

    class SMCLayoutCardType35 : SMCLayoutCardType26 { }

    class SMCLayoutCardType36 : SMCLayoutCardType26 { }
}
