/*
 * Bit-flag log levels: ALL combines the five levels into 31, and OFF is zero.
 */
using System;

namespace Norlanor
{
    [Flags]
    public enum LogLevel
    {
        OFF = 0,
        FATAL = 1,
        ERROR = 2,
        WARN = 4,
        INFO = 8,
        DEBUG = 16,
        ALL = (FATAL | ERROR | WARN | INFO | DEBUG)
    }
}
