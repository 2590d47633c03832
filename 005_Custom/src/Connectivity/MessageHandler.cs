namespace Connectivity

{

    /// <summary>

    /// Represents the method that will handle the connection events.

    /// </summary>

    /// <param name="sender">Event sender</param>

    /// <param name="e">Event args</param>

    internal delegate void MessageHandler(object sender, ConnectionEventArgs e);

}
