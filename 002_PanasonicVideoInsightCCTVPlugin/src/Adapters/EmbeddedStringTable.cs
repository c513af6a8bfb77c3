namespace Adapters
{
    /// <summary>
    /// Stands for the plug-in's table of hidden (encoded) strings, which is not part of this source.
    /// Nothing is decoded: an entry is answered by a reference to it, not by its text.
    /// </summary>
    public static class EmbeddedStringTable
    {
        public static string ReadInternedString(int id)
        {
            return "EmbeddedString#" + id;
        }
    }
}
