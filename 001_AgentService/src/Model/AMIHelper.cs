/*
 * Keeps one process-wide TCP connection to the AMI server, whose host and port setEnvironment
 * stores in static fields. Callers take the shared instance, call Connect, then send messages with
 * Request, and read ErrorCode and ErrorMessage when a call fails. Connect and Request turn socket
 * errors into that error state instead of throwing, and a failed Request also drops the
 * connection, so IsConnected turns false.
 */
using System;
using System.Net.Sockets;
using System.Text;

namespace Agent_Service.Model
{
    /// <summary>
    /// TCP client of the AMI server that POST /ami/environment/ sets.
    /// </summary>
    public class AMIHelper
    {
        private const int ReceiveTimeout = 10000;

        /// <summary>
        /// The single instance that getInstance hands out, created on its first call.
        /// </summary>
        private static AMIHelper instance;
        private static string host;
        private static string port;

        private TcpClient client;

        public int ErrorCode { get; private set; }
        public string ErrorMessage { get; private set; }

        public bool IsConnected => client != null && client.Connected;

        protected AMIHelper()
        {
        }

        public static AMIHelper getInstance()
        {
            if (instance == null)
                instance = new AMIHelper();
            return instance;
        }

        public static void setEnvironment(string host, string port)
        {
            AMIHelper.host = host;
            AMIHelper.port = port;
        }

        public void Connect()
        {
            // Closing any earlier connection first means a repeated Connect replaces the old
            // socket instead of keeping two.
            Disconnect();

            try
            {
                client = new TcpClient(host, int.Parse(port));
                // With this 10000 ms time-out, Receive throws a SocketException after 10 s without
                // data, and Request reports it as a time-out.
                client.ReceiveTimeout = ReceiveTimeout;
            }
            catch (SocketException e)
            {
                setError(e);
            }
        }

        /// <summary>
        /// Sends the message and gives back the bytes that the server answers.
        /// </summary>
        /// <returns>false on a socket error, a closed connection or a time-out (see ErrorCode and ErrorMessage)</returns>
        public bool Request(string message, ref byte[] result)
        {
            try
            {
                Socket socket = client.Client;
                socket.Send(Encoding.UTF8.GetBytes(message));

                // One Receive call: the answer is whatever arrives in a single read, at most
                // ReceiveBufferSize bytes (8192 by default).
                byte[] buffer = new byte[client.ReceiveBufferSize];
                int count = socket.Receive(buffer);
                // Zero bytes means the peer closed the connection; raising ConnectionReset sends
                // that case through the same error path as a socket failure.
                if (count == 0)
                    throw new SocketException((int)SocketError.ConnectionReset);

                result = new byte[count];
                Array.Copy(buffer, result, count);
                return true;
            }
            catch (SocketException e)
            {
                setError(e);
                Disconnect();
                return false;
            }
        }

        public void Disconnect()
        {
            if (client != null)
                client.Close();
            client = null;
        }

        private void setError(SocketException e)
        {
            ErrorCode = (int)e.SocketErrorCode;
            ErrorMessage = e.Message;
        }
    }
}
