namespace MelbeLia
{
    /// <summary>
    /// The panel makers the program is branded for (005 Company.CompanyEnum).
    /// </summary>
    public enum Companies
    {
        DRANEREL,
        QUATAVEL,
        Zalbetor,
        TELTAVIO
    }
}
