/*
 * Parameterless callback signature used to signal a theme change.
 */
namespace Norlanor
{
    public delegate void ThemeChangedEventHandler();
 
}
