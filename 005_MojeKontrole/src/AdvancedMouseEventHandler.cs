namespace MojeKontrole
{
    /// <summary>
    /// Handles the events of <see cref="AdvancedMouseEventsMonitor"/>.
    /// </summary>
    public delegate void AdvancedMouseEventHandler(object sender, AdvancedMouseEventArgs e);
}
