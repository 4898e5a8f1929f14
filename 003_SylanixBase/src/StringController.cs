namespace Sylanix.Base
{
    public static class StringController
    {
        /// <summary>
        /// Letters that label a zero-based index: 0 = "A", 25 = "Z", 26 = "AA".
        /// </summary>
        public static string IndexToAlphabetic(int index)
        {
            string letters = string.Empty;
            for (int n = index + 1; n > 0; n = (n - 1) / 26)
                letters = (char)('A' + (n - 1) % 26) + letters;
            return letters;
        }
    }
}
