/*
 * Exposes a Nancy HTTP module under /smart-card that lets a client list card readers, connect to
 * one, read identity fields from the inserted card, run PIN or fingerprint verification, and
 * disconnect. Every route works through the object returned by SMCHelper.getInstance(), so the
 * order of calls matters. /connect/ must succeed before /info/, /read/, /authentication/, /verify/
 * and /verify/card/, which all answer 400 while the reader is not open; /verify/ also needs
 * authType to be other than Authorize_None. A read request flows from JSON field names to
 * SMCFieldType values, through a layout built from the card's block versions, into raw strings
 * read from the card, and back out as JSON keys. Fingerprint preview and forced-verification
 * settings live in a static dictionary shared by all instances, and helper failures come back with
 * its error and errorMessage in the body.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using Agent_Service.Model;
using Nancy;
using Nancy.ModelBinding;
using Agent_Service.Enumeration;
using System.Security.Cryptography;
using Agent_Service.License;
using System.Windows.Forms;

namespace Agent_Service.Service
{
    /// <summary>
    /// All routes are registered in the constructor. Per-request data lives only in handler locals,
    /// the instance fields hold helper objects, and settings that must outlast an instance sit in
    /// the static config.
    /// </summary>
    public class SmartCard : NancyModule
    {
        /// <summary>
        /// The routes read isOpen, authType, CID, error and errorMessage from this helper after
        /// each call, so a request depends on what earlier requests left in it.
        /// </summary>
        private SMCHelper smcHelper;
        /// <summary>
        /// Assigned only by prepareLayout during POST /read/, after the card's block versions are
        /// known, and then handed to readCard as a parameter.
        /// </summary>
        private SMCLayoutHelper layoutHelper;
        /// <summary>
        /// Static, so it is created once and shared by every instance of the module. POST /config/
        /// writes into it and the constructor copies two of its values into the helper. Keys are
        /// fpPreview, fpPreviewTime, fpDialogMoveable and forceVerifyFP.
        /// </summary>
        private static Dictionary<string, object> config;

        /// <summary>
        /// The base path is prefixed to every route below, so Get["/config/"] answers
        /// /smart-card/config/.
        /// </summary>
        public SmartCard() : base("/smart-card")
        {
            smcHelper = SMCHelper.getInstance();
            // Only the first construction seeds the defaults; fpPreviewTime and forceVerifyFP
            // start from whatever the helper held at that moment.
            if (config == null)
                config = new Dictionary<string, object>
                {
                    { "fpPreview", true },
                    { "fpPreviewTime", smcHelper.fpPreviewTime },
                    { "fpDialogMoveable", true },
                    { "forceVerifyFP", smcHelper.forceVerifyFP },
                };
            // Runs on every construction, so a value changed by POST /config/ reaches the helper
            // the next time this module is constructed, not when the POST returns. These are
            // unboxing casts, so config must hold a double and a bool under these keys, or an
            // InvalidCastException is thrown here.
            smcHelper.fpPreviewTime = (double)config["fpPreviewTime"];
            smcHelper.forceVerifyFP = (bool)config["forceVerifyFP"];

            // Returns the flat config regrouped into the nested SMCConfigModel shape: preview
            // settings under fpPreview and the force flag under fpVerify.
            Get["/config/"] = _ =>
            {
                return new SMCConfigModel
                {
                    fpPreview = new SMCConfigModel.FPPreview
                    {
                        showPreview = (bool)config["fpPreview"],
                        duration = (double)config["fpPreviewTime"],
                        dialogMoveable = (bool)config["fpDialogMoveable"]
                    },
                    fpVerify = new SMCConfigModel.FPVerify
                    {
                        force = (bool)config["forceVerifyFP"]
                    },
                };
            };
            // Answers 400 when configName is not a key of config. Otherwise it returns a copy of
            // the whole config, not just the named entry, with an added __deprecate__ notice that
            // points callers to GET /smart-card/config/. Building a new dictionary keeps the
            // notice out of the shared static one.
            Get["/config/{configName}"] = parameters =>
                    !config.ContainsKey(parameters.configName) ? (object)new ResponseWithHeader(HttpStatusCode.BadRequest) :
                        new Dictionary<string, object>(config)
                        {
                            { "__deprecate__", "Route GET /smart-card/config/{configName?} จะถูกยกเลิกในเวอร์ชั่นถัดไป กรุณาใช้ GET /smart-card/config/ แทน" }
                        };
            // Accepts the nested shape {fpPreview:{showPreview,duration,dialogMoveable},
            // fpVerify:{force}}. If binding that throws, it falls back to the flat
            // SMCConfigModelDeprecate shape. It answers 204 when either shape binds and 400 when
            // neither does.
            Post["/config/"] = _ =>
            {
                try
                {
                    SMCConfigModel model = this.Bind<SMCConfigModel>();
                    // A missing group leaves its keys untouched, so a body with only fpVerify
                    // changes forceVerifyFP alone.
                    if (model.fpPreview != null)
                    {
                        config["fpPreview"] = model.fpPreview.showPreview;
                        config["fpPreviewTime"] = model.fpPreview.duration;
                        config["fpDialogMoveable"] = model.fpPreview.dialogMoveable;
                    }

                    if (model.fpVerify != null)
                    {
                        config["forceVerifyFP"] = model.fpVerify.force;
                    }

                }
                catch (Exception)
                {
                    // Fallback for the flat shape. All four keys are overwritten together, with no
                    // per-group null checks as in the nested path.
                    SMCConfigModelDeprecate modelDeprecate;
                    try
                    {
                        modelDeprecate = this.Bind<SMCConfigModelDeprecate>();
                    }
                    catch (Exception)
                    {
                        return new ResponseWithHeader(HttpStatusCode.BadRequest);
                    }
                    config["fpPreview"] = modelDeprecate.fpPreview;
                    config["fpPreviewTime"] = modelDeprecate.fpPreviewTime;
                    config["fpDialogMoveable"] = modelDeprecate.fpDialogMoveable;
                    config["forceVerifyFP"] = modelDeprecate.forceVerifyFP;
                }

                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };

            // listReader returning null gives 404, while an empty array is still returned as
            // {"devices":[]} with a success status.
            Get["/device/"] = _ =>
            {
                string[] readers = smcHelper.listReader();
                if (readers == null)
                    return new ResponseWithHeader(HttpStatusCode.NotFound);

                var responseData = new Dictionary<string, string[]>
                    {
                        { "devices", readers }
                    };
                return Response.AsJson(responseData);
            };

            // deviceName may appear as a path segment or as a query parameter, but only the query
            // value is ever passed to openReader.
            Get["/connect/{deviceName?}"] = parameters =>
            {
                // A missing or empty query value becomes "", which goes to openReader unchanged.
                string deviceName = string.IsNullOrEmpty(Request.Query.deviceName) ? "" : Request.Query.deviceName;
                if (!string.IsNullOrEmpty(parameters.deviceName))
                { //เพื่อ deprecate :deviceName เดิมระบบต้องการ ให้ใส่ ?deviceName=xxx (แม้จะใส่ url param มาก็จะ redirect ไป ?deviceName=xxx อยู่ดี)
                    // Worked example: GET /smart-card/connect/R1 has Path
                    // "/smart-card/connect/R1"; removing "R1" leaves "/smart-card/connect/", so
                    // Location becomes SiteBase + "/smart-card/connect/?deviceName=R1" and the
                    // client retries in query form.
                    string redirectUrl = String.Format("{0}{1}?deviceName={2}",
                        Request.Url.SiteBase, Request.Path.Replace((string)parameters.deviceName, ""), parameters.deviceName);
                    return Nancy.ResponseExtensions.WithHeader(new ResponseWithHeader(HttpStatusCode.MovedPermanently), "Location", redirectUrl);
                }
                
                // On failure the body carries the helper's error and errorMessage with status 500.
                // On success the card type is reported as the integer rawCardType.
                if (!smcHelper.openReader(deviceName))
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                var responseData = new Dictionary<string, int>
                    {
                        { "cardType", smcHelper.rawCardType }
                    };
                return Response.AsJson(responseData);
            };

            Get["/info/"] = _ =>
            {
                // Without a prior successful /connect/ there is no card session, so the request is
                // refused with 400 before the card is touched.
                if (!smcHelper.isOpen)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                if (!smcHelper.getCardInfo())
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                // CID is trimmed because the helper's value can carry padding; GET /verify/ later
                // relies on the same CID for its hash.
                var responseData = new Dictionary<string, string>
                    {
                        { "cid", smcHelper.CID.Trim() }
                    };
                return Response.AsJson(responseData);
            };

            // Reads the requested fields from the card and answers with a JSON object keyed by the
            // same names the client sent.
            Post["/read/"] = _ =>
            {
                if (!smcHelper.isOpen)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                SMCRequestBodyModel model;
                try
                {
                    model = this.Bind<SMCRequestBodyModel>();
                }
                catch (Exception)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                // A body that fails to bind, or one without fields, gets 400 before any card
                // access.
                if (model.fields == null)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                // One unrecognized name makes the whole request 400 rather than being skipped.
                SMCFieldType[] requestFields = convertFieldToSMCFieldType(model.fields);
                if (requestFields == null)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // The layout is rebuilt on every read, so it reflects the block versions reported
                // by the card currently in the reader. A failure of the required first block gives
                // 500.
                if (!prepareLayout())
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                // Null means a card read recorded an error partway through, and the whole request
                // becomes 500.
                var rawDatas = readCard(smcHelper, layoutHelper, requestFields);

                if (rawDatas == null)
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                // Each SMCFieldType key is mapped back to its JSON name, and each value is decoded
                // to text or to a base64 image.
                var responseData = convertRawDatasToDictionary(rawDatas);
                return Response.AsJson(responseData);
            };

            Get["/authentication/"] = _ => {
                if (!smcHelper.isOpen)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // The call fills authType and laserNo on the helper; a failure is reported as 500
                // with the helper's error details.
                if (!smcHelper.getAuthorizePIN2())
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                string type = null;
                // Only fingerprint and PIN map to a response type. Any other authType ends in a
                // bare 500 without the helper's error fields.
                switch (smcHelper.authType)
                {
                    case AuthorizeType.Authorize_FP:
                        type = "fp";
                        break;
                    case AuthorizeType.Authorize_PIN:
                        type = "pin";
                        break;
                    default:
                        return new ResponseWithHeader(HttpStatusCode.InternalServerError);
                }

                // laserNo is passed through as the helper holds it, with no trimming, unlike CID
                // in /info/.
                var responseData = new Dictionary<string, string>
                    {
                        { "authenticationType", type },
                        { "laserNo", smcHelper.laserNo }
                    };
                return Response.AsJson(responseData);
            };

            Post["/verify/"] = _ =>
            {
                if (!smcHelper.isOpen)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // Verification needs a known method, so authType still at Authorize_None is
                // refused with 400.
                if (smcHelper.authType == AuthorizeType.Authorize_None)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                SMCVerifyModel model;
                try
                {
                    model = this.Bind<SMCVerifyModel>();
                }
                catch (Exception)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }
                // nonce stays null unless crossAuthen.random holds non-blank text. Once given, it
                // must be exactly 64 characters after trimming, or the request gets 400.
                string nonce = null;
                if (model.crossAuthen != null)
                {
                    if (!string.IsNullOrWhiteSpace(model.crossAuthen.random))
                    {
                        nonce = model.crossAuthen.random.Trim();
                        if (nonce.Length != 64)
                            return new ResponseWithHeader(HttpStatusCode.BadRequest);
                    }
                }

                Action<Image> freshImageCb = null;
                FrmPreviewFP frmPreviewFP = null;
                // The preview window is shown only when fpPreview is on and the card asks for a
                // fingerprint; PIN verification never opens it.
                bool doPreviewFP = (bool)config["fpPreview"] && smcHelper.authType == AuthorizeType.Authorize_FP;

                if (doPreviewFP)
                {
                    // The lambda captures the variable frmPreviewFP, not its current null value.
                    // It therefore draws on the form assigned on the next line whenever the helper
                    // passes it a new image.
                    freshImageCb = fpImage => {
                        frmPreviewFP.previewFP(fpImage);
                    };
                    frmPreviewFP = new FrmPreviewFP();

                    // With fpDialogMoveable off, the form loses its border and title bar, so the
                    // user cannot drag it.
                    if (!(bool)config["fpDialogMoveable"])
                        frmPreviewFP.FormBorderStyle = FormBorderStyle.None;

                    // The form is shown before verify so images can be previewed while the helper
                    // runs, and it is closed as soon as verify returns.
                    frmPreviewFP.Show();
                }

                // The nonce, model.privateAccess and the callback go straight to the helper. The
                // callback is null when no preview is wanted.
                bool verifyStatus = smcHelper.verify(nonce, model.privateAccess, freshImageCb);

                if (doPreviewFP)
                    frmPreviewFP.Close();

                // The envelope is returned only when verification passed, a cross-authentication
                // nonce was supplied and forceVerifyFP is false. Otherwise crossAuthen is still
                // present, with a null value.
                var isShowCrossAuthen = verifyStatus && nonce != null && (bool)config["forceVerifyFP"] == false;
                // verifyHash uses model.nonce, which is separate from crossAuthen.random; the two
                // nonces serve different outputs.
                var responseData = new Dictionary<string, object>
                    {
                        { "verifyStatus", verifyStatus },
                        { "verifyHash", getVerifyHash(verifyStatus, model.nonce) },
                        { "fingerIndex", smcHelper.fingerIndex },
                        { "crossAuthen", isShowCrossAuthen ? new Dictionary<string, string>{ { "envelope", smcHelper.envelope } } : null }
                    };

                // Error details are added only on failure, so a successful response has no error
                // or errorMessage keys.
                if (!verifyStatus)
                {
                    responseData.Add("errorMessage", smcHelper.errorMessage);
                    responseData.Add("error", smcHelper.error);
                }

                // Without a nonce, getResultHash has already returned null, and the key is dropped
                // rather than sent as null.
                if (String.IsNullOrEmpty(model.nonce))
                    responseData.Remove("verifyHash");

                // PIN verification has no finger, so fingerIndex is removed for it.
                if (smcHelper.authType == AuthorizeType.Authorize_PIN)
                    responseData.Remove("fingerIndex");

                return Response.AsJson(responseData);
            };

            // Unlike /verify/, this route needs no authType and no user input. It asks the helper
            // to verify the card itself against the client's random value and returns the
            // resulting envelope.
            Post["/verify/card/"] = _ =>
            {
                if (!smcHelper.isOpen)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                SMCVerifyCardModel model;
                try
                {
                    model = this.Bind<SMCVerifyCardModel>();
                }
                catch (Exception)
                {
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);
                }

                string nonce = model.random;

                // Here the random value is mandatory, whereas in /verify/ it is optional.
                if (string.IsNullOrEmpty(nonce))
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // Whitespace is trimmed before the length check, so " x…x " with 64 inner
                // characters passes.
                nonce = nonce.Trim();
                if (nonce.Length != 64)
                    return new ResponseWithHeader(HttpStatusCode.BadRequest);

                // A failed card verification is reported as 500 with the helper's error details.
                if (!smcHelper.verifyCard(nonce))
                    return getSmartCardRejectResponse(HttpStatusCode.InternalServerError);

                var responseData = new Dictionary<string, string>
                    {
                        { "envelope", smcHelper.envelope }
                    };
                return Response.AsJson(responseData);
            };

            Get["/disconnect/"] = _ =>
            {
                // Always answers 204, whether or not a reader was open, so repeated calls give the
                // same result.
                if (smcHelper.isOpen) smcHelper.closeReader();
                return new ResponseWithHeader(HttpStatusCode.NoContent);
            };

            // These two Config.ComponentList entries are set to true each time the module is
            // constructed.
            Config.ComponentList["Smart Card (Public read)"] = true;
            Config.ComponentList["Smart Card (Verify)"] = true;
        }

        /// <summary>
        /// Collects one SMCLayout for each applet block whose version the card reports, then
        /// installs the list in a layout helper chosen by card type. Only MOI BlockID0 is required:
        /// if it fails, the read answers 500. The remaining six calls always run in this order and
        /// ignore their results, so a failing or absent block just leaves its layout out of the
        /// list.
        /// </summary>
        private bool prepareLayout()
        {
            List<SMCLayout> layouts = new List<SMCLayout>();
            if (!prepareLayout(AppletType.Applet_MOI, BlockIDType.BlockID0, layouts)) // if get error stop and return
                return false;
            prepareLayout(AppletType.Applet_MOI, BlockIDType.BlockID1, layouts);
            prepareLayout(AppletType.Applet_MOI2, BlockIDType.BlockID0, layouts);
            prepareLayout(AppletType.Applet_MOI3, BlockIDType.BlockID0, layouts);
            prepareLayout(AppletType.Applet_MOI4, BlockIDType.BlockID0, layouts);
            prepareLayout(AppletType.Applet_MOI5, BlockIDType.BlockID0, layouts);
            prepareLayout(AppletType.Applet_NHSO, BlockIDType.BlockID0, layouts);

            // getInstance receives smcHelper.cardType, so the layout lookup can depend on the type
            // found at /connect/. setCardSpec is given the list built above.
            layoutHelper = SMCLayoutHelper.getInstance(smcHelper.cardType);
            layoutHelper.setCardSpec(layouts);
            return true;
        }

        /// <summary>
        /// Returns false both when the helper records an error and when the version is 0, so the
        /// caller cannot tell the two apart. Only a positive version adds a layout.
        /// </summary>
        private bool prepareLayout(AppletType applet, BlockIDType blockID, List<SMCLayout> layouts)
        {
            ushort blockVersion = smcHelper.getBlockVersion(applet, blockID);
            if (smcHelper.error != null) // if get error stop and return
                return false;

            // if cannot get block version just skip
            if (blockVersion == 0)
                return false;

            /* !!! Special case !!! i don't know why but they are version 3 in our of data sample !!! */
            if (applet == AppletType.Applet_MOI5 && blockID == BlockIDType.BlockID0 && blockVersion == 3)
                blockVersion = 1;

            // Worked example: MOI5 BlockID0 reported as version 3 is stored as
            // SMCLayout(Applet_MOI5, BlockID0, 1), while every other applet and block keeps the
            // version read from the card.
            layouts.Add(new SMCLayout(applet, blockID, blockVersion));
            return true;
        }

        /// <summary>
        /// Reads the fields in request order. A field with no layout, for example one whose block
        /// was skipped in prepareLayout, is left out of the result without error.
        /// </summary>
        private Dictionary<SMCFieldType, string> readCard(SMCHelper smcHelper, SMCLayoutHelper layoutHelper, SMCFieldType[] fields)
        {
            Dictionary<SMCFieldType, string> datas = new Dictionary<SMCFieldType, string>();
            foreach (var field in fields)
            {
                var layout = layoutHelper.find(field);
                if (layout != null)
                {
                    // offset and size come from the layout, so the same field can sit at different
                    // positions for different block versions.
                    var value = smcHelper.read(layout.applet, layout.blockID, layout.offset, layout.size);
                    // Any values already collected are discarded along with the failed read.
                    if (smcHelper.error != null) // if get error stop and return
                        return null;
                    // A field listed twice in the request reaches Add a second time, which throws
                    // for a key already present.
                    datas.Add(field, value);
                }
            }
            return datas;
        }

        /// <summary>
        /// Translates client field names into SMCFieldType values, keeping their order. The match
        /// is exact and case-sensitive, so "PersonalID" is rejected while "personalID" maps to PID.
        /// An empty input array gives an empty result, which later yields {}.
        /// </summary>
        private SMCFieldType[] convertFieldToSMCFieldType(string[] fields)
        {
            List<SMCFieldType> requestFields = new List<SMCFieldType>();
            foreach (string value in fields)
            {
                switch (value)
                {
                    case "personalID":
                        requestFields.Add(SMCFieldType.PID);
                        break;
                    case "thaiName":
                        requestFields.Add(SMCFieldType.NameTH);
                        break;
                    case "engName":
                        requestFields.Add(SMCFieldType.NameEN);
                        break;
                    case "dateOfBirth":
                        requestFields.Add(SMCFieldType.DOB);
                        break;
                    case "gender":
                        requestFields.Add(SMCFieldType.Sex);
                        break;
                    case "docNo":
                        requestFields.Add(SMCFieldType.DocNo);
                        break;
                    case "issuePlace":
                        requestFields.Add(SMCFieldType.IssuePlace);
                        break;
                    case "issueDate":
                        requestFields.Add(SMCFieldType.IssueDate);
                        break;
                    case "expireDate":
                        requestFields.Add(SMCFieldType.ExpireDate);
                        break;
                    case "faceImage":
                        requestFields.Add(SMCFieldType.FaceImage);
                        break;
                    case "addressOnCard":
                        requestFields.Add(SMCFieldType.AddressOnCard);
                        break;
                    case "titleFlag":
                        requestFields.Add(SMCFieldType.TitleFlag);
                        break;
                    case "nationality":
                        requestFields.Add(SMCFieldType.NAT);
                        break;
                    case "religion":
                        requestFields.Add(SMCFieldType.Religion);
                        break;
                    case "fatherPersonalID":
                        requestFields.Add(SMCFieldType.FID);
                        break;
                    case "fatherName":
                        requestFields.Add(SMCFieldType.FaName);
                        break;
                    case "fatherNationality":
                        requestFields.Add(SMCFieldType.FNAT);
                        break;
                    case "motherPersonalID":
                        requestFields.Add(SMCFieldType.MID);
                        break;
                    case "motherName":
                        requestFields.Add(SMCFieldType.MaName);
                        break;
                    case "motherNationality":
                        requestFields.Add(SMCFieldType.MNAT);
                        break;
                    case "dateOfMoveIn":
                        requestFields.Add(SMCFieldType.MoveInDate);
                        break;
                    case "placeOfBirth":
                        requestFields.Add(SMCFieldType.BornPlace);
                        break;
                    case "dateOfBirthInform":
                        requestFields.Add(SMCFieldType.BornDate);
                        break;
                    case "birthMoveInAddress":
                        requestFields.Add(SMCFieldType.BornMoveIn);
                        break;
                    case "dateOfBirthMoveInAddress":
                        requestFields.Add(SMCFieldType.BornMoveInDate);
                        break;
                    case "birthInformPersonalID":
                        requestFields.Add(SMCFieldType.BornInfPID);
                        break;
                    case "birthInformName":
                        requestFields.Add(SMCFieldType.BornInfName);
                        break;
                    case "birthInformRelation":
                        requestFields.Add(SMCFieldType.BornInfRelation);
                        break;
                    case "placeOfBirthInform":
                        requestFields.Add(SMCFieldType.BornRCodeDesc);
                        break;          
                    case "birthInformOfficerName":
                        requestFields.Add(SMCFieldType.BornOfficer);
                        break;
                    case "updateDateOfBirth":
                        requestFields.Add(SMCFieldType.MOI2_Update);
                        break;
                    case "docNoOfChangeFirstName":
                        requestFields.Add(SMCFieldType.ChangeFNameNo);
                        break;
                    case "placeOfChangeFirstName":
                        requestFields.Add(SMCFieldType.ChangeFNameRCodeDesc);
                        break;
                    case "dateOfChangeFirstName":
                        requestFields.Add(SMCFieldType.ChangeFNameDate);
                        break;
                    case "lastOfFirstName":
                        requestFields.Add(SMCFieldType.ChangeFName);
                        break;
                    case "docNoOfChangeLastName":
                        requestFields.Add(SMCFieldType.ChangeLNameNo);
                        break;
                    case "placeOfChangeLastName":
                        requestFields.Add(SMCFieldType.ChangeLNameRCodeDesc);
                        break;
                    case "dateOfChangeLastName":
                        requestFields.Add(SMCFieldType.ChangeLNameDate);
                        break;
                    case "lastOfLastName":
                        requestFields.Add(SMCFieldType.ChangeLName);
                        break;
                    case "updateDateOfChangeName":
                        requestFields.Add(SMCFieldType.MOI3_Update);
                        break;
                    case "couplePersonalID":
                        requestFields.Add(SMCFieldType.CoPID);
                        break;
                    case "coupleName":
                        requestFields.Add(SMCFieldType.CoName);
                        break;
                    case "dateOfMarry":
                        requestFields.Add(SMCFieldType.MarryDate);
                        break;
                    case "docNoOfMarry":
                        requestFields.Add(SMCFieldType.MarryNo);
                        break;
                    case "placeOfMarry":
                        requestFields.Add(SMCFieldType.MarryRCodeDesc);
                        break;
                    case "dateOfDivorce":
                        requestFields.Add(SMCFieldType.DivorceDate);
                        break;
                    case "docNoOfDivorce":
                        requestFields.Add(SMCFieldType.DivorceNo);
                        break;
                    case "placeOfDivorce":
                        requestFields.Add(SMCFieldType.DivorceRCodeDesc);
                        break;
                    case "updateDateOfMarryDivorce":
                        requestFields.Add(SMCFieldType.MOI4_Update);
                        break;
                    case "houseID":
                        requestFields.Add(SMCFieldType.HID_Public);
                        break;
                    case "address":
                        requestFields.Add(SMCFieldType.Address_Public);
                        break;
                    case "updateDateOfHouse":
                        requestFields.Add(SMCFieldType.MOI5_Update);
                        break;
                    case "nhsoPrivilege":
                        requestFields.Add(SMCFieldType.NHSO_Privilege); 
                        break;
                    case "nhsoSubPrivilege":
                        requestFields.Add(SMCFieldType.NHSO_SubPrivilege); 
                        break;
                    case "nhsoHospital1":
                        requestFields.Add(SMCFieldType.NHSO_Hospital1); 
                        break;
                    case "nhsoHospital2":
                        requestFields.Add(SMCFieldType.NHSO_Hospital2); 
                        break;
                    case "nhsoPayType":
                        requestFields.Add(SMCFieldType.NHSO_Pay); 
                        break;
                    case "nhsoIssueDate":
                        requestFields.Add(SMCFieldType.NHSO_IssueDate); 
                        break;
                    case "nhsoExpireDate":
                        requestFields.Add(SMCFieldType.NHSO_ExpireDate); 
                        break;
                    case "nhsoUpdateDate":
                        requestFields.Add(SMCFieldType.NHSO_Update); 
                        break;
                    case "nhsoProvinceRegister":
                        requestFields.Add(SMCFieldType.NHSO_CCDesc);
                        break;              
                    case "nhsoOrganType":
                        requestFields.Add(SMCFieldType.NHSO_OrganType);
                        break;
                    // The first unknown name aborts the conversion with null, and the route then
                    // answers 400.
                    default:
                        return null;
                }
            }
            return requestFields.ToArray();
        }

        /// <summary>
        /// Inverse of convertFieldToSMCFieldType, so each name accepted by /read/ comes back as the
        /// same JSON key. An SMCFieldType with no case here falls back to its enum name.
        /// </summary>
        private string mapSMCFieldTypeToField(SMCFieldType smcField)
        {
            // Translate to correct word
            string field = "";
            switch(smcField)
            {
                case SMCFieldType.PID:
                    field = "personalID";
                    break;
                case SMCFieldType.NameTH:
                    field = "thaiName";
                break;
                case SMCFieldType.NameEN:
                    field = "engName";
                break;
                case SMCFieldType.DOB:
                    field = "dateOfBirth";
                break;
                case SMCFieldType.Sex:
                    field = "gender";
                break;
                case SMCFieldType.DocNo:
                    field = "docNo";
                break;
                case SMCFieldType.IssuePlace:
                    field = "issuePlace";
                break;
                case SMCFieldType.IssueDate:
                    field = "issueDate";
                break;
                case SMCFieldType.ExpireDate:
                    field = "expireDate";
                break;
                case SMCFieldType.FaceImage:
                    field = "faceImage";
                break;
                case SMCFieldType.AddressOnCard:
                    field = "addressOnCard";
                break;
                case SMCFieldType.TitleFlag:
                    field = "titleFlag";
                break;
                case SMCFieldType.NAT:
                    field = "nationality";
                break;
                case SMCFieldType.Religion:
                    field = "religion";
                break;
                case SMCFieldType.FID:
                    field = "fatherPersonalID";
                break;
                case SMCFieldType.FaName:
                    field = "fatherName";
                break;
                case SMCFieldType.FNAT:
                    field = "fatherNationality";
                break;
                case SMCFieldType.MID:
                    field = "motherPersonalID";
                break;
                case SMCFieldType.MaName:
                    field = "motherName";
                break;
                case SMCFieldType.MNAT:
                    field = "motherNationality";
                break;
                case SMCFieldType.MoveInDate:
                    field = "dateOfMoveIn";
                break;
                case SMCFieldType.BornPlace:
                    field = "placeOfBirth";
                break;
                case SMCFieldType.BornDate:
                    field = "dateOfBirthInform";
                break;
                case SMCFieldType.BornMoveIn:
                    field = "birthMoveInAddress";
                break;
                case SMCFieldType.BornMoveInDate:
                    field = "dateOfBirthMoveInAddress";
                break;
                case SMCFieldType.BornInfPID:
                    field = "birthInformPersonalID";
                break;
                case SMCFieldType.BornInfName:
                    field = "birthInformName";
                break;
                case SMCFieldType.BornInfRelation:
                    field = "birthInformRelation";
                break;
                case SMCFieldType.BornRCodeDesc:
                    field = "placeOfBirthInform";
                break;
                case SMCFieldType.BornOfficer:
                    field = "birthInformOfficerName";
                break;
                case SMCFieldType.MOI2_Update:
                    field = "updateDateOfBirth";
                break;
                case SMCFieldType.ChangeFNameNo:
                    field = "docNoOfChangeFirstName";
                break;
                case SMCFieldType.ChangeFNameRCodeDesc:
                    field = "placeOfChangeFirstName";
                break;
                case SMCFieldType.ChangeFNameDate:
                    field = "dateOfChangeFirstName";
                break;
                case SMCFieldType.ChangeFName:
                    field = "lastOfFirstName";
                break;
                case SMCFieldType.ChangeLNameNo:
                    field = "docNoOfChangeLastName";
                break;
                case SMCFieldType.ChangeLNameRCodeDesc:
                    field = "placeOfChangeLastName";
                break;
                case SMCFieldType.ChangeLNameDate:
                    field = "dateOfChangeLastName";
                break;
                case SMCFieldType.ChangeLName:
                    field = "lastOfLastName";
                break;
                case SMCFieldType.MOI3_Update:
                    field = "updateDateOfChangeName";
                break;
                case SMCFieldType.CoPID:
                    field = "couplePersonalID";
                break;
                case SMCFieldType.CoName:
                    field = "coupleName";
                break;
                case SMCFieldType.MarryDate:
                    field = "dateOfMarry";
                break;
                case SMCFieldType.MarryNo:
                    field = "docNoOfMarry";
                break;
                case SMCFieldType.MarryRCodeDesc:
                    field = "placeOfMarry";
                break;
                case SMCFieldType.DivorceDate:
                    field = "dateOfDivorce";
                break;
                case SMCFieldType.DivorceNo:
                    field = "docNoOfDivorce";
                break;
                case SMCFieldType.DivorceRCodeDesc:
                    field = "placeOfDivorce";
                break;
                case SMCFieldType.MOI4_Update:
                    field = "updateDateOfMarryDivorce";
                break;
                case SMCFieldType.HID_Public:
                    field = "houseID";
                break;
                case SMCFieldType.Address_Public:
                    field = "address";
                break;
                case SMCFieldType.MOI5_Update:
                    field = "updateDateOfHouse";
                break;
                case SMCFieldType.NHSO_Privilege:
                    field = "nhsoPrivilege";
                break;
                case SMCFieldType.NHSO_SubPrivilege:
                    field = "nhsoSubPrivilege";
                break;
                case SMCFieldType.NHSO_Hospital1:
                    field = "nhsoHospital1";
                break;
                case SMCFieldType.NHSO_Hospital2:
                    field = "nhsoHospital2";
                break;
                case SMCFieldType.NHSO_Pay:
                    field = "nhsoPayType";
                break;
                case SMCFieldType.NHSO_IssueDate:
                    field = "nhsoIssueDate";
                break;
                case SMCFieldType.NHSO_ExpireDate:
                    field = "nhsoExpireDate";
                break;
                case SMCFieldType.NHSO_Update:
                    field = "nhsoUpdateDate";
                break;
                case SMCFieldType.NHSO_CCDesc:
                    field = "nhsoProvinceRegister";
                break;
                case SMCFieldType.NHSO_OrganType:
                    field = "nhsoOrganType";
                break;
                default:
                    field = smcField.ToString();
                break;
            }
            return field;
        }

        /// <summary>
        /// Builds the JSON body from the card values. The face image is turned into base64, and
        /// every other field is converted from Thai text to a readable string.
        /// </summary>
        private Dictionary<string, string> convertRawDatasToDictionary(Dictionary<SMCFieldType, string> rawDatas)
        {
            Dictionary<string, string> responseData = new Dictionary<string, string>();
            foreach (var rawData in rawDatas)
            {
                switch (rawData.Key)
                {
                    // The raw photo value is length-prefixed binary, so it is unpacked and
                    // base64-encoded instead of being decoded as text.
                    case SMCFieldType.FaceImage:
                        responseData.Add(mapSMCFieldTypeToField(rawData.Key), extractFaceImage(rawData.Value).ConvertToBase64String());
                        break;
                    default:
                        // The value is trimmed of padding, then converted with code page 874, the
                        // Windows Thai code page, which covers the TIS-620 character set.
                        responseData.Add(mapSMCFieldTypeToField(rawData.Key), rawData.Value.Trim().ConvertEncodingTIS620toUTF8(Encoding.GetEncoding(874)));
                        break;
                }
            }
            return responseData;
        }

        /// <summary>
        /// Turns the raw string back into bytes, reads a two-byte big-endian length, and returns
        /// that many bytes after the prefix.
        /// </summary>
        private byte[] extractFaceImage(string rawData)
        {
            var bytes = Encoding.Default.GetBytes(rawData);
            // Worked example: leading bytes 0x01, 0x2C give 1*256 + 44 = 300, so image is 300
            // bytes long.
            var size = bytes[0] * 256 + bytes[1];

            var image = new byte[size];

            // Copies bytes 2 through size+1. If the string yields fewer than size+2 bytes,
            // Array.Copy throws an ArgumentException.
            Array.Copy(bytes, 2, image, 0, size);
            return image;
        }

        /// <summary>
        /// Builds a JSON error response with the helper's current error and errorMessage, plus any
        /// extra data, under the given status. An extra dictionary that already contains either key
        /// would make Add throw.
        /// </summary>
        private Response getSmartCardRejectResponse(HttpStatusCode httpStatusCode, Dictionary<string, object> data = null)
        {
            if (data == null)
                data = new Dictionary<string, object>();

            data.Add("errorMessage", smcHelper.errorMessage);
            data.Add("error", smcHelper.error);

            // The status is set after AsJson because AsJson produces its own response object,
            // whose code is then overridden.
            Response res = Response.AsJson(data);
            res.StatusCode = httpStatusCode;
            return res;
        }

        /// <summary>
        /// Worked example: CID "123", verifyStatus true and fingerIndex 2 give mainData "123true2".
        /// ToLower makes the boolean text "true" or "false" rather than "True" or "False".
        /// </summary>
        private string getVerifyHash(bool verifyStatus, string nonce)
        {
            // ประกอบรหัส นปช. จากเครื่อง + ก่อน + นิ้วชี้
            var mainData = String.Format("{0}{1}{2}", smcHelper.CID.Trim(), verifyStatus.ToString().ToLower(), smcHelper.fingerIndex.ToString());
            return getResultHash(mainData, nonce);
        }

        /// <summary>
        /// Binds the result to the client's nonce and to this machine's mainboard serial, so the
        /// same data hashed with a different nonce or on a different machine gives a different
        /// value. A null or empty nonce returns null without hashing.
        /// </summary>
        private string getResultHash(string data, string nonce)
        {
            if (String.IsNullOrEmpty(nonce))
                return null;

            // ประกอบ nonce จาก app, รหัส นปช. จากเครื่อง + ก่อน + นิ้วชี้, รหัส mainboard, รหัส Agent
            var hashKey = String.Format("ELROREN{0}{1}{2}Agent", nonce, data, HardwareInfo.getMainboardSerialNo());
            // The whole key string is reversed before hashing, so a client checking the hash must
            // reverse the same concatenation.
            return getSHA256Hex(revertString(hashKey));
        }

        /// <summary>
        /// Reverse string
        /// </summary>
        /// <param name="input">input string</param>
        /// <returns>reserved string</returns>
        private static string revertString(string input)
        {
            // Reverses by UTF-16 code units, so "abc" becomes "cba".
            return new string(input.ToCharArray().Reverse().ToArray());
        }

        /// <summary>
        /// Get SHA256 Hex
        /// </summary>
        /// <param name="input">input sring</param>
        /// <returns>SHA256 Hex</returns>
        private static string getSHA256Hex(string input)
        {
            // The string is hashed as UTF-8 bytes, giving a 32-byte SHA-256 digest.
            byte[] inputHash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(input));
            return bytes2Hex(inputHash);
        }

        /// <summary>
        /// Convert byte array to hex string
        /// </summary>
        /// <param name="input">input byte array</param>
        /// <returns>hex string</returns>
        private static string bytes2Hex(byte[] input)
        {
            // Concatenates two lowercase hex digits per byte; the 32-byte digest becomes 64
            // characters, and 0x0A becomes "0a".
            string output = "";

            for (int i = 0; i < input.Length; i++)
            {
                output += input[i].ToString("x2");
            }

            return output;
        }
    }
}
