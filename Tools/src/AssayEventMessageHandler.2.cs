namespace Tools
{
    /// <summary>
    ///   Handles publish events to be managed by the listener.
    /// </summary>
    public delegate void AssayEventMessageHandler(object sender, AssayEventMessageEventArgs args);
}
