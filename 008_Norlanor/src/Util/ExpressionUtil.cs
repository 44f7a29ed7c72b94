namespace Norlanor.Util
{
    // Possible function call status.
    internal enum FunctionStatus
    {
        // Success
        OK,
        // Call to undefined function.
        UndefinedFunction,
        // Wrong parameter count in calling a function.
        WrongParameterCount
    };
    // Possible symbol lookup status.
    internal enum SymbolStatus
    {
        // Success
        OK,
        // Call to undefined Symbol.
        UndefinedSymbol
    };
}
