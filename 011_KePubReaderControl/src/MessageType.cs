/*
 * Lists message kinds; Unknown, value zero, is the default for an unset MessageType.
 */
namespace KePubReaderControl
{
    public enum MessageType
    {
        Unknown,
        GenericMessage,
        StringToRead,
        LoadingComplete,
        NewSelectionDetected,
        ReadingStopped
    }
}
