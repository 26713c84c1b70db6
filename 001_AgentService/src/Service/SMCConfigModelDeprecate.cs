using RestSharp.Deserializers;

namespace Agent_Service.Service
{
    /// <summary>
    /// SMC Config Model Deprecate (DON't USE)
    /// </summary>
    class SMCConfigModelDeprecate
    {
        public bool fpPreview { get; set; }
        public double fpPreviewTime { get; set; }
        public bool fpDialogMoveable { get; set; }
        public bool forceVerifyFP { get; set; }
    }
}
