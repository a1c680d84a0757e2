using System;

namespace CsApp
{
    /// <summary>
    /// Keeps a count.
    /// </summary>
    [Serializable]
    public class Counter : Object
    {
        /// <summary>Colors.</summary>
        public enum Colors
        {
            Red = 1,
            Green
        }

        /// <summary>A point.</summary>
        public struct Point
        {
            public int X;
            public int Y;
        }

        private int count = 0;

        /// <summary>Raised when the count changes.</summary>
        public event EventHandler Changed;

        /// <summary>
        /// Adds to the count.
        /// </summary>
        /// <param name="n">How much</param>
        /// <returns>The new count</returns>
        [Obsolete("Use Add2")]
        public int Add(int n)
        {
            count += n;
            return count;
        }
    }
}
