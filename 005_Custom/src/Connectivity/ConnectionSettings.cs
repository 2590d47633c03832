using Custom.GarraTo;

namespace Connectivity
{
    /// <summary>
    /// Label and address are held here. Token, user and secret pass through to the ethernet
    /// settings object.
    /// </summary>
    internal sealed partial class ConnectionSettings
    {
        private string label;
        private string address;
        /// <summary>
        /// Created with the instance, so the token, user and secret accessors always have an object
        /// to use.
        /// </summary>
        private ComEthernet.EthernetSettings ethernet = new ComEthernet.EthernetSettings();

        internal ConnectionSettings()
        {
        }

        /// <summary>
        /// Null until set. No check is made on assignment.
        /// </summary>
        public string Label
        {
            get { return label; }
            set { label = value; }
        }

        public string Address
        {
            get { return address; }
            set { address = value; }
        }

        public string GetToken()
        {
            return ethernet.Token;
        }

        public void SetToken(string value)
        {
            ethernet.Token = value;
        }

        public string GetUser()
        {
            return ethernet.User;
        }

        public void SetUser(string value)
        {
            ethernet.User = value;
        }

        public string GetSecret()
        {
            return ethernet.Secret;
        }

        public void SetSecret(string value)
        {
            ethernet.Secret = value;
        }
    }
}
