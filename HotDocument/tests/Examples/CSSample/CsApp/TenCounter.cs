namespace CsApp
{
    /// <summary>
    /// Counts in tens.
    /// </summary>
    class TenCounter : Counter
    {
    }
}
