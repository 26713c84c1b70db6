/*
 * Plain settable properties group the config into a preview section and a verify section, each a
 * nested class that callers read once the model is populated.
 */
namespace Agent_Service.Service
{
    /// <summary>
    /// SMC config model
    /// </summary>
    internal class SMCConfigModel
    {
        /// <summary>
        /// Both nested objects are null until assigned, so readers must check them before use.
        /// </summary>
        public FPPreview fpPreview { get; set; }
        public FPVerify fpVerify { get; set; }

        /// <summary>
        /// FPPreview
        /// </summary>
        internal class FPPreview
        {
            public bool showPreview { get; set; }

            public double duration { get; set; }

            public bool dialogMoveable { get; set; }
        }

        /// <summary>
        /// FPVerify
        /// </summary>
        internal class FPVerify
        {
            public bool force { get; set; }
        }
    }
}
