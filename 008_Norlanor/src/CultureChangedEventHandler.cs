/*
 * Parameterless callback signature used to signal a culture change.
 */
namespace Norlanor
{
    public delegate void CultureChangedEventHandler();
}
