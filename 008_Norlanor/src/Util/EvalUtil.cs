using System;

namespace Norlanor.Util
{
    public class EvalUtil
    {
        /// <summary>
        /// Created on the first Eval and shared by every later call, so the two handlers are
        /// attached only once.
        /// </summary>
        private static Eval s_eval;
        /// <summary>
        /// Holds a data source only while the two-argument Eval runs. Token replacement reads it
        /// from here.
        /// </summary>
        private static object s_dataSource;

        /// <summary>
        /// This overload is used if the expression does not
        /// contain any Norlanor or Attribute properties.
        /// </summary>
        /// <remarks>
        /// Evaluates a math expresson.
        /// </remarks>
        /// <param name="expression">The expression to evaluate.</param>
        /// <returns>The result of the evaluation.</returns>
        public static double Eval(string expression)
        {
            if (s_eval == null)
            {
                s_eval = new Eval();
                s_eval.ProcessSymbol += new Eval.ProcessSymbolHandler(s_eval_ProcessSymbol);
                s_eval.ProcessFunction += new Eval.ProcessFunctionHandler(s_eval_ProcessFunction);
            }

            // Tokens are replaced before the expression is parsed, so the parser only ever sees
            // plain numbers.
            string norlanorExpression = ReplaceNorlanorPropertyTokens(expression);
            return s_eval.Execute(norlanorExpression);
        }

        /// <summary>
        /// This overload is uses if the expression contains Norlanor or Attribute properties.
        /// </summary>
        /// <param name="expression">The expression to evaluate.</param>
        /// <param name="dataSource">The basic Norlanor object (deriving from BasicNorlanorObject)
        /// searches for relevant properties in the expression (such as Attribute, Element, or
        /// properties of the item).</param>
        /// <returns>The result of the evaluation.</returns>
        public static double Eval(string expression, object dataSource)
        {         
            // Cleared straight after evaluation so that a later call without a data source does
            // not pick up this one.
            s_dataSource = dataSource;
            double result = Eval(expression);
            s_dataSource = null;
            return result;
        }

        /// <summary>
        /// Parse a string to replace any Norlanor-related properties with the
        /// actual datasource's value.
        /// </summary>
        /// <param name="expression">The expression containing Norlanor property indicators.</param>
        /// <returns>The original string with property indicators replaced by the actual values.</returns>
        private static string ReplaceNorlanorPropertyTokens(string expression)
        {
            string norlanorExpression = expression;
            // Each pass replaces the leftmost $name$ pair with the property value's text. For
            // example, "2*$Price$+1" with Price 1.5 becomes "2*1.5+1". A $ with no closing $ makes
            // Substring throw.
            while (norlanorExpression.Contains("$"))
            {
                int firstIndex = norlanorExpression.IndexOf("$");
                string preString = norlanorExpression.Substring(0, firstIndex);
                string postFirstString = norlanorExpression.Substring(firstIndex + 1);
                int secondIndex = postFirstString.IndexOf("$");
                string propName = postFirstString.Substring(0, secondIndex);
                string postString = postFirstString.Substring(secondIndex + 1);
                object value = PropertyUtil.GetPropertyValue(s_dataSource, propName);
                norlanorExpression = preString + value.ToString() + postString;
            }

            return norlanorExpression;
        }

        /// <summary>
        /// Special handling for symbols.
        /// </summary>
        /// <param name="sender">The caller.</param>
        /// <param name="e">The event arguments.</param>
        static void s_eval_ProcessSymbol(object sender, SymbolEventArgs e)
        {
            // Only "pi" is recognised, compared without regard to case. Any other name is reported
            // as undefined.
            if (string.Compare(e.Name, "pi", true) == 0)
                e.Result = Math.PI;
            else
                e.Status = SymbolStatus.UndefinedSymbol;
        }

        /// <summary>
        /// Special handling for functions.
        /// </summary>
        /// <param name="sender">The object calling this method.</param>
        /// <param name="e">The event arguments.</param>
        static void s_eval_ProcessFunction(object sender, FunctionEventArgs e)
        {
            // Function names are matched without regard to case. Each function checks its argument
            // count before it computes anything.
            if (string.Compare(e.Name, "abs", true) == 0)
            {
                if (e.Parameters.Count == 1)
                    e.Result = Math.Abs(e.Parameters[0]);
                else
                    e.Status = FunctionStatus.WrongParameterCount;
            }
            else if (string.Compare(e.Name, "pow", true) == 0)
            {
                if (e.Parameters.Count == 2)
                    e.Result = Math.Pow(e.Parameters[0], e.Parameters[1]);
                else
                    e.Status = FunctionStatus.WrongParameterCount;
            }
            else if (string.Compare(e.Name, "round", true) == 0)
            {
                // Math.Round rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
                if (e.Parameters.Count == 1)
                    e.Result = Math.Round(e.Parameters[0]);
                else
                    e.Status = FunctionStatus.WrongParameterCount;
            }
            else if (string.Compare(e.Name, "sqrt", true) == 0)
            {
                if (e.Parameters.Count == 1)
                    e.Result = Math.Sqrt(e.Parameters[0]);
                else
                    e.Status = FunctionStatus.WrongParameterCount;
            }
            else
                e.Status = FunctionStatus.UndefinedFunction;
        }
    }
}
