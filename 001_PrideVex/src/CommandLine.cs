/*
 * Reads the process's own command-line arguments, either testing for an exact flag or pulling the
 * value that follows a prefix, with case ignored in both.
 */
using System;
using System.Linq;

namespace PrideVex
{
    public static class CommandLine
    {
        public static bool HasArgument(string prefix)
        {
            return Environment.GetCommandLineArgs().Any(argument => string.Equals(argument, prefix, StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Returns the remainder of the first argument that starts with prefix, so "/port=" and
        /// "/port=8080" give "8080"; an empty defaultValue makes the parameter required, and its
        /// absence throws.
        /// </summary>
        public static string GetParameter(string prefix, string defaultValue = "")
        {
            foreach (var arg in Environment.GetCommandLineArgs())
            {

                if (arg.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase))
                {
                    return arg.Substring(prefix.Length);
                }
            }

            if (string.IsNullOrEmpty(defaultValue))
            {
                throw new CommandLineParameterNotFoundException(string.Format("Command line parameter '{0}' not found in command line '{1}'", prefix, Environment.CommandLine));
            }

            return defaultValue;
        }
    }
    public class CommandLineParameterNotFoundException : Exception
    {
        internal CommandLineParameterNotFoundException(string message) : base(message)
        {
        }
    }
}
