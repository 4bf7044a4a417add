// Stand-in for the add-on's hidden-string table. It decodes nothing: every index reads as the
// placeholder "UNREADABLE_" + index, the same placeholder the add-on's own files already write.
namespace StringResources
{
    public static class StringTable
    {
        public static string GetString(int index) => "UNREADABLE_" + index;
        public static string ol99ukmDA(int index) => "UNREADABLE_" + index;
    }
}
