using System;

namespace Agent_Service.Service
{
    /// <summary>
    /// SMC VerifyModel
    /// </summary>
    class SMCVerifyModel
    {
        public Boolean privateAccess { get; set; }
        public SMCVerifyCardModel crossAuthen { get; set; }
        public String nonce { get; set; }
    }

    /// <summary>
    /// SMC Verify Card Model
    /// </summary>
    class SMCVerifyCardModel
    {
        public String random { get; set; }
    }
}
