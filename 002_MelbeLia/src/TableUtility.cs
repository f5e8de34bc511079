namespace MelbeLia
{
    public static class TableUtility
    {
        /// <summary>
        /// Joins the items' texts with the delimiter, for example "a\nb\nc".
        /// </summary>
        public static string GetDelimitedList<T>(string delimiter, T[] items)
        {
            return string.Join(delimiter, items);
        }
    }
}
