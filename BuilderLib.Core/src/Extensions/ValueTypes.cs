/*
 * Extension methods that turn strings into bools, 0/1 bits and "Yes"/"No" text using one shared
 * test: "yes", "true" or "t" in any case, or exactly "1", counts as true and every other string as
 * false.
 */
namespace BuilderLib.Core.Extensions
{
    public static class ValueTypes
    {
        public static bool ToBool(this string str)
        {
            return (str.ToLower() == "yes" || str.ToLower() == "true" || str == "1" || str.ToLower() == "t");
        }

        public static int ToBit(this string str)
        {
            // Convert.ToInt32 maps true to 1 and false to 0, so "T" gives 1 while "2" or "no"
            // gives 0.
            bool retval = (str.ToLower() == "yes" || str.ToLower() == "true" || str == "1" || str.ToLower() == "t");
            return System.Convert.ToInt32(retval);
        }

        public static string ToYesNo(this bool arg)
        {
            if (!arg) return "No";
            return "Yes";
        }

        public static string ToYesNo(this string arg)
        {
            // A null arg throws NullReferenceException at ToLower rather than yielding "No".
            bool val = (arg.ToLower() == "yes" || arg.ToLower() == "true" || arg == "1" || arg.ToLower() == "t");
            if (!val) return "No";
            return "Yes";
        }
        
    }
}
