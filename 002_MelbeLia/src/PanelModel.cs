namespace MelbeLia
{
    /// <summary>
    /// Panel models; the value is the model's index in the panel icon list.
    /// </summary>
    public enum PanelModel
    {
        Unknown,
        OneLoopPanel,
        TwoLoopPanel,
        ModularPanel
    }

    /// <summary>
    /// Detector protocols a loop can run.
    /// </summary>
    public enum Protocol
    {
        Unknown,
        SystemSensor,
        Apollo,
        Protocol1,
        Protocol2
    }
}
