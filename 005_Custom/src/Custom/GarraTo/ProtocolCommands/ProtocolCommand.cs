using System.Linq;
using System.IO.Ports;
using System.Threading;

namespace Custom.GarraTo.ProtocolCommands
{
    /// <summary>
    /// Class represents one command (SCPI or any other). If command sent to device has response, 
    /// command class stores sampled data from device.
    /// </summary>
    public partial class ProtocolCommand
    {
        #region Private variables
        /// <summary>
        /// Command to be executed by device
        /// </summary>
        private string command;
        /// <summary>
        /// Length of command response
        /// </summary>
        private int length;
        /// <summary>
        /// Does the command has a response
        /// </summary>
        private bool onTimeout;
        /// <summary>
        /// Timeout to sample command response
        /// </summary>
        private int timeout;
        #endregion
        #region Public properties
        /// <summary>
        /// Command (string) to be sent to device
        /// </summary>
        public string Command
        {
            get
            {
                return command;
            }
            set
            {
                command = value;
            }
        }
        /// <summary>
        /// Length of command response
        /// </summary>
        public int ResponseLength
        {
            get
            {
                return length;
            }
            set
            {
                // No bound is enforced; zero is the value the empty constructor uses for a command
                // without a reply.
                length = value;
            }
        }
        /// <summary>
        /// Does the command has a response?
        /// </summary>
        public bool ResponseOnTimeout
        {
            get
            {
                return onTimeout;
            }
            set
            {
                // Existing comments call this "has a response", yet the name points to taking the
                // reply on timeout; only the flag is stored, and other code decides what it means.
                onTimeout = value;
            }
        }
        /// <summary>
        /// Timeout to sample command response
        /// </summary>
        public int Timeout
        {
            get
            {
                return timeout;
            }
            set
            {
                // The unit is not fixed by this class, so callers must agree on it; zero is what
                // the empty constructor uses when no reply is expected.
                timeout = value;
            }
        }
        #endregion
        #region Public constructors
        /// <summary>
        /// Empty command (for commands without response)
        /// </summary>
        public ProtocolCommand()
        {
            // Defaults mean no command text, zero reply length, no wait and no timeout, so an
            // empty command never waits for a reply.
            command = string.Empty;
            length = 0;
            onTimeout = false;
            timeout = 0;
        }
        /// <summary>
        /// Command with / without response
        /// </summary>
        /// <param name="cmd">Command to be sent to device and execure</param>
        /// <param name="respLength">Length of response to be sampled</param>
        /// <param name="respOnTOut">Does the command has a response</param>
        /// <param name="tOut">Response sampling timeout</param>
        public ProtocolCommand(string cmd, 
            int respLength, 
            bool respOnTOut, 
            int tOut)
        {
            // Values are stored as given: a null command, negative length or negative timeout is
            // not checked or replaced here.
            command = cmd;
            length = respLength;
            onTimeout = respOnTOut;
            timeout = tOut;
        }
        #endregion
    }
}
