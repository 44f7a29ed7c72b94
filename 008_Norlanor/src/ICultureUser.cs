/*
 * Lets a component be told to reapply the current culture.
 */
namespace Norlanor
{
    public interface ICultureUser
    {
        void ApplyCulture();
    }
}
