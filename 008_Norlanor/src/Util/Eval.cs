/*
 * Evaluates an expression string to a double by recursive descent, with one method per precedence
 * level. ParseSum calls ParseProduct, which calls ParsePower, then ParseUnary, then ParseOperand;
 * ParseOperand recurses into ParseSum for parentheses and function arguments. All methods share
 * the text and a cursor position set by Execute, so one instance must not evaluate two expressions
 * at once. Take skips whitespace before every token, so blanks are allowed between any tokens.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Norlanor.Util
{
    /// <summary>
    /// Parses and computes an arithmetic expression: numbers, + - * / % ^ (power, right to left),
    /// unary signs, parentheses, symbols and functions with comma-separated arguments. Symbols
    /// and functions are resolved by the ProcessSymbol and ProcessFunction handlers; an
    /// unresolved one, or a malformed expression, throws.
    /// </summary>
    internal class Eval
    {
        internal delegate void ProcessSymbolHandler(object sender, SymbolEventArgs e);
        internal delegate void ProcessFunctionHandler(object sender, FunctionEventArgs e);

        public event ProcessSymbolHandler ProcessSymbol;
        public event ProcessFunctionHandler ProcessFunction;

        private string _text;
        private int _pos;

        public double Execute(string expression)
        {
            _text = expression;
            _pos = 0;
            // Parsing stops at the first character no rule accepts, so anything left afterwards,
            // as in "2 3", is an error.
            double result = ParseSum();
            SkipBlanks();
            if (_pos < _text.Length)
                throw new FormatException(string.Format("Unexpected '{0}' at position {1} in: {2}", _text[_pos], _pos, _text));
            return result;
        }

        private double ParseSum()
        {
            double value = ParseProduct();
            while (true)
            {
                // The loop makes the operators left-associative: 8-3-2 gives (8-3)-2 = 3.
                if (Take('+'))
                    value += ParseProduct();
                else if (Take('-'))
                    value -= ParseProduct();
                else
                    return value;
            }
        }

        private double ParseProduct()
        {
            double value = ParsePower();
            while (true)
            {
                if (Take('*'))
                    value *= ParsePower();
                else if (Take('/'))
                    value /= ParsePower();
                else if (Take('%'))
                    value %= ParsePower();
                else
                    return value;
            }
        }

        private double ParsePower()
        {
            // The base comes from ParseUnary, so a leading sign binds tighter than ^: -2^2 is
            // (-2)^2 = 4.
            double value = ParseUnary();
            if (Take('^'))
                return Math.Pow(value, ParsePower());
            return value;
        }

        private double ParseUnary()
        {
            // Signs nest, so --3 is 3.
            if (Take('-'))
                return -ParseUnary();
            if (Take('+'))
                return ParseUnary();
            return ParseOperand();
        }

        private double ParseOperand()
        {
            SkipBlanks();
            if (Take('('))
            {
                double value = ParseSum();
                Expect(')');
                return value;
            }

            int start = _pos;
            if (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.'))
            {
                // Digits and dots are collected freely; a text like 1.2.3 is left for double.Parse
                // to reject with a FormatException.
                while (_pos < _text.Length && (char.IsDigit(_text[_pos]) || _text[_pos] == '.'))
                    _pos++;
                if (_pos < _text.Length && (_text[_pos] == 'e' || _text[_pos] == 'E'))
                {
                    _pos++;
                    if (_pos < _text.Length && (_text[_pos] == '+' || _text[_pos] == '-'))
                        _pos++;
                    while (_pos < _text.Length && char.IsDigit(_text[_pos]))
                        _pos++;
                }
                // The invariant culture keeps the dot as the decimal separator whatever the
                // machine's settings.
                return double.Parse(_text.Substring(start, _pos - start), NumberStyles.Float, CultureInfo.InvariantCulture);
            }

            // Operands starting with a digit or dot were taken as numbers above, so a name begins
            // with a letter or underscore.
            while (_pos < _text.Length && (char.IsLetterOrDigit(_text[_pos]) || _text[_pos] == '_'))
                _pos++;
            if (_pos == start)
                throw new FormatException(string.Format("Operand expected at position {0} in: {1}", _pos, _text));
            string name = _text.Substring(start, _pos - start);

            // Take skips blanks, so f (x) is also a call.
            if (Take('('))
                return CallFunction(name);

            SymbolEventArgs symbol = new SymbolEventArgs();
            symbol.Name = name;
            symbol.Status = SymbolStatus.UndefinedSymbol;
            // Status is preset to OK only when a handler is attached. A handler rejects the name
            // by setting another status, and with no handler every symbol is undefined.
            if (ProcessSymbol != null)
            {
                symbol.Status = SymbolStatus.OK;
                ProcessSymbol(this, symbol);
            }
            if (symbol.Status != SymbolStatus.OK)
                throw new ArgumentException(string.Format("Undefined symbol: {0}", name));
            return symbol.Result;
        }

        private double CallFunction(string name)
        {
            List<double> parameters = new List<double>();
            // An empty list, f(), passes zero parameters. Otherwise each comma-separated argument
            // is a full expression, so max(1+2, 4) passes [3, 4].
            if (!Take(')'))
            {
                do
                    parameters.Add(ParseSum());
                while (Take(','));
                Expect(')');
            }

            FunctionEventArgs function = new FunctionEventArgs();
            function.Name = name;
            function.Parameters = parameters;
            function.Status = FunctionStatus.UndefinedFunction;
            // As with symbols, the handler starts from OK and reports an unknown name or a wrong
            // argument count through Status.
            if (ProcessFunction != null)
            {
                function.Status = FunctionStatus.OK;
                ProcessFunction(this, function);
            }
            if (function.Status == FunctionStatus.UndefinedFunction)
                throw new ArgumentException(string.Format("Undefined function: {0}", name));
            if (function.Status == FunctionStatus.WrongParameterCount)
                throw new ArgumentException(string.Format("Wrong parameter count for function: {0}", name));
            return function.Result;
        }

        private void SkipBlanks()
        {
            while (_pos < _text.Length && char.IsWhiteSpace(_text[_pos]))
                _pos++;
        }

        private bool Take(char c)
        {
            SkipBlanks();
            if (_pos < _text.Length && _text[_pos] == c)
            {
                _pos++;
                return true;
            }
            return false;
        }

        private void Expect(char c)
        {
            if (!Take(c))
                throw new FormatException(string.Format("'{0}' expected at position {1} in: {2}", c, _pos, _text));
        }
    }
}
