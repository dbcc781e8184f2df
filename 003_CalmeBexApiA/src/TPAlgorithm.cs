namespace CalmeBexApiA
{
    /// <summary>
    /// TPAlgorithm
    /// </summary>
    public class TPAlgorithm
    {
        /// <summary>
        /// Calc
        /// </summary>
        public int Calc()
        {
            // Every call returns 1; no input or instance state affects it.
            return 1;
        }
    }
}
