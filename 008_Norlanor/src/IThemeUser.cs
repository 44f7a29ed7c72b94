namespace Norlanor
{
    /// <summary>
    /// IThemeUser is an interface that an embedded control can implement to be notified to reapply
    /// the overall theme.
    /// </summary>
    public interface IThemeUser
    {
        void ApplyTheme();
    }
}
