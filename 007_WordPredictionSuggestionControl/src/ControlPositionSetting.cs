/*
 * Enumerates three placement options: under a word, after it, or fixed.
 */
namespace WordPredictionSuggestionControl
{
    public enum ControlPositionSetting
    {
        UnderWord,
        AfterWord,
        FixedPosition
    }
}
