/*
 * Wraps the smart card library's static calls for one reader session behind a single shared
 * instance. Results and the last failure live in the instance's properties, so a caller reads
 * error after a false or null return. A session opens a reader, which resets authType and reads
 * the card's type and CID. It then learns from the ADM applet how the holder is checked and reads
 * blocks after selecting their applet. Last, it proves either the card with a random or the holder
 * by PIN or fingerprint. verify depends on authType, which only getAuthorizePIN2 sets.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using Agent_Service.Enumeration;
using TORTEZA.RND.SmartCard.Core;
using TORTEZA.RND.SmartCard.Core.OPE;

namespace Agent_Service.Model
{
    /// <summary>
    /// The card reader and the card in it, through the OPE wrappers of the smart card library.
    /// Each call clears error first; a failed call leaves the library's status code in error.
    /// </summary>
    internal sealed class SMCHelper
    {
        static SMCHelper instance;

        /// <summary>
        /// Seconds the fingerprint preview loop runs before the snapshot; with 0 the do-while still
        /// runs one round.
        /// </summary>
        internal double fpPreviewTime = 3;
        /// <summary>
        /// When true, verify checks the holder even if it was given a random, instead of
        /// cross-authenticating the card.
        /// </summary>
        internal bool forceVerifyFP = false;

        internal bool isOpen { get; private set; }
        internal int rawCardType { get; private set; }
        internal CardType cardType { get; private set; }
        internal string CID { get; private set; }
        internal AuthorizeType authType { get; private set; } = AuthorizeType.Authorize_None;
        internal string laserNo { get; private set; }
        internal FPType fingerIndex { get; private set; } = FPType.FP_None;
        internal string envelope { get; private set; }
        internal int? error { get; private set; }
        /// <summary>
        /// Turns the stored status code into the library's text, or null while no error is kept.
        /// </summary>
        internal string errorMessage => error == null ? null : SCAPI_STATUS.GetSCAPIErrText(error.Value);

        private SMCHelper()
        {
        }

        internal static SMCHelper getInstance()
        {
            if (instance == null)
                instance = new SMCHelper();
            return instance;
        }

        /// <summary>The names of the attached readers, null when there is none or on error.</summary>
        internal string[] listReader()
        {
            error = null;
            // The library fills a string passed by ref, so it starts as BUFSIZE spaces.
            string list = new string(' ', SCAPI_COM.BUFSIZE);
            int status = 0;
            if (!check(SCAPI_COM.List_Reader(ref list, ref status), status))
                return null;

            // The buffer is split as NUL-separated names and whitespace-only pieces are dropped;
            // e.g. "R1\0R2\0" followed by spaces gives ["R1", "R2"].
            string[] readers = list.Split('\0').Where(name => !string.IsNullOrWhiteSpace(name)).ToArray();
            // An empty list gives null with error still null, so openReader supplies its own error
            // for that case.
            return readers.Length == 0 ? null : readers;
        }

        /// <summary>Opens the named reader ("" the first one) and reads the card's type and serial.</summary>
        internal bool openReader(string deviceName)
        {
            if (string.IsNullOrEmpty(deviceName))
            {
                string[] readers = listReader();
                if (readers == null)
                {
                    // Keeps the library's error if listing failed; otherwise no reader is
                    // attached, and UNKNOWN_READER is recorded.
                    error = error ?? SCAPI_STATUS.SCAPI_STATUS_UNKNOWN_READER;
                    return false;
                }
                deviceName = readers[0];
            }

            // Resetting state before the open means a failed open leaves isOpen false and authType
            // None, so a later verify won't reuse the previous card's method.
            error = null;
            isOpen = false;
            authType = AuthorizeType.Authorize_None;
            int type = 0, status = 0;
            if (!check(SCAPI_COM.Open_Reader(deviceName, ref type, ref status), status))
                return false;

            isOpen = true;
            rawCardType = type;
            // Only types from CardType26 to CardType38 map onto the enum; rawCardType keeps the
            // library's value, which the OPE calls take.
            cardType = (type >= (int)CardType.CardType26 && type <= (int)CardType.CardType38) ? (CardType)type : CardType.CardTypeUnknown;
            return getCardInfo();
        }

        internal bool getCardInfo()
        {
            error = null;
            string cardSN = new string(' ', SCAPI_COM.CID_BUFSIZE);
            // The four info buffers start as one space string; strings are immutable, so each ref
            // output still gets its own result.
            string chip = new string(' ', SCAPI_COM.INFO_BUFSIZE), os = chip, prePerso = chip, perso = chip;
            int status = 0;
            if (!check(SCAPI_COM.GetCardInfo(ref cardSN, ref chip, ref os, ref prePerso, ref perso, ref status), status))
                return false;

            CID = cardSN.Trim();
            return true;
        }

        /// <summary>Reads from the ADM applet how PIN2 is checked (fingerprint or PIN) and the laser number.</summary>
        internal bool getAuthorizePIN2()
        {
            // GetInfo_ADM reads from the selected applet, so ADM is selected first; a failed
            // selection keeps its error.
            if (!selectApplet(AppletType.Applet_ADM))
                return false;

            string version = new string(' ', SCAPI_COM.AID_BUFSIZE), laser = new string(' ', SCAPI_COM.AID_BUFSIZE);
            int state = 0, authorize = -1, status = 0;
            if (!check(SCAPI_OPE.GetInfo_ADM(rawCardType, ref version, ref state, ref authorize, ref laser, ref status), status))
                return false;

            // Any other value leaves authType None, and verify then takes the fingerprint path, as
            // it does for FP.
            authType = authorize == SCAPI_OPE.AUTHORIZE_FP ? AuthorizeType.Authorize_FP :
                authorize == SCAPI_OPE.AUTHORIZE_PIN ? AuthorizeType.Authorize_PIN : AuthorizeType.Authorize_None;
            laserNo = laser.Trim();
            return true;
        }

        /// <summary>The version in the block's 4-byte header; 0 and no error where the card lacks the applet or block.</summary>
        internal ushort getBlockVersion(AppletType applet, BlockIDType blockID)
        {
            // Reads the block's first 4 characters as the version; e.g. a header "0002" gives 2,
            // and a non-numeric header gives 0.
            string header = read(applet, blockID, 0, 4);
            // A card without this applet or block is not treated as a failure here: the error is
            // cleared and version 0 is returned.
            if (error == SCAPI_STATUS.SCAPI_STATUS_APPLICATION_NOT_EXIST || error == SCAPI_STATUS.SCAPI_STATUS_REFERENCE_DATA_NOT_FOUND)
                error = null;

            ushort blockVersion;
            return header != null && ushort.TryParse(header, out blockVersion) ? blockVersion : (ushort)0;
        }

        internal string read(AppletType applet, BlockIDType blockID, int offset, int size)
        {
            if (!selectApplet(applet))
                return null;

            string data = new string(' ', size);
            int status = 0;
            return check(SCAPI_OPE.Read_Data(rawCardType, (int)blockID, offset, size, ref data, ref status), status) ? data : null;
        }

        /// <summary>
        /// Cross-authenticates the card when given a random and forceVerifyFP is off; else checks the
        /// holder as authType says: PIN2 on the PIN pad, or the fingerprint, handing each captured
        /// frame to freshImageCb for fpPreviewTime seconds before the match. privateAccess asks the
        /// card to share its private data once the holder is verified.
        /// </summary>
        internal bool verify(string nonce, bool privateAccess, Action<Image> freshImageCb)
        {
            // Cleared before either path, so a card check, a PIN check or a failure never reports
            // an earlier finger.
            fingerIndex = FPType.FP_None;
            // A random with forceVerifyFP off means the card, not the holder, is checked;
            // verifyCard then sets error and envelope itself.
            if (nonce != null && !forceVerifyFP)
                return verifyCard(nonce);

            error = null;
            // With privateAccess the card is asked to share the MOI data once the holder passes;
            // otherwise nothing is shared.
            int shareData = privateAccess ? SCAPI_OPE.SHARE_DATA_MOI : SCAPI_OPE.SHARE_DATA_NONE;
            int status = 0;
            if (authType == AuthorizeType.Authorize_PIN)
            {
                int tryRemain = 0;
                // No PIN passes through this code; the remaining-tries count is read and
                // discarded.
                return check(SCAPI_OPE.Verify_PIN(rawCardType, SCAPI_OPE.PIN_ID_2, shareData, ref tryRemain, ref status), status);
            }

            // The || stops at the first failing call, so MOC_Init runs only after SetRequired_FP
            // succeeded, and error holds the first failure.
            if (!check(SCAPI_MOC.SetRequired_FP(rawCardType, (int)FPOptionType.Option_1_2, shareData, ref status), status)
                || !check(SCAPI_MOC.MOC_Init(ref status), status))
                return false;

            // MOC_ShowImageFile writes each frame to this temporary file, and the finally deletes
            // it however the loop ends.
            string imageFile = Path.GetTempFileName();
            try
            {
                DateTime previewEnd = DateTime.Now.AddSeconds(fpPreviewTime);
                do
                {
                    int present = 0, direction = 0;
                    if (!check(SCAPI_MOC.MOC_ShowImageFile(ref imageFile, ref present, ref direction, ref status), status))
                        return false;
                    // Only frames flagged present are handed on, and the callback takes ownership
                    // of each new Image. The bytes are loaded into memory first, so the Image
                    // holds no lock on the file the next frame overwrites.
                    if (present == SCAPI_MOC.PB_PRESENT && freshImageCb != null)
                        freshImageCb(Image.FromStream(new MemoryStream(File.ReadAllBytes(imageFile))));
                    // Polls at about ten rounds a second; e.g. the default 3 s preview gives about
                    // 30 rounds.
                    Thread.Sleep(100);
                } while (DateTime.Now < previewEnd);
            }
            finally
            {
                File.Delete(imageFile);
            }

            if (!check(SCAPI_MOC.MOC_SnapImage(SCAPI_MOC.FP_ID_1, ref status), status))
                return false;

            // Tries FP_1, then FP_2; the first that passes clears error, records its finger in
            // fingerIndex and ends the method.
            int? firstError = null;
            foreach (FPType finger in new[] { FPType.FP_1, FPType.FP_2 })
            {
                int verifyStatus = 0;
                if (check(SCAPI_MOC.MOC_VerifyFP((int)finger, ref verifyStatus, ref status), status) && verifyStatus == SCAPI_MOC.VERIFY_FP_STT_PASS)
                {
                    error = null;
                    fingerIndex = finger;
                    return true;
                }
                // Keeps the first failure: the library's status if the call failed, else
                // AUTHENTICATION_FAILED for a call that ran but didn't pass. E.g. FP_1 not
                // matching and FP_2 erroring leaves AUTHENTICATION_FAILED.
                firstError = firstError ?? error ?? SCAPI_STATUS.SCAPI_STATUS_AUTHENTICATION_FAILED;
            }
            error = firstError;
            return false;
        }

        /// <summary>The card's envelope (EnvelopeGMSx) over the given random.</summary>
        internal bool verifyCard(string nonce)
        {
            error = null;
            envelope = null;
            string request = new string(' ', SCAPI_COM.INFO_BUFSIZE);
            int requestLen = request.Length, status = 0;
            // The random goes in by ref with its length; the envelope comes back in request, and
            // the code takes requestLen as its length.
            if (!check(SCAPI_SASM.EnvelopeGMSx(SCAPI_SASM.SAS_INT_AUTH_RMACKEY_ADMIN, ref nonce, nonce.Length, ref request, ref requestLen, ref status), status))
                return false;

            // Only the first requestLen characters form the envelope; the rest of the INFO_BUFSIZE
            // buffer is dropped.
            envelope = request.Substring(0, requestLen);
            return true;
        }

        internal void closeReader()
        {
            error = null;
            // The close call's result isn't checked, so closeReader never sets error; it only
            // resets the session state.
            SCAPI_COM.CloseReader();
            isOpen = false;
            authType = AuthorizeType.Authorize_None;
        }

        private bool selectApplet(AppletType applet)
        {
            error = null;
            int status = 0;
            return check(SCAPI_COM.Select_Applet(getAID(applet), ref status), status);
        }

        private static string getAID(AppletType applet)
        {
            switch (applet)
            {
                case AppletType.Applet_ADM: return SCAPI_COM.ADM_AID;
                case AppletType.Applet_MOI: return SCAPI_COM.MOI_AID;
                case AppletType.Applet_MOI2: return SCAPI_COM.MOI2_AID;
                case AppletType.Applet_MOI3: return SCAPI_COM.MOI3_AID;
                case AppletType.Applet_MOI4: return SCAPI_COM.MOI4_AID;
                case AppletType.Applet_MOI5: return SCAPI_COM.MOI5_AID;
                case AppletType.Applet_NHSO: return SCAPI_COM.LORNETRO_AID;
                // An applet with no AID mapping throws instead of being stored in error.
                default: throw new ArgumentOutOfRangeException("applet");
            }
        }

        /// <summary>Keeps the status of a failed library call (its return code where the status is 0).</summary>
        private bool check(short result, int status)
        {
            if (result == SCAPI_STATUS.SCAPI_SUCCESS)
                return true;
            // The status out-parameter is preferred; when it is 0, the failed return code itself
            // is stored.
            error = status != 0 ? status : result;
            return false;
        }
    }
}
