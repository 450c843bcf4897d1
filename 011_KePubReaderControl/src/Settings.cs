/*
 * Reassignable static path settings: a development root and names for reader pages and temporary
 * books.
 */
namespace KePubReaderControl
{
    public static class Settings
    {
        public static string DEVELOPMENT_APPLICATION_ROOT = "C:\\Development\\Components\\KePubReaderControl";
        public static string BOOK_PAGE_ROOT = "reader";
        public static string BOOK_TEMP_DIRECTORY = "books";
    }
}
