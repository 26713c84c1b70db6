using System;

namespace Agent_Service.Service
{
    /// <summary>
    /// Request Body
    /// </summary>
    class SMCRequestBodyModel
    {
        public String[] fields { get; set; }
    }
}
