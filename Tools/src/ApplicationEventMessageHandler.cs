namespace Tools
{
    /// <summary>
    /// Handles publish events to be managed by the listener.
    /// </summary>
    public delegate void ApplicationEventMessageHandler(object sender, ApplicationEventMessageEventArgs args);
}
